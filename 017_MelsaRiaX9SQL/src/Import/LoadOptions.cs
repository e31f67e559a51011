using System;
using System.Drawing.Imaging;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.IO;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL.Import
{
    /// <summary>
    /// Settings for one load run; the constructor fills defaults, two of which come from X9Settings
    /// rather than fixed values.
    /// </summary>
    public class LoadOptions
    {
        #region Public Methods

        /// <summary>
        /// Source Directory
        /// </summary>
        public string SourceDirectory { get; set; }

        /// <summary>
        /// Source file's full path and filename, can be used instead of SourceDirectory to load one single file.
        /// </summary>
        public string SourceFileName { get; set; }

        /// <summary>
        /// Work folder that is used to store temporary files created from the raw input X9 files.  Sometimes we need to create modified 
        /// X9 files in this folder (e.g. VendorMode takes Return files and put them into 2 seperate files, a deposit file and a return file).
        /// </summary>
        public string WorkFolder { get; set; }

        /// <summary>
        /// Channel ID
        /// </summary>
        public int ChannelID { get; set; }

        /// <summary>
        /// Intended for use as Work_Ledger.FileRef only!  For CheckProcessingWorkLedger UI controller, user can type in
        /// a FileRef on the edit box.  Parser controller will parse it into a long value and pass it to the parser as part
        /// of the parameters following the loading option.  Caution: FileRef is only used after X9 had been loaded into X9_
        /// tables.  Also, FileRef has no meaning to 'ReturnFile' mode because X9 will not be loaded to X9 tables.
        /// </summary>
        public long FileRef { get; set; }
        
        /// <summary>
        /// whether to save memory when parsing, mostly intended for parsing very large X9 file.  When this option
        /// is turned on, it will:
        ///   Not to load other X9 files (generated from background comparison job) when parsing return deposit.
        ///   probably more in the future.
        /// </summary>
        public bool ConserveMemory { get; set; }

        /// <summary>
        /// Recursive
        /// </summary>
        public bool Recursive { get; set; }

        /// <summary>
        /// Allow adding the same file(s) to be parsed every time we parse the same set of files.
        /// </summary>
        public bool AllowDuplicateFiles { get; set; }


        /// <summary>
        /// Check for duplicate image if the same image has been entered in the past.
        /// </summary>
        public bool CheckForDuplicateImages { get; set; }

        /// <summary>
        /// Check for duplicate items from the past image from the past (i.e. Check for duplicate MICR).
        /// </summary>
        public bool CheckForDuplicateMicr { get; set; }

        /// <summary>
        /// check for duplicate sequence numbers, when generating sequence numbers (AutoGenerateSeqNums)
        /// </summary>
        public bool CheckForDuplicateSeqNums { get; set; }


        /// <summary>
        /// If final file resting directory is specified, then the 2 X9 files (.X9 and .BND) that were used to create the job will 
        /// be copied to this destination after parsing is successful in case user need the files later.
        /// </summary>
        public string FinalFileRestingDirectory { get; set; }


        /// <summary>
        /// Refer to DESIGN_NOTES.TXT for the 3 duplicate options
        /// </summary>
        public bool CheckForDuplicateItems { get; set; }

        /// <summary>
        /// Refer to DESIGN_NOTES.TXT for the 3 duplicate options
        /// </summary>
        public bool IfAuxIsNullUseRTandOnUsOnly { get; set; }

        /// <summary>
        /// Auto generate sequece numbers, this option is used in combination with AutoInsert28Records
        /// </summary>
        public bool AutoGenerateSeqNums { get; set; }
        
        /// <summary>
        /// How to generate an auto-generated sequence number.  Format characters are:
        ///     Y = Year, 
        ///     M = Month, 
        ///     D = Day
        ///     C = Counter
        ///     
        /// For example, YYMMDDCCCCCC would generate a seq num like 150701000001.  For additional details
        /// on how to use format characters, please see DESIGN_NOTES.TXT
        /// </summary>
        public string SeqNumFormat { get; set; }
        
        /// <summary>
        /// Use CounterPerFile or Continuous for the counter of the sequence number.  For additional details, please see
        /// DESIGN_NOTES.TXT
        /// </summary>
        public ECounterType SeqNumCounterType { get; set; }


        /// <summary>
        /// insert a 28 record, which is an image-less record
        /// </summary>
        public bool AutoInsert28Records { get; set; }

        /// <summary>
        /// Endorsing Bank Routing Num is used to generate new endorsing records during deposit processing and return processing
        /// </summary>
        public string EndorsingBankRoutingNum { get; set; }

        /// <summary>
        /// Endorsing Bank Identifier can be PayorBank or PayeeBank.
        /// </summary>
        public EEndorsingBankIdentifier EndorsingBankIdentifier { get; set; }

        /// <summary>
        /// reject file if too many duplicates
        /// </summary>
        public bool RejectFileIfTooManyDuplicates { get; set; }
        
        /// <summary>
        /// Number of duplicate items that canbe entered before the whole deposit gets rejected.
        /// </summary>
        public int MaxDuplicatesAllowed { get; set; }

        /// <summary>
        /// reject an entire return file if the number of duplicate returns is greater than this number.
        /// </summary>
        public int MaxReturnDuplicatesAllowed { get; set; }

        /// <summary>
        /// Number of retries
        /// </summary>
        public int NumberOfRetries { get; set; }

        /// <summary>
        /// Wait time between retries, in milliseconds
        /// </summary>
        public int WaitBetweenRetriesMs { get; set; }

        /// <summary>
        /// Process vendors
        /// </summary>
        public bool VendorMode { get; set; }

        /// <summary>
        /// Auto generate a forward file after ingest
        /// </summary>
        public bool AutoGenForwardFileAfterIngest { get; set; }

        /// <summary>
        /// Auto generate a return file after ingest
        /// </summary>
        public bool AutoGenReturnFileAfterIngest { get; set; }

        /// <summary>
        /// Return deposit mode
        /// </summary>
        public bool ReturnDepositMode { get; set; }
        #endregion

        #region Constructor
        
        /// <summary>
        /// Constructor
        /// </summary>
        public LoadOptions()
        {
            this.Recursive = false;
            // Duplicate files are allowed by default, so re-parsing the same set adds them again
            // unless this is turned off.
            this.AllowDuplicateFiles = true;
            // Check for duplicate images options:
            this.CheckForDuplicateImages = false;
            this.CheckForDuplicateItems = false;
            // Auto generate sequence numbers:
            this.CheckForDuplicateSeqNums = false;
            this.CheckForDuplicateMicr = false;
            this.AutoGenerateSeqNums = false;
            // Fifteen characters, equal to SeqNumGenerator's MaxFormatLength, so the whole default
            // format is used.
            this.SeqNumFormat = "YYYYMMDDCCCCCCC";
            this.SeqNumCounterType = ECounterType.Continuous;

            this.AutoInsert28Records = false;
            // Endorsing bank
            this.EndorsingBankIdentifier = EEndorsingBankIdentifier.PayorBank;
            // Avoid denial-of-service duplicate attack:
            this.RejectFileIfTooManyDuplicates = false;
            // Only applies when RejectFileIfTooManyDuplicates is true, which it is not by default.
            this.MaxDuplicatesAllowed = 100;
            // Zero here means the whole return file is not rejected for duplicate returns.
            this.MaxReturnDuplicatesAllowed = 0; // don't reject the entire file because of this
            // ** may or may not be used! use it only if you know this value along with whether this value is used is for sure **
            this.IfAuxIsNullUseRTandOnUsOnly = false;


            // With these defaults a failing step can wait up to 3 x 10000 ms, about 30 seconds,
            // before giving up.
            this.NumberOfRetries = 3;
            this.WaitBetweenRetriesMs = 10000;

            // Read from X9Settings at construction time, so later changes to that setting do not
            // affect an existing instance.
            this.VendorMode = X9Settings.VendorMode;
            this.AutoGenForwardFileAfterIngest = false;
            this.AutoGenReturnFileAfterIngest = false;
            // On by default so parsing a return deposit does not load the other X9 files.
            this.ConserveMemory = true; // always use to true until we start have solid memory test to allow parsing deposits using the 4 extra X9 sorters.

            // Return deposit mode follows the routing setting for returns in and forwards out.
            this.ReturnDepositMode = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;

        }
        #endregion

        /// <summary>
        /// print text with right-padding of 34 characters
        /// </summary>
        private string Pad(string str)
        {
            // Label column is 34 characters wide so values line up in the log output.
            return str.PadRight(34);
        }

        /// <summary>
        /// print text with preceding 3 spaces and right-padding
        /// </summary>
        private string Indent(string str)
        {
            // Three spaces plus 31 padding keeps the total at 34, so indented values line up with
            // unindented ones.
            return "   " + str.PadRight(31);
        }



        /// <summary>
        /// Debug only - print all load options into a string so we could log it
        /// </summary>
        public override string ToString()
        {
            // Only a subset of the options is printed; retries, channel, FileRef and the
            // auto-generate file flags are left out.
            var sb = new StringBuilder("** X9SQL Load Options **");
            sb.Append(Environment.NewLine);

            // Source directory and file name are printed only when set, since usually only one of
            // them is used.
            if (!string.IsNullOrEmpty(this.SourceDirectory))
            {
                sb.Append(Pad("Source Directory:"));
                sb.Append(this.SourceDirectory);
                sb.Append(Environment.NewLine);
            }


            if (!string.IsNullOrEmpty(this.SourceFileName))
            {
                sb.Append(Pad("Source File Name:"));
                sb.Append(this.SourceFileName);
                sb.Append(Environment.NewLine);
            }


            sb.Append(Pad("Recursive:"));
            sb.Append(this.Recursive);
            sb.Append(Environment.NewLine);

            sb.Append(Pad("Allow UpdateIsDuplicate Files:"));
            sb.Append(this.AllowDuplicateFiles);
            sb.Append(Environment.NewLine);

            sb.Append(Pad("Check For UpdateIsDuplicate Images:"));
            sb.Append(this.CheckForDuplicateImages);
            sb.Append(Environment.NewLine);


            sb.Append(Pad("Final File Resting Directory:"));
            sb.Append(this.FinalFileRestingDirectory);
            sb.Append(Environment.NewLine);

            // Duplicats checking section:
            sb.Append(Pad("Check For UpdateIsDuplicate Items:"));
            sb.Append(this.CheckForDuplicateItems);
            sb.Append(Environment.NewLine);

            sb.Append(Pad("Reject File If Too Many Duplicates:"));
            sb.Append(this.RejectFileIfTooManyDuplicates);
            sb.Append(Environment.NewLine);

            sb.Append(Indent("Max Duplicates Allowed:"));
            sb.Append(this.MaxDuplicatesAllowed);
            sb.Append(Environment.NewLine);


            // Insert 28 section:
            sb.Append(Pad("Auto Insert 28 Records:"));
            sb.Append(this.AutoInsert28Records);
            sb.Append(Environment.NewLine);

            sb.Append(Indent("Auto Generate Sequence Numbers:"));
            sb.Append(this.AutoGenerateSeqNums);
            
            // Sequence numbers only take effect with 28 records inserted, so the log flags the
            // setting as ignored otherwise.
            if (this.AutoInsert28Records == false && this.AutoGenerateSeqNums == true)
            {
                sb.Append(" (Ingored unless 'Auto Insert 28 Records' is true)");
            }
            sb.Append(Environment.NewLine);

            sb.Append(Indent("Sequence Number Format:"));
            sb.Append(this.SeqNumFormat);

            // Validation errors are written into the log line instead of thrown, so ToString never
            // fails on a bad format.
            try
            {
                new SeqNumGenerator().ValidateFormat(this.SeqNumFormat);
            }
            catch (Exception ex)
            {
                sb.AppendFormat(" (Invalid: {0})", ex.Message);
            }
            sb.Append(Environment.NewLine);

            sb.Append(Indent("Sequence Number Counter Type:"));
            sb.Append(this.SeqNumCounterType);
            sb.Append(Environment.NewLine);


            // Endorsing bank section:
            sb.Append(Pad("Endorsing Bank Routing Num:"));
            sb.Append(this.EndorsingBankRoutingNum);
            sb.Append(Environment.NewLine);


            sb.Append(Pad("Endorsing Bank Identifier:"));
            sb.Append(this.EndorsingBankIdentifier);
            sb.Append(Environment.NewLine);

            // Vendor section
            sb.Append(Pad("Process Vendors:"));
            sb.Append(this.VendorMode);
            sb.Append(Environment.NewLine);

            return sb.ToString();
        }
    }


}
