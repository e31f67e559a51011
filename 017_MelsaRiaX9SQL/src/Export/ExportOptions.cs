/*
 * Holds the settings an export run reads: folders, file encoding and byte order, routing and name
 * fields, filters that drop items or record types, conversion switches and date windows. The
 * parameterless constructor fills most fields with working defaults, and several of them point at
 * the process's current directory as it is at that moment. The copy constructor carries most, but
 * not all, settings into a fresh instance. Several read-only properties are recomputed on each
 * read from other fields, chiefly DaysAgo and CreateDateTime, so changing those fields changes
 * later reads. Nothing in this class checks that settings agree with each other.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;

using System;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// Represents the export options, this is passed into an export file
    /// call to provide more information.  Sometimes it is necessary to 
    /// extend classes within the ExportOptions class.
    /// </summary>
    public class ExportOptions
    {
        /// <summary>
        /// Plain string constants; this class never compares CanadianVersion or any other field
        /// against them.
        /// </summary>
        public const string CanadianBMO = "BMO";
        public const string CanadianRBC = "RBC";

        public string WorkFolder { get; set; }
        public string CompletedFolder { get; set; }
        /// <summary>
        /// Internal, so only code in this assembly can set it; neither constructor gives it a value
        /// of its own, the copy constructor only carries over the source's value.
        /// </summary>
        internal string FileNameRoot { get; set; }
        public FileEncodingType FileEncodingType { get; set; }
        public ByteOrderType ByteOrderType { get; set; }
        public string DestinationRoutingNum { get; set; }
        public string OriginRoutingNum { get; set; }
        public string DestinationName { get; set; }
        public string OriginName { get; set; }

        public bool RemoveDuplicates { get; set; }
        public bool RemoveReturnedItems { get; set; }
        public bool RemoveMarkedForReturnItems { get; set; }
        public bool RemoveRecord68s { get; set; }

        public bool ConvertToECP { get; set; }

        public bool EnableICLUpdater { get; set; }

        public string ECPDestinationFolder { get; set; }
        public string ExtractImageFolder { get; set; }
        /// <summary>
        /// Not set by the parameterless constructor and not copied, so it holds DateTime.MinValue
        /// until a caller assigns it.
        /// </summary>
        public DateTime ExtractCashLetterDate { get; set; }
        public string ReturnICLDestinationFolder { get; set; }
        public string ExportDestinationFolder { get; set; }
        /// <summary>
        /// Starts at -1 in the parameterless constructor and is carried over by the copy
        /// constructor.
        /// </summary>
        public long FileID { get; set; }

        public bool ConvertToCsv { get; set; }
        public bool ConvertToPostingFile { get; set; }
        public PostingFileType InclearingPostingFileType { get; set; }
        public string CsvDestinationFolder { get; set; }
        public string VendorIdentifier { get; set; }
        public bool ProcessVendors { get; set; }
        /// <summary>
        /// Neither constructor sets this, so until a caller does, CreateDateString gives 00010101
        /// and CreateTimeString gives 0000.
        /// </summary>
        public DateTime CreateDateTime { get; set; }
        public string CreateDateString => CreateDateTime.ToString("yyyyMMdd");
        /// <summary>
        /// HH is the 24-hour clock, so a CreateDateTime at 14:05 gives 1405.
        /// </summary>
        public string CreateTimeString => CreateDateTime.ToString("HHmm");

        public bool GeneratingReturn { get; set; }
        public string IclFormatName { get; set; }
        public bool NBConfigLeftJustify { get; set; }
        public bool Last28sLeadSeqNumWithSpaces { get; set; }
        public bool UseCLBusDateForFileCreationDate { get; set; }
        public bool CompareRecord31Counts { get; set; }
        /// <summary>
        /// The copy constructor resets both this and CompareRecord31Counts to 0 and false, so a
        /// copy must set them again.
        /// </summary>
        public int Expected31Count { get; set; }

        /// <summary>
        /// Insert a letter data
        /// </summary>
        public bool InsertLetter { get; set; }

        /// <summary>
        /// Limit the export to a single itme.
        /// </summary>
        public ItemIdentifier SpecificItem { get; set; }

        /// <summary>
        /// Set this to true to insert all endorsements.
        /// </summary>
        public bool InsertEndorsement { get; set; }

        /// <summary>
        /// Set this to true to insert BOFD images
        /// </summary>
        public bool InsertBOFD { get; set; }

        internal string CollectionTypeIndicator { get; set; }
        public int MaxRedepositsPerFile { get; set; }
        public int MaxLinesPerPage { get; set; }
        internal int StartExportOnPageNumber { get; set; }
        public System.DateTime? StartDate { get; set; }
        public System.DateTime? EndDate { get; set; }
        /// <summary>
        /// The copy constructor assigns the same array reference, so both instances share one
        /// buffer and a change to its bytes shows through both.
        /// </summary>
        public byte[] GramImage { get; set; }
        public int DaysAgo { get; set; }
        /// <summary>
        /// These three properties are recomputed on every read, each through a different DateTimeEx
        /// helper that is given DaysAgo and the fixed value 7.
        /// </summary>
        public System.DateTime NowDaysAgo => DateTimeEx.CalendarDate(DaysAgo, 7);
        public System.DateTime DaysAgoEndDate => DateTimeEx.CalendarEndDate(DaysAgo, 7);
        public System.DateTime CalendarDaysAgoStartDate => DateTimeEx.CalendarStartDate(DaysAgo, 7);

        public System.DateTime BusinessDaysAgoStartDate
        {
            get
            {
                // Takes the calendar start date for DaysAgo and passes it to
                // X9Calendar.GetBusinessDate with 0 as the second argument; a null answer is
                // turned into an exception, so reading this property can throw.
                var r = X9Calendar.GetBusinessDate(DateTimeEx.CalendarStartDate(DaysAgo, 7), 0);
                if (!r.HasValue)
                    throw new Exception("Cannot determine business start date");
                return r.Value;
            }
        }

        public System.DateTime BusinessDaysAgoStartDateWithPartial
        {
            get
            {
                // Same as BusinessDaysAgoStartDate except that it passes -1 instead of 0 to
                // GetBusinessDate.
                var r = X9Calendar.GetBusinessDate(DateTimeEx.CalendarStartDate(DaysAgo, 7), -1);
                if (!r.HasValue)
                    throw new Exception("Cannot determine business start date");
                return r.Value;
            }
        }

        public System.DateTime LongRangeDaysAgoStartDate
        {
            get
            {
                // Goes DaysAgo plus five days back from the current local time and passes the
                // result through AtMidnight; with DaysAgo = 2 that is seven days before now.
                var r = new DateTime?((System.DateTime.Now.AddDays((-1 * DaysAgo - 5)))
                    .AtMidnight()
                    );

                if (!r.HasValue)
                    throw new Exception("Cannot determine long range start date");
                return r.Value;
            }
        }

        public int ItemCategory { get; set; }

        public int DepositFileDestinationFormat { get; set; }
        public string DepositFileRemoveRecords { get; set; }
        public string CanadianVersion { get; set; }

        public string CreditCustomer { get; set; }
        public string CreditAccount { get; set; }
        public string CreditAccountCad { get; set; }
        public string CreditRouting { get; set; }
        public string InstitutionRouting { get; set; }

        public string InstitutionRoutingCad { get; set; }

        public bool IsTestFile { get; set; }

        /// <summary>
        /// Folder defaults capture Environment.CurrentDirectory once, here; a later change of the
        /// current directory does not update them.
        /// </summary>
        public ExportOptions()
        {
            /* Required */
            WorkFolder = Environment.CurrentDirectory;
            CompletedFolder = Environment.CurrentDirectory;

            /* Optional */
            FileNameRoot = null; /* use PAP */
            FileEncodingType = FileEncodingType.EBCDIC;
            ByteOrderType = ByteOrderType.Intel;
            FileID = -1;

            // Among the flags, only ConvertToECP, NBConfigLeftJustify, ConvertToCsv and
            // RemoveRecord68s start true; every other bool property of the class starts false,
            // including ConvertToPostingFile and IsTestFile, which are not assigned here.
            ConvertToECP = true;
            ExtractImageFolder = Environment.CurrentDirectory;
            ECPDestinationFolder = Environment.CurrentDirectory;
            ReturnICLDestinationFolder = Environment.CurrentDirectory;
            ExportDestinationFolder = Environment.CurrentDirectory;
            GeneratingReturn = false;
            NBConfigLeftJustify = true;
            Last28sLeadSeqNumWithSpaces = false;
            UseCLBusDateForFileCreationDate = false;
            RemoveDuplicates = false;
            RemoveMarkedForReturnItems = false;
            RemoveReturnedItems = false;
            InsertLetter = false;
            DaysAgo = 0;
            VendorIdentifier = null;
            ProcessVendors = false;
            ConvertToCsv = true;
            CsvDestinationFolder = Environment.CurrentDirectory;
            CompareRecord31Counts = false;
            Expected31Count = 0;
            InsertEndorsement = false;
            InsertBOFD = false;
            CollectionTypeIndicator = "03";
            GramImage = null;
            RemoveRecord68s = true;
            EnableICLUpdater = false;
        }

        /// <summary>
        /// Copy constructor, but not every field is copied: GeneratingReturn, NBConfigLeftJustify
        /// and the record 31 count settings are reset, and Last28sLeadSeqNumWithSpaces, the Convert
        /// flags other than those listed, vendor fields, ExtractCashLetterDate,
        /// InclearingPostingFileType, IclFormatName and CreateDateTime keep their default values.
        /// </summary>
        public ExportOptions(ExportOptions o)
        {
            // Does not chain to the parameterless constructor, so any property it skips holds its
            // type default (null, false, 0 or DateTime.MinValue), not a value assigned there; a
            // null source throws NullReferenceException on this first read.
            WorkFolder = o.WorkFolder;
            CompletedFolder = o.CompletedFolder;
            FileNameRoot = o.FileNameRoot;
            FileEncodingType = o.FileEncodingType;
            ByteOrderType = o.ByteOrderType;
            FileID = o.FileID;

            ConvertToECP = o.ConvertToECP;
            ExtractImageFolder = o.ExtractImageFolder;
            ECPDestinationFolder = o.ECPDestinationFolder;
            ReturnICLDestinationFolder = o.ReturnICLDestinationFolder;
            ExportDestinationFolder = o.ExportDestinationFolder;
            GeneratingReturn = false;
            NBConfigLeftJustify = true;

            UseCLBusDateForFileCreationDate = o.UseCLBusDateForFileCreationDate;

            RemoveDuplicates = o.RemoveDuplicates;
            RemoveMarkedForReturnItems = o.RemoveMarkedForReturnItems;
            RemoveReturnedItems = o.RemoveReturnedItems;
            RemoveRecord68s = o.RemoveRecord68s;

            DestinationRoutingNum = o.DestinationRoutingNum;
            OriginRoutingNum = o.OriginRoutingNum;
            DestinationName = o.DestinationName;
            OriginName = o.OriginName;
            ConvertToCsv = o.ConvertToCsv;
            CsvDestinationFolder = o.CsvDestinationFolder;
            CompareRecord31Counts = false;
            Expected31Count = 0;
            // ReportTemplatesFolder is declared at the bottom of the class but is copied along
            // with the rest.
            ReportTemplatesFolder = o.ReportTemplatesFolder;
            StartDate = o.StartDate;
            EndDate = o.EndDate;

            InsertLetter = o.InsertLetter;
            SpecificItem = o.SpecificItem;
            InsertEndorsement = o.InsertEndorsement;
            InsertBOFD = o.InsertBOFD;
            CollectionTypeIndicator = o.CollectionTypeIndicator;
            MaxRedepositsPerFile = o.MaxRedepositsPerFile;
            MaxLinesPerPage = o.MaxLinesPerPage;
            StartExportOnPageNumber = o.StartExportOnPageNumber;
            GramImage = o.GramImage;
            DaysAgo = o.DaysAgo;
            EnableICLUpdater = o.EnableICLUpdater;
            ItemCategory = o.ItemCategory;
            DepositFileDestinationFormat = o.DepositFileDestinationFormat;
            DepositFileRemoveRecords = o.DepositFileRemoveRecords;
            CanadianVersion = o.CanadianVersion;
            CreditCustomer = o.CreditCustomer;
            CreditAccount = o.CreditAccount;
            CreditAccountCad = o.CreditAccountCad;
            CreditRouting = o.CreditRouting;
            InstitutionRouting = o.InstitutionRouting;
            InstitutionRoutingCad = o.InstitutionRoutingCad;
            IsTestFile = o.IsTestFile;
        }

        /// <summary>
        /// Not set by the parameterless constructor, so it starts null.
        /// </summary>
        public string ReportTemplatesFolder { get; set; }
    }
}
