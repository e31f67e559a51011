/*
 * Holds the settings for an export run: folders, encoding, routing numbers and names, removal and
 * conversion switches, day-offset date windows, and the ICL format used to name and describe the
 * output file. The default constructor fills in working defaults, and the copy constructor carries
 * most values over but resets a few. LoadIclFormat must run after the routing numbers, names,
 * encoding and CreateDateTime are set, because its fallback path builds the format and file name
 * from them. LoadIclFormat always leaves both IclFormat and FileNameRoot set.
 */
using MelsaRia.Icl;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Query;
using System;

namespace MelsaRia.X9SQL.Export
{
    public class ExportOptions
    {
        public const string CanadianBMO = "BMO";
        public const string CanadianRBC = "RBC";

        public string WorkFolder { get; set; }
        public string CompletedFolder { get; set; }
        /// <summary>
        /// Stays null from either constructor until LoadIclFormat assigns it, either from the
        /// loaded format or from the fallback name.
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
        public DateTime ExtractCashLetterDate { get; set; }
        public string ReturnICLDestinationFolder { get; set; }
        public string ExportDestinationFolder { get; set; }
        public string ReportTemplatesFolder { get; set; }
        public long FileID { get; set; }
        public bool ConvertToCsv { get; set; }
        public bool ConvertToPostingFile { get; set; }
        public PostingFileType InclearingPostingFileType { get; set; }
        public string CsvDestinationFolder { get; set; }
        public string VendorIdentifier { get; set; }
        public bool ProcessVendors { get; set; }
        /// <summary>
        /// Neither constructor sets this, so it stays DateTime.MinValue until assigned, and the
        /// date and time strings below then render as "00010101" and "0000".
        /// </summary>
        public DateTime CreateDateTime { get; set; }
        public bool GeneratingReturn { get; set; }
        public string IclFormatName { get; set; }
        internal IclFormat IclFormat { get; set; }
        public bool NBConfigLeftJustify { get; set; }
        public bool Last28sLeadSeqNumWithSpaces { get; set; }
        public bool UseCLBusDateForFileCreationDate { get; set; }

        public bool CompareRecord31Counts { get; set; }
        public int Expected31Count { get; set; }

        /// <summary>
        /// Compact date for file names: the pattern yields eight digits with no separators.
        /// CreateTimeString likewise gives hours and minutes, so 14:05 becomes "1405".
        /// </summary>
        public string CreateDateString
        {
            get
            {
                return this.CreateDateTime.ToString("yyyyMMdd");
            }
        }
        public string CreateTimeString
        {
            get
            {
                return this.CreateDateTime.ToString("HHmm");
            }
        }
        public bool InsertLetter { get; set; }
        public ItemIdentifier SpecificItem { get; set; }
        public bool InsertEndorsement { get; set; }
        public bool InsertBOFD { get; set; }
        internal string CollectionTypeIndicator { get; set; }
        public int MaxRedepositsPerFile { get; set; }
        public int MaxLinesPerPage { get; set; }
        internal int StartExportOnPageNumber { get; set; }
        public byte[] GramImage { get; set; }
        public DateTime? StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public int DaysAgo { get; set; }
        /// <summary>
        /// These three windows all come from DaysAgo through DateTimeEx, so changing DaysAgo moves
        /// every one of them together.
        /// </summary>
        public DateTime NowDaysAgo
        {
            get
            {
                return MelsaRia.Internal.Extensions.DateTimeEx.CalendarDate(this.DaysAgo);
            }
        }
        public DateTime DaysAgoEndDate
        {
            get
            {
                return MelsaRia.Internal.Extensions.DateTimeEx.CalendarEndDate(this.DaysAgo);
            }
        }
        public DateTime CalendarDaysAgoStartDate
        {
            get
            {
                return MelsaRia.Internal.Extensions.DateTimeEx.CalendarStartDate(this.DaysAgo);
            }
        }
        public DateTime BusinessDaysAgoStartDate
        {
            get
            {
                // Asks X9Calendar for a business date anchored on the calendar start date with an
                // offset of 0. It throws rather than return a default when no business date is
                // found.
                DateTime? businessDate = X9Calendar.GetBusinessDate(MelsaRia.Internal.Extensions.DateTimeEx.CalendarStartDate(this.DaysAgo), 0);
                if (!businessDate.HasValue)
                {
                    throw new Exception("Cannot determine business start date");
                }
                return businessDate.Value;
            }
        }
        public DateTime BusinessDaysAgoStartDateWithPartial
        {
            get
            {
                // Identical to BusinessDaysAgoStartDate except that it passes -1 as the offset to
                // GetBusinessDate.
                DateTime? businessDate = X9Calendar.GetBusinessDate(MelsaRia.Internal.Extensions.DateTimeEx.CalendarStartDate(this.DaysAgo), -1);
                if (!businessDate.HasValue)
                {
                    throw new Exception("Cannot determine business start date");
                }
                return businessDate.Value;
            }
        }
        public DateTime LongRangeDaysAgoStartDate
        {
            get
            {
                // Goes five extra days back from now and then applies AtMidnight; for example,
                // DaysAgo = 3 gives the midnight of eight days before the current moment.
                DateTime? businessDate = System.DateTime.Now.AddDays(((double)this.DaysAgo) * -1 - 5).AtMidnight();
                if (!businessDate.HasValue)
                {
                    throw new Exception("Cannot determine long range start date");
                }
                return businessDate.Value;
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
        /// The folder defaults take the current directory at construction time, so a later change
        /// of directory does not move them. The defaults also enable ECP and CSV conversion and
        /// Record 68 removal, select EBCDIC with Intel byte order, and mark FileID as unset with
        /// -1.
        /// </summary>
        public ExportOptions()
        {
            this.WorkFolder = System.Environment.CurrentDirectory;
            this.CompletedFolder = System.Environment.CurrentDirectory;
            this.FileNameRoot = null;
            this.FileEncodingType = MelsaRia.X9SQL.FileEncodingType.EBCDIC;
            this.ByteOrderType = MelsaRia.X9SQL.ByteOrderType.Intel;
            this.FileID = -1;
            this.ConvertToECP = true;
            this.ExtractImageFolder = System.Environment.CurrentDirectory; ;
            this.ECPDestinationFolder = System.Environment.CurrentDirectory; ;
            this.ReturnICLDestinationFolder = System.Environment.CurrentDirectory; ;
            this.ExportDestinationFolder = System.Environment.CurrentDirectory;
            this.GeneratingReturn = false;
            this.NBConfigLeftJustify = true;
            this.Last28sLeadSeqNumWithSpaces = false;
            this.UseCLBusDateForFileCreationDate = false;
            this.RemoveDuplicates = false;
            this.RemoveMarkedForReturnItems = false;
            this.RemoveReturnedItems = false;
            this.InsertLetter = false;
            this.DaysAgo = 0;
            this.VendorIdentifier = null;
            this.ProcessVendors = false;
            this.ConvertToCsv = true;
            this.CsvDestinationFolder = System.Environment.CurrentDirectory; ;
            this.CompareRecord31Counts = false;
            this.Expected31Count = 0;

            InsertEndorsement = false;
            InsertBOFD = false;
            CollectionTypeIndicator = "03";
            GramImage = null;
            this.RemoveRecord68s = true;
            this.EnableICLUpdater = false;
        }
        /// <summary>
        /// Copies values one by one, so any new property needs a line here to survive a copy. Some
        /// values are not carried over: CreateDateTime, IclFormatName, IclFormat, VendorIdentifier,
        /// ProcessVendors, ConvertToPostingFile, InclearingPostingFileType, ExtractCashLetterDate
        /// and Last28sLeadSeqNumWithSpaces all keep their type defaults.
        /// </summary>
        public ExportOptions(ExportOptions o)
        {
            this.WorkFolder = o.WorkFolder;
            this.CompletedFolder = o.CompletedFolder;
            this.FileNameRoot = o.FileNameRoot;
            this.FileEncodingType = o.FileEncodingType;
            this.ByteOrderType = o.ByteOrderType;
            this.FileID = o.FileID;
            this.ConvertToECP = o.ConvertToECP;
            this.ExtractImageFolder = o.ExtractImageFolder;
            this.ECPDestinationFolder = o.ECPDestinationFolder;
            this.ReturnICLDestinationFolder = o.ReturnICLDestinationFolder;
            this.ExportDestinationFolder = o.ExportDestinationFolder;
            // Reset instead of copied, so a copy never inherits the return-generation flag or a
            // record 31 count check, and it always left-justifies.
            this.GeneratingReturn = false;
            this.NBConfigLeftJustify = true;
            this.UseCLBusDateForFileCreationDate = o.UseCLBusDateForFileCreationDate;

            this.RemoveDuplicates = o.RemoveDuplicates;
            this.RemoveMarkedForReturnItems = o.RemoveMarkedForReturnItems;
            this.RemoveReturnedItems = o.RemoveReturnedItems;
            this.RemoveRecord68s = o.RemoveRecord68s;

            this.DestinationRoutingNum = o.DestinationRoutingNum;
            this.OriginRoutingNum = o.OriginRoutingNum;
            this.DestinationName = o.DestinationName;
            this.OriginName = o.OriginName;

            this.ConvertToCsv = o.ConvertToCsv;
            this.CsvDestinationFolder = o.CsvDestinationFolder;
            this.CompareRecord31Counts = false;
            this.Expected31Count = 0;

            this.ReportTemplatesFolder = o.ReportTemplatesFolder;
            this.StartDate = o.StartDate;
            this.EndDate = o.EndDate;
            this.InsertLetter = o.InsertLetter;
            this.SpecificItem = o.SpecificItem;
            this.InsertEndorsement = o.InsertEndorsement;
            this.InsertBOFD = o.InsertBOFD;
            this.CollectionTypeIndicator = o.CollectionTypeIndicator;
            this.MaxRedepositsPerFile = o.MaxRedepositsPerFile;
            this.MaxLinesPerPage = o.MaxLinesPerPage;
            this.StartExportOnPageNumber = o.StartExportOnPageNumber;
            // Copies the array reference only, so the copy and the source share the same image
            // bytes.
            this.GramImage = o.GramImage;
            this.DaysAgo = o.DaysAgo;
            this.EnableICLUpdater = o.EnableICLUpdater;
            this.ItemCategory = o.ItemCategory;
            this.DepositFileDestinationFormat = o.DepositFileDestinationFormat;
            this.DepositFileRemoveRecords = o.DepositFileRemoveRecords;
            this.CanadianVersion = o.CanadianVersion;
            this.CreditCustomer = o.CreditCustomer;
            this.CreditAccount = o.CreditAccount;
            this.CreditAccountCad = o.CreditAccountCad;
            this.CreditRouting = o.CreditRouting;
            this.InstitutionRouting = o.InstitutionRouting;
            this.InstitutionRoutingCad = o.InstitutionRoutingCad;
            this.IsTestFile = o.IsTestFile;

        }

        /// <summary>
        /// Sets IclFormat and FileNameRoot together, either from a named format in the repository
        /// or from a default built out of this object's own fields. A load failure is logged
        /// through the given logger and then falls through to the default. Only the catch path uses
        /// the logger.
        /// </summary>
        public void LoadIclFormat(DBLogger log)
        {
            // Clearing it first ensures that a format from an earlier call cannot survive a failed
            // or disabled load.
            this.IclFormat = null;
            if (X9Settings.EnableIclFormatFiles)
            {
                try
                {
                    var irepo = new IclFormatRepository(new IclSettings { WorkFolder = X9Settings.WorkFolder, ConfigFolder = X9Settings.ConfigDir });
                    this.IclFormat = irepo.Get(this.IclFormatName);
                    if (this.IclFormat != null)
                    {
                        // This path stamps the name with the current time, whereas the fallback
                        // below uses CreateDateTime, so the two paths can differ in time for the
                        // same run.
                        this.FileNameRoot = this.IclFormat.FormatRootFilename(System.DateTime.Now, System.DateTime.Now, TimeZoneInfo.Local) + "." + this.IclFormat.IclExtension;
                    }
                }
                catch (Exception ex)
                {
                    log.LogErrorMessage(ex, "Unable to load IclFormat " + this.IclFormatName + ".  Using setting defaults...");
                }
            }
            // Reached when format files are disabled, when the repository returns null, or when
            // loading threw.
            if (this.IclFormat == null)
            {
                this.IclFormat = new IclFormat();
                // For example, origin "A" and destination "B" give RETURN_A_B_ followed by the
                // CreateDateString, an underscore, the CreateTimeString and the configured
                // extension. RootFilename already includes the extension, and FileNameRoot takes
                // it unchanged.
                this.IclFormat.RootFilename = string.Format("RETURN_{0}_{1}_{2}_{3}.{4}", this.OriginRoutingNum, this.DestinationRoutingNum, this.CreateDateString, this.CreateTimeString, X9Settings.ICLExtension);
                this.IclFormat.IclExtension = X9Settings.ICLExtension;
                // Only the EBCDIC setting marks the format as EBCDIC; any other encoding value
                // sets this to false.
                this.IclFormat.IsEbcdic = this.FileEncodingType == FileEncodingType.EBCDIC;
                this.IclFormat.DestinationRouting = this.DestinationRoutingNum;
                this.IclFormat.R01F9_DestinationName = this.DestinationName;
                this.IclFormat.R01F10_OriginName = this.OriginName;
                this.IclFormat.CreatorRouting = this.OriginRoutingNum;
                this.IclFormat.IsTestFile = this.IsTestFile;
                this.FileNameRoot = this.IclFormat.RootFilename;
            }
        }
    }
}
