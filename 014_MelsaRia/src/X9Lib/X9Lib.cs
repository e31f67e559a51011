/*
 * Holds the caller-facing settings of the X9Lib wrapper and the shared plumbing that every native
 * operation goes through. An operation calls one of the Start overloads. Start resets the per-call
 * state, points the native library at WorkingDirectory, and copies the properties into
 * X9Parameters and, when needed, into X9Parameters2 and a 3072-character data buffer. The native
 * call then runs inside a loop driven by OkToAttemptMethod, and HandleException turns any
 * exception into a result code. Finish records the elapsed time, LastResult and LastMessage, and
 * closes any progress dialog. While the native side works it reports progress through
 * DefaultProgressCallback, which forwards to ProgressCallback and may show FormProgress.
 * StartDateTime, LastResult, LastMessage, formProgress and KeepExtensionForLog are shared across
 * these steps, so each operation must run Start before its Finish.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using MelsaRia.Internal.Extensions;
using MelsaRia.Internal.Licensing;
using MelsaRia.Tools;
using MelsaRia.X9Lib.Native;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// The interface X9Lib provides access to the
    /// native AX9LIB32 and AX9LIB64 AMP SDK DLLs
    /// </summary>
    [
    Guid("53432B0F-4AC7-474C-B3BC-9C7051907EE1"),
    ProgId("MelsaRia.X9Lib"),
    ClassInterface(ClassInterfaceType.None),
    ComVisible(true)
    ]
    public partial class X9Lib : IX9Lib
    {
        /// <summary>
        /// Bridge to the native entry points, created by the constructor; every operation and every
        /// trace, message and license helper calls through this object.
        /// </summary>
        internal IX9LibNative oNative = null;

        // Constants
        internal const int Success = 0;
        internal const int Error = 1;
        /// <summary>
        /// Progress window. DefaultProgressCallback creates it only when it is null, and Finish
        /// disposes and clears it, so at most one exists per instance between a Start and its
        /// Finish.
        /// </summary>
        FormProgress formProgress = null;

        // Keeps a reference to the application progress callback while a native call runs.
        X9ProgressDelegate del = null;

        // Load License flags array constants
        public const int ax9ExchangeNotDecomp = 0x400000;

        /// <summary>
        /// VerifyCreditImagesExistIfRequired expects this file in WorkingDirectory and copies it
        /// there from the assembly folder when it is missing.
        /// </summary>
        public const string FrontCreditImageFilename = "front61.tif";

        /// <summary>
        /// Handled the same way as FrontCreditImageFilename, for the back of the credit item.
        /// </summary>
        public const string BackCreditImageFilename = "back61.tif";

        // Record25 Field 12 contains the number of addendum record copies.
        const int Record25AddendumCountField = 12;

        private class LicenseInfo       // IGNORE DOCUMENTING
        {
            public uint amplibBits;
            public uint ax9libBits;
            public int x9TQ;
            public int x937;
            public int x9180;
            public int amplib;
            public int speed1;
            public int speed2;
            public int speed3;
            public int speed4;
            public int speed5;
            public string expirationDate;

            public LicenseInfo()
            {
                amplibBits = 0;
                ax9libBits = 0;
                x9TQ = 0;
                x937 = 0;
                x9180 = 0;
                amplib = 0;
                speed1 = 0;
                speed2 = 0;
                speed3 = 0;
                speed4 = 0;
                speed5 = 0;
                expirationDate = "";
            }
        }
        #region Properties
        string _WorkingDirectory;
        string _EndorseFontStyle;
        int _VersionSourceRecord61;
        int _VersionDestRecord61;
        X9Record68Format _VersionSourceRecord68;
        X9Record68Format _VersionDestRecord68;
        string _Account;
        string _DestinationFile;
        string _DestinationDescription;
        string _PickFile;
        string _ReportFile;
        int _RepairThreshold;
        bool _RepairImages;
        int _MaxImageSize;
        string _AuxillaryFile;
        string _CashLetterID;
        string _CreatorDate;
        string _CreatorRouting;
        string _SequenceNumber;  // Length 16
        string _DestinationRouting;
        string _LogFile;
        bool _FederalFormat;
        string _AnalysisFile;
        X9ProgressStatus _ProgressStatus;
        /// <summary>
        /// Endorsement geometry, set only through SetEndorseDimensions and copied into
        /// X9EndorseParameters by Endorse937 and BadCharCorrection; each value is zero until it is
        /// set.
        /// </summary>
        double EndorseTextBoxWidth { get; set; }
        double EndorseTextBoxHeight { get; set; }
        double EndorseRightOffset { get; set; }
        double EndorseBottomOffset { get; set; }
        /// <summary>
        /// Set together with the font and options by SetEndorseOptions; CanadianEndorse937 does not
        /// read it and always sends X9EndorseType.Canadian.
        /// </summary>
        X9EndorseType EndorseType { get; set; }
        string EndorseOptions { get; set; }

        /// <summary>
        /// Captured by Start; Finish subtracts it from DateTime.Now to produce LastProcessTime.
        /// </summary>
        DateTime StartDateTime { get; set; }
        /// <summary>
        /// Holds the flag last passed to EnableTrace, which Start(out X9Parameters) calls with
        /// EnableVerboseLogging.
        /// </summary>
        bool ActiveTraceFlag { get; set; }
        /// <summary>
        /// Text of the last handled exception. HandleException sets it before calling GetMessage,
        /// which appends it to the messages for ExceptionError and for the missing-DLL codes.
        /// </summary>
        string ExceptionMessage { get; set; }

        bool _EnableLogging;
        bool _EnableVerboseLogging;
        string _SourcePickFile;
        X9ProgressDelegate _ProgressCallback;
        bool _ShowProgressDialog;
        string _ResultInfo;
        TimeSpan _LastProcessTime;
        string _LastMessage;
        X9Result _LastResult;
        bool _UpdateCreditImage;
        bool _Add26ForCredit;
        bool _Add28ForCredit;
        X9TotalingScheme _CreditItemTotalScheme;
        X9TotalingScheme _CreditImageTotalScheme;
        X9TotalingScheme _CreditAmountTotalScheme;
        string _DepositorDate;
        string _DepositorName;
        string _DepositorRouting;
        int _XAccountNumber;
        int _YAccountNumber;
        int _XDepositorName;
        int _YDepositorName;
        int _XDepositorDate;
        int _YDepositorDate;
        int _XDepositorRouting;
        int _YDepositorRouting;
        int _XAmount;
        int _YAmount;
        int _XItemCount;
        int _YItemCount;
        /// <summary>
        /// When true, LogToFile names the per-input log after the full file name, so data.csv logs
        /// to data.csv.log instead of data.log. Start resets it to false, and only ConvertFromCsv
        /// sets it.
        /// </summary>
        bool KeepExtensionForLog { get; set; }
        /// <summary>
        /// License search folders, stored by RefreshLicense. GetLicenseAvailability passes them to
        /// the native availability query, and so does Finish after a LicenseRequired result. They
        /// stay null until RefreshLicense runs.
        /// </summary>
        string PrimaryFolder { get; set; }
        string SecondaryFolder { get; set; }

        /// <summary>
        /// Return the license days left as a text string.
        /// </summary>
        public string LicenseDaysLeftText => MelsaRia.Internal.Licensing.AmpLM.AX9LIB_DaysLeftText();

        /// <summary>
        /// Return the license days left.
        /// </summary>
        public int LicenseDaysLeft => MelsaRia.Internal.Licensing.AmpLM.AX9LIB_DaysLeft();

        /// <summary>
        /// Return the version.
        /// </summary>
        public string VersionText
        {
            get
            {
                int rc = Success;
                var sb = new StringBuilder();
                try
                {
                    rc = (int)GetVersion(out _, out var m1, out var m2, out var m3, out var b);
                    if (rc == Success)
                    {
                        sb = new StringBuilder();
                        sb.AppendFormat("{0}.{1}.{2}", m1, m2, m3);
                        if (b > 0)
                        {
                            sb.AppendFormat(".{0}", b);
                        }
                    }
                }
                catch (Exception exception)
                {
                    HandleException(exception, ref rc);
                }
                return (sb.Length > 0) ? sb.ToString() : "Unknown";
            }
        }

        /// <summary>
        /// Name pattern used by CreateTempFile: the base name, an underscore, a timestamp laid out
        /// as seconds, minutes, 24-hour hour, day, month and four-digit year, then the original
        /// extension. For example, report.937 becomes
        /// report_&lt;ss&gt;&lt;mm&gt;&lt;HH&gt;&lt;dd&gt;&lt;MM&gt;&lt;yyyy&gt;.937.
        /// </summary>
        private string TemplateFilename => "{0}_{1:ssmmHHddMMyyyy}{2}";

        /// <summary>
        /// Folder to store logs and temporary files. It is created when it does not exist.
        /// </summary>
        public string WorkingDirectory
        {
            // Resolves the folder lazily. If InternalWorkingDirectory is already set, it is
            // returned as is. Otherwise the assigned value is cached and, when not empty, the
            // folder is created on disk. An empty value is returned unchanged, and Start(out
            // X9Parameters) reports that as WorkingDirectoryNotSet. If creating the folder throws,
            // HandleException gets the exception and the getter returns an empty string.
            get
            {
                try
                {
                    if (!string.IsNullOrEmpty(InternalWorkingDirectory))
                    {
                        return this.InternalWorkingDirectory;
                    }

                    InternalWorkingDirectory = this._WorkingDirectory;
                    if (string.IsNullOrEmpty(InternalWorkingDirectory))
                    {
                        return InternalWorkingDirectory;
                    }

                    // Creation happens on the first read after a set, not in the setter, so a bad
                    // path surfaces through HandleException when an operation first reads the
                    // property.
                    if (!Directory.Exists(InternalWorkingDirectory))
                    {
                        Directory.CreateDirectory(InternalWorkingDirectory);
                    }
                    return InternalWorkingDirectory;
                }
                catch (Exception ex)
                {
                    var rc = 0;
                    HandleException(ex, ref rc);
                    return "";
                }
            }
            // Clearing the cache makes the next read check for the new folder and create it again.
            set
            {
                InternalWorkingDirectory = "";
                _WorkingDirectory = value;
            }
        }
        /// <summary>
        /// Cache of the last resolved WorkingDirectory; an empty value means it has not been
        /// resolved since the last set.
        /// </summary>
        string InternalWorkingDirectory { get; set; }

        /// <summary>
        /// The name of the font to use when drawing the endorsement.
        ///
        /// Default "Times New Roman"
        /// </summary>
        public string EndorseFontStyle
        {
            get { return _EndorseFontStyle; }
            set { _EndorseFontStyle = value; }
        }

        /// <summary>
        /// Record type 61 version for CSV input
        /// </summary>
        public int VersionSourceRecord61
        {
            get { return _VersionSourceRecord61; }
            set { _VersionSourceRecord61 = value; }
        }

        /// <summary>
        /// Record type 61 version for CSV output
        /// </summary>
        public int VersionDestRecord61
        {
            get { return _VersionDestRecord61; }
            set { _VersionDestRecord61 = value; }
        }

        /// <summary>
        /// Return missing field characters for CSV input
        /// </summary>
        public int VersionSource     // Obsolete, use VersionSourceRecord61
        {
            // Reads and writes the same field as VersionSourceRecord61, so setting either one
            // changes both.
            get { return _VersionSourceRecord61; }
            set { _VersionSourceRecord61 = value; }
        }

        /// <summary>
        /// Return missing field characters for CSV output
        /// </summary>
        public int VersionDestination   // Obsolete, use VersionDestRecord61
        {
            // Shares its field with VersionDestRecord61. Start sends the values 35, 55, 75 and 95
            // as 15.
            get { return _VersionDestRecord61; }
            set { _VersionDestRecord61 = value; }
        }

        /// <summary>
        /// SizeFormat format for CSV input.
        /// </summary>
        public X9Record68Format VersionSourceRecord68
        {
            get { return _VersionSourceRecord68; }
            set { _VersionSourceRecord68 = value; }
        }

        /// <summary>
        /// SizeFormat format for CSV output.
        /// </summary>
        public X9Record68Format VersionDestRecord68
        {
            get { return _VersionDestRecord68; }
            set { _VersionDestRecord68 = value; }
        }

        /// <summary>
        /// TOC - when processing a file, only process the item if the account number matches this account number. Account numbers are 21 chars.
        /// </summary>
        public string AccountNumber
        {
            // Start converts this to a 21-byte array for X9Parameters.arAccount.
            get { return _Account; }
            set { _Account = value; }
        }

        /// <summary>
        /// TOC - output file name.
        /// </summary>
        public string DestinationFile
        {
            // Start copies this into szDestFileName. SortItems derives a name through
            // SetFileDefaults when it is empty. Delete61Items and AddRecord28 point it at
            // intermediate files during their work and restore it afterwards.
            get { return _DestinationFile; }
            set { _DestinationFile = value; }
        }

        /// <summary>
        /// Set the destination of CSV output. Only used by ax9Read937WriteFixedLengthText.
        /// </summary>
        public string DestinationDescription
        {
            // ConvertToCatalyst and ConvertToFRB preload this into the data buffer and send its
            // length as nDataLength.
            get { return _DestinationDescription; }
            set { _DestinationDescription = value; }
        }

        /// <summary>
        /// TOC - Input file name.
        /// </summary>
        public string PickFile
        {
            get { return _PickFile; }
            set { _PickFile = value; }
        }

        /// <summary>
        /// Used for TOC dups detection only.
        /// Optional TOC - Dups detection will add duplicate items to the report.
        /// </summary>
        public string ReportFile
        {
            get { return _ReportFile; }
            set { _ReportFile = value; }
        }

        /// <summary>
        /// Used during 937 to PIC conversions.
        /// Minimum confidence value to perform automatic image repair.
        /// Default value is 6
        /// </summary>
        public int RepairThreshold
        {
            // Copied into nRepairThreshold by Start. The constructor sets 6, and ConvertToUCD and
            // ConvertFromUCD send 0 regardless of this value.
            get { return _RepairThreshold; }
            set { _RepairThreshold = value; }
        }

        /// <summary>
        /// Used when converting from PIC to 937 and X937_3 or X937_9.
        /// Perform image repair if image confidence is less than the RepairThreshold
        /// </summary>
        public bool RepairImages
        {
            get { return _RepairImages; }
            set { _RepairImages = value; }
        }

        /// <summary>
        /// The maximum size of each image being read. Larger images will be skipped.
        /// </summary>
        public int MaxImageSize
        {
            // Copied into nMaxImageSize. The constructor default is 140000, and the UCD
            // conversions send 0 instead.
            get { return _MaxImageSize; }
            set { _MaxImageSize = value; }
        }

        /// <summary>
        /// When converting from 937 to a PIC file, set this property to limit the maximum items created in each bundle. Set to zero to ignore.
        /// </summary>
        public int MaxBundleItems { get; set; } = 200;

        /// <summary>
        /// Used during TOC list functions - These require an auxillary input file containing a list of default filenames
        /// </summary>
        public string AuxillaryFile
        {
            get { return _AuxillaryFile; }
            set { _AuxillaryFile = value; }
        }

        /// <summary>
        /// Used when creating return files.
        /// Optional Cash letter name to use for Return File if one is not found in source file.
        /// </summary>
        public string CashLetterID
        {
            get { return _CashLetterID; }
            set { _CashLetterID = value; }
        }

        /// <summary>
        /// optional date to use for Return File creator when making a Return File ( format = YYYYMMDD )
        /// </summary>
        public string CreatorDate
        {
            get { return _CreatorDate; }
            set { _CreatorDate = value; }
        }

        /// <summary>
        /// optional routing number to use for Return File creator when making a Return File (format = 123456780 ) - Not used in FAX 1,4,5
        /// </summary>
        public string CreatorRouting
        {
            get { return _CreatorRouting; }
            set { _CreatorRouting = value; }
        }

        /// <summary>
        /// Optional sequence number used when making Return Files (Length max = 16 )
        /// </summary>
        public string SequenceNumber
        {
            // Start converts this to the 16-byte arSequence. The return-file methods replace that
            // array with their own sequence argument.
            get { return _SequenceNumber; }
            set { _SequenceNumber = value; }
        }

        /// <summary>
        /// REQUIRED when creating a return file in the FAX 1,3,5 formats
        /// </summary>
        public string DestinationRouting
        {
            get { return _DestinationRouting; }
            set { _DestinationRouting = value; }
        }

        /// <summary>
        /// File which contains processes and error messages
        /// </summary>
        public string LogFile
        {
            get
            {
                // Falls back to Ax9Lib.log inside WorkingDirectory when no name is set. LogToFile
                // keeps only the file-name part, so the shared log always lands in
                // WorkingDirectory even when a folder is given here. If resolving the folder
                // fails, the bare default name is returned.
                var fileName = "Ax9Lib.log";
                try
                {
                    if (!string.IsNullOrEmpty(this._LogFile))
                    {
                        return this._LogFile;
                    }
                    return Path.Combine(WorkingDirectory, fileName);
                }
                catch (Exception ex)
                {
                    var rc = 0;
                    HandleException(ex, ref rc);
                    return fileName;
                }

            }
            set { _LogFile = value; }
        }

        /// <summary>
        /// To create return file items in FAX1, FAX3 or FAX5 standard instead of FAX4
        /// </summary>
        public bool FederalFormat
        {
            get { return _FederalFormat; }
            set { _FederalFormat = value; }
        }

        /// <summary>
        /// Used in dups detection to specify the output analysis report file.
        /// Optional TOC - Dups detection will write duplicate items to this analysis file
        /// </summary>
        public string AnalysisFile
        {
            get { return _AnalysisFile; }
            set { _AnalysisFile = value; }
        }

        /// <summary>
        /// Return type of the ProgressDelegate. Continue to GO, Halt process with STOP
        /// </summary>
        public X9ProgressStatus ProgressStatus
        {
            // DefaultProgressCallback sets this to Stop when the application callback or the
            // dialog's cancel asks to halt, and returns it to the native side as an int.
            get { return _ProgressStatus; }
            set { _ProgressStatus = value; }
        }

        /// <summary>
        /// add AX9LIB output to a log file located in the WorkingDirectory. Also, when processing a file, create a log file with the name of the input file.
        /// </summary>
        public bool EnableLogging
        {
            get { return _EnableLogging; }
            set { _EnableLogging = value; }
        }

        /// <summary>
        /// add AX9LIB verbose output to the trace log file
        /// </summary>
        public bool EnableVerboseLogging
        {
            get { return _EnableVerboseLogging; }
            set { _EnableVerboseLogging = value; }
        }

        /// <summary>
        /// Used during TOC list functions - This specifies the source file when doing duplicate detection with sort selected TOC. This is the master check file
        /// </summary>
        public string SourcePickFile
        {
            get { return _SourcePickFile; }
            set { _SourcePickFile = value; }
        }

        /// <summary>
        /// Optional delegate to receive appliction progress callbacks. Return PROGRESS_GO or PROGRESS_STOP ( The type of ProgressStatus ).
        /// </summary>
        public X9ProgressDelegate ProgressCallback
        {
            // Called from DefaultProgressCallback with the item counts and stage text. Start also
            // keeps it in del while a native call runs.
            get { return _ProgressCallback; }
            set { _ProgressCallback = value; }
        }

        /// <summary>
        /// Default = False, show a Progress dialog when performing a long running operation.
        /// </summary>
        public bool ShowProgressDialog
        {
            // FormProgress appears only when this is true, the process is interactive, and the
            // native side reports more than 100 items.
            get { return _ShowProgressDialog; }
            set { _ShowProgressDialog = value; }
        }

        /// <summary>
        /// Use this internal string to contain additional info about results ( like path to output files )
        /// </summary>
        public string ResultInfo
        {
            get { return _ResultInfo; }
            set { _ResultInfo = value; }
        }

        /// <summary>
        /// Use this internal string to contain elapsed time
        /// </summary>
        public TimeSpan LastProcessTime
        {
            // Start resets this to zero, and Finish sets it to the time elapsed since Start.
            get { return _LastProcessTime; }
            set { _LastProcessTime = value; }
        }

        /// <summary>
        /// Return this internal string message for arror reporting
        /// </summary>
        public string LastMessage
        {
            get { return _LastMessage; }
            set { _LastMessage = value; }
        }

        /// <summary>
        /// Use this internal enum to report the return code
        /// </summary>
        public X9Result LastResult
        {
            // Start resets this to Success. Finish and HandleException overwrite it, as does any
            // helper that runs Finish, such as EnableTrace or LogMessage.
            get { return _LastResult; }
            set { _LastResult = value; }
        }

        public bool UpdateCreditImage
        {
            get { return _UpdateCreditImage; }
            set { _UpdateCreditImage = value; }
        }

        /// <summary>
        /// Read only by SortBofdAccount: Default or First sends nPayorBofdOverride 8, and any other
        /// value sends 2.
        /// </summary>
        public AddendumUsage SortAddendumRecordUsage { get; set; }

        /// <summary>
        /// Copied into X9Parameters2 by StartParam2. ConvertToCatalyst sets it to 1 and
        /// ConvertToFRB to 2 before their Start call, so the value reaches the native call; it
        /// keeps that value afterwards.
        /// </summary>
        internal int FixedLengthTextFileType { get; set; }

        public bool IncludeMicrOnCreditImage { get; set; }


        public bool Add26ForCredit
        {
            get { return _Add26ForCredit; }
            set { _Add26ForCredit = value; }
        }

        public bool Add28ForCredit
        {
            get { return _Add28ForCredit; }
            set { _Add28ForCredit = value; }
        }

        public X9TotalingScheme CreditItemTotalScheme
        {
            get { return _CreditItemTotalScheme; }
            set { _CreditItemTotalScheme = value; }
        }

        public X9TotalingScheme CreditImageTotalScheme
        {
            get { return _CreditImageTotalScheme; }
            set { _CreditImageTotalScheme = value; }
        }

        public X9TotalingScheme CreditAmountTotalScheme
        {
            get { return _CreditAmountTotalScheme; }
            set { _CreditAmountTotalScheme = value; }
        }

        /// <summary>
        /// When this is empty, StartParam2 sends today's date in yyyyMMdd instead.
        /// </summary>
        public string DepositorDate
        {
            get { return _DepositorDate; }
            set { _DepositorDate = value; }
        }

        public string DepositorName
        {
            get { return _DepositorName; }
            set { _DepositorName = value; }
        }

        public string DepositorRouting
        {
            get { return _DepositorRouting; }
            set { _DepositorRouting = value; }
        }

        /// <summary>
        /// This and the other X and Y coordinate properties below are copied unchanged into
        /// X9Parameters2 by StartParam2; the constructor sets their defaults.
        /// </summary>
        public int XAccountNumber
        {
            get { return _XAccountNumber; }
            set { _XAccountNumber = value; }
        }

        public int YAccountNumber
        {
            get { return _YAccountNumber; }
            set { _YAccountNumber = value; }
        }

        public int XDepositorName
        {
            get { return _XDepositorName; }
            set { _XDepositorName = value; }
        }

        public int YDepositorName
        {
            get { return _YDepositorName; }
            set { _YDepositorName = value; }
        }

        public int XDepositorDate
        {
            get { return _XDepositorDate; }
            set { _XDepositorDate = value; }
        }

        public int YDepositorDate
        {
            get { return _YDepositorDate; }
            set { _YDepositorDate = value; }
        }

        public int XDepositorRouting
        {
            get { return _XDepositorRouting; }
            set { _XDepositorRouting = value; }
        }

        public int YDepositorRouting
        {
            get { return _YDepositorRouting; }
            set { _YDepositorRouting = value; }
        }

        public int XAmount
        {
            get { return _XAmount; }
            set { _XAmount = value; }
        }

        public int YAmount
        {
            get { return _YAmount; }
            set { _YAmount = value; }
        }

        public int XItemCount
        {
            get { return _XItemCount; }
            set { _XItemCount = value; }
        }

        public int YItemCount
        {
            get { return _YItemCount; }
            set { _YItemCount = value; }
        }

        public bool AddRecord28ToForwardItems { get; set; }

        public bool AddRecord28OnlyIfNotExists { get; set; }

        public X9YesNoOrDefault AddCreditImages { get; set; }

        public X9YesNoOrDefault InsertCreditBeforeBundle { get; set; }

        /// <summary>
        /// Read by OkToAttemptMethod as the cap on the total number of native calls, counting the
        /// first one. Values 0 and 1 both give a single call, and 3 allows up to three calls.
        /// </summary>
        public int NumberOfRetries { get; set; }

        /// <summary>
        /// Pause before each retry, in milliseconds; OkToAttemptMethod sleeps for it and then logs
        /// the retry.
        /// </summary>
        public int WaitBetweenRetriesMs { get; set; }

        /// <summary>
        /// Only results in this list are retried. The constructor lists FileAccessError and
        /// IOError, so any other failure, or a Success, ends the loop after the current call.
        /// </summary>
        public X9Result[] ResultsToRetry { get; set; }

        public X9ImageFileNameFormat ImageFileNameFormat { get; set; }

        /// <summary>
        /// Replace Nulls With Space when creating CSV files.
        ///
        /// Default = False - do not replace null with space.
        /// True - replace null with space when creating CSV output.
        /// </summary>
        public int ReplaceNullsWithSpace { get; set; }

        /// <summary>
        /// When a 61 record exists and a credit image doesn't exist, AX9Lib will add 61/61s without an image. In rare cases
        /// this will cause an invalid file to be produced.  Set this property to ADD_CREDIT_IMAGE_RECORDS_WITH_NO_IMAGES_DISABLED
        /// to preserve the previous Ax9Lib behavior before version 4.0.24.11.
        ///
        /// Default = 0 (ADD_CREDIT_IMAGE_RECORDS_WITH_NO_IMAGES_DEFAULT), which adds credit image records when no image exists
        /// anywhere in the file and disables when any image exists in the file.
        /// * 1 (ADD_CREDIT_IMAGE_RECORDS_WITH_NO_IMAGES_ENABLED) Always add 61s even with when no images exists.
        /// * 2 (ADD_CREDIT_IMAGE_RECORDS_WITH_NO_IMAGES_DISABLED) Do not add credit image records if no 61s exists in the file.
        /// </summary>
        public int AddCreditImageRecordsWithNoImages { get; set; }

        #endregion

        #region Constructor
        /// <summary>
        /// Creates the native bridge first, then assigns every setting. These are the values
        /// callers get until they change them, for example a single attempt per operation,
        /// Default937 Record 68 formats and credit-image text positions at x 315.
        /// </summary>
        public X9Lib()
        {
            this.oNative = new X9LibNative();

            InternalWorkingDirectory = "";
            // Assigning through the setter also clears the cached InternalWorkingDirectory.
            WorkingDirectory = "";
            VersionSourceRecord61 = 0;
            VersionDestRecord61 = 0;
            VersionSourceRecord68 = X9Record68Format.Default937;
            VersionDestRecord68 = X9Record68Format.Default937;
            AccountNumber = "";
            DestinationFile = "";
            DestinationDescription = "";
            PickFile = "";
            ReportFile = "";
            RepairThreshold = 6;
            RepairImages = false;
            MaxImageSize = 140000;
            // Replaces the 200 from the property initializer, so bundle size is not limited unless
            // a caller sets it.
            MaxBundleItems = 0;
            AuxillaryFile = "";
            CashLetterID = "";
            CreatorDate = "";
            CreatorRouting = "";
            SequenceNumber = "";
            DestinationRouting = "";
            LogFile = "";
            FederalFormat = false;
            AnalysisFile = "";
            ProgressStatus = X9ProgressStatus.Go;
            EnableLogging = false;
            SourcePickFile = "";
            ShowProgressDialog = false;
            ProgressCallback = null;
            // Default text positions all use x 315. They are stacked by y as depositor date 28,
            // name 42, amount 56, item count 70, routing 98 and account number 112.
            XAccountNumber = 315;            // INT:X9CoordinateX20.under_left_addendum
            YAccountNumber = 112;            // INT:X9CoordinateY20.under_left_addendum
            XDepositorRouting = 315;         // INT:X9CoordinateX20.under_left_addendum
            YDepositorRouting = 98;          // INT:X9CoordinateY20.under_left_addendum
            XDepositorName = 315;            // INT:X9CoordinateX20.under_left_addendum
            YDepositorName = 42;             // INT:X9CoordinateY20.under_left_addendum
            XDepositorDate = 315;            // INT:X9CoordinateX20.under_left_addendum
            YDepositorDate = 28;             // INT:X9CoordinateY20.under_left_addendum
            XAmount = 315;                   // INT:X9CoordinateX20.under_left_addendum
            YAmount = 56;                    // INT:X9CoordinateY20.under_left_addendum
            XItemCount = 315;                // INT:X9CoordinateX20.under_left_addendum
            YItemCount = 70;                 // INT:X9CoordinateY20.under_left_addendum
            formProgress = null;
            UpdateCreditImage = false;
            DepositorName = "";
            // Fixed when the object is built; StartParam2 substitutes the current date only when a
            // caller has emptied it.
            DepositorDate = DateTime.Today.ToString("yyyyMMdd");
            DepositorRouting = "";
            Add26ForCredit = false;
            Add28ForCredit = false;
            FixedLengthTextFileType = 0;
            IncludeMicrOnCreditImage = false;
            AddRecord28ToForwardItems = false;
            AddRecord28OnlyIfNotExists = false;
            AddCreditImages = X9YesNoOrDefault.Default;
            InsertCreditBeforeBundle = X9YesNoOrDefault.Default;
            NumberOfRetries = 0;
            WaitBetweenRetriesMs = 100;
            ResultsToRetry = new X9Result[]
                {
                    X9Result.FileAccessError,
                    X9Result.IOError
                };
            SortAddendumRecordUsage = AddendumUsage.Default;
        }
        #endregion

        /// <summary>
        /// Bridge passed to the native library as X9Parameters.callback. It first forwards the item
        /// counts and stage text to ProgressCallback; stage numbers are not passed on. A Stop
        /// answer is recorded in ProgressStatus, and errors in the application callback are traced
        /// rather than thrown. It then drives FormProgress when enabled, and returns ProgressStatus
        /// as an int, which tells the native side whether to continue.
        /// </summary>
        internal int DefaultProgressCallback(int totalItems, int currentItems, int totalStages, int currentStages, string stageDescription)
        {
            try
            {
                try
                {
                    if (this.ProgressCallback != null)
                    {
                        // The form is created as soon as an application callback exists, even if
                        // the dialog never shows; Finish disposes it.
                        if (formProgress == null)
                        {
                            formProgress = new FormProgress();
                        }
                        if (this.ProgressCallback(totalItems, currentItems, stageDescription) == X9ProgressStatus.Stop)
                        {
                            this.ProgressStatus = X9ProgressStatus.Stop;
                        }
                    }
                }
                catch (Exception ex)
                {
                    oNative.x9TraceError("Error in ProcessCallback " + ex.Message);
                }

                // Show the ProgressBarDialog when an input file exceeds 100 items
                if (totalItems <= 100 || !this.ShowProgressDialog || !Environment.UserInteractive)
                {
                    // Small inputs, non-interactive processes such as Windows services, and
                    // callers who did not ask for the dialog return here without touching the
                    // form.
                    return (int)this.ProgressStatus;
                }

                if (formProgress == null)
                {
                    formProgress = new FormProgress();
                }
                formProgress.progressBarItems.Minimum = 0;
                formProgress.progressBarItems.Maximum = totalItems;
                //Don't increment when value is set to Max or the progress bar will crash
                if (currentItems < totalItems)
                {
                    formProgress.progressBarItems.Value = currentItems;
                }
                // Worked example: 150 of 600 items gives 25, shown as "Item 150 of 600 - 25%
                // Complete". The 0.# format drops a zero decimal but keeps one digit, so 1 of 3
                // shows 33.3%.
                double percentComplete = ((double)currentItems / (double)totalItems) * 100.0;
                // A label shows the item count out of total for the progress bar
                formProgress.labelProgress.Text = $"Item {currentItems} of {totalItems} - {percentComplete:0.#}% Complete";
                formProgress.Show();
                // Pumps the message queue so the form repaints and clicks on it can set cancelled
                // while the native call is still running.
                Application.DoEvents();
                formProgress.Update();
                // A cancel on the form becomes Stop, which is returned to the native side below.
                if (formProgress.cancelled)
                {
                    this.ProgressStatus = X9ProgressStatus.Stop;
                }
            }
            catch (Exception ex)
            {
                oNative.x9TraceError("Error in DefaultProcessCallback " + ex.Message);
            }

            return (int)this.ProgressStatus;
        }

        #region Private Methods
        /// <summary>
        /// IGNORE DOCUMENTING
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="rc"></param>
        public void HandleException(Exception ex, ref int rc)
        {
            // Lets integer callers use the X9Result overload and writes the possibly changed code
            // back.
            var result = (X9Result) rc;
            HandleException(ex, ref result);
            rc = (int) result;
        }

        /// <summary>
        /// IGNORE DOCUMENTING
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="result"></param>
        public void HandleException(Exception ex, ref X9Result result)
        {
            // Turns an exception into a result code, stores it in LastResult and LastMessage, and
            // traces it natively. The DLL-load check below runs whatever code came in, so a failed
            // native load always ends as MissingAx9LibDLL or MissingDll.
            try
            {
                // Only a generic Success or Error is replaced, so a specific code the caller
                // already holds is kept. NotImplementedException maps to NotImplemented,
                // UnauthorizedAccessException maps to NetFileAccessError, and any other exception
                // maps to ExceptionError.
                if (result == X9Result.Success || result == X9Result.Error)
                {
                    result = X9Result.ExceptionError;
                    if (ex is NotImplementedException)
                    {
                        result = X9Result.NotImplemented;
                    }
                    if (ex is UnauthorizedAccessException)
                    {
                        result = X9Result.NetFileAccessError;
                    }
                    LastResult = result;
                }

                // Matching uses the upper-cased message. A load failure whose text names ax9lib
                // gives MissingAx9LibDLL, and a load failure naming any other file gives
                // MissingDll.
                string exceptionMessage = ex.Message.ToUpper();
                if (exceptionMessage.Contains("UNABLE TO LOAD DLL") || exceptionMessage.Contains("COULD NOT LOAD FILE"))
                {
                    if (exceptionMessage.Contains("AX9LIB"))
                    {
                        result = X9Result.MissingAx9LibDLL;
                    }
                    else
                    {
                        result = X9Result.MissingDll;
                    }

                    LastResult = result;
                }

                // Stored before GetMessage so that GetMessage can append it to the text for
                // ExceptionError and missing-DLL codes.
                ExceptionMessage = ex.Message;
                GetMessage(result, out _LastMessage);
                oNative.x9TraceError(string.Format("Ax9LibNet Error: {0} {1}", result, ex.Message));
            }
            catch (Exception exception)
            {
                // If building the message or tracing fails, for example because the native DLL
                // cannot load, the error is written to the log file instead.
                this.LogToFile(null, string.Format("Ax9LibNet Error: {0} {1}", result, exception.Message));
            }
        }

        /// <summary>
        /// Returns true if it ok to attempt the method, false otherwise.
        /// </summary>
        /// <param name="attempt">The current attempt.</param>
        /// <param name="result">The last returned result.</param>
        /// <param name="dotnetMethodName">The .Net method name.</param>
        /// <param name="nativeMethodName">The native method name.</param>
        /// <returns></returns>
        private bool OkToAttemptMethod(ref int attempt, X9Result result, string dotnetMethodName, string nativeMethodName)
        {
            // Callers start attempt at 0 and loop while this returns true. Trace with
            // NumberOfRetries 3 and IOError on every call: attempt 0 becomes 1, the first call
            // runs, and attempt becomes 2. Attempts 2 and 3 are within the limit, so two retries
            // run after a pause. Attempt 4 fails the limit and stops the loop, giving three calls
            // in all.
            if (attempt <= 1)
            {
                attempt = 1;
            }

            // The first pass ignores the incoming result, so the Success left by Start never
            // prevents the first native call.
            if (attempt == 1)
            {
                attempt = attempt + 1;
                return true;
            }

            // After the first call the loop stops unless the last result is in ResultsToRetry.
            // Success is not listed by default, so a successful call ends the loop.
            var isRetriableResult = ResultsToRetry.Contains(result);
            if (!isRetriableResult)
            {
                return false;
            }

            var isWithinAttemptCount = attempt <= NumberOfRetries;
            if (isWithinAttemptCount)
            {
                if (attempt > 1)
                {
                    // Retries are logged through LogMessage, which writes only when verbose
                    // logging is on. LogMessage also runs Finish, so LastResult and LastMessage
                    // are refreshed before the retry.
                    Thread.Sleep(WaitBetweenRetriesMs);
                    LogMessage($"Retrying {nativeMethodName} in {dotnetMethodName} ({attempt} of {NumberOfRetries} attempts) after {WaitBetweenRetriesMs} milliseconds. {result}");
                }
                attempt = attempt + 1;
                return true;
            }

            return false;
        }

        /// <summary>
        /// A null or empty source leaves the target unchanged, so any value already in the target
        /// is kept.
        /// </summary>
        private void CopyIfExists(string from, ref string to)
        {
            if (from != null && from.Length > 0)
            {
                to = from;
            }
        }

        /// <summary>
        /// Used for DepositorDate, where an empty property falls back to the default passed in,
        /// which is the current date.
        /// </summary>
        private void CopyOrDefault(string from, ref string to, string defaultValue)
        {
            if (from != null && from.Length > 0)
            {
                to = from;
            }
            else
            {
                to = defaultValue;
            }

        }

        /// <summary>
        /// Per-call reset shared by every operation. It clears the timing and messages, resets
        /// LastResult, restarts the clock, hands WorkingDirectory to the native library and logs
        /// the assembly folder. It always returns Success, so operations that need only this step,
        /// such as the license and MICR helpers, do not require a working directory.
        /// </summary>
        private X9Result Start()
        {
            if (EnableLogging)
            {
                LogToFile(null, "Start");
            }
            LastProcessTime = default(TimeSpan);
            LastMessage = "";
            ExceptionMessage = "";
            KeepExtensionForLog = false;
            LastResult = X9Result.Success;
            StartDateTime = DateTime.Now;
            // Reading WorkingDirectory here also creates the folder when a value is set.
            oNative.ax9SetWorkDir(WorkingDirectory);
            var folder = GetExecutingDirectory();
            if (EnableLogging)
            {
                LogToFile("", "X9Lib ExecutingDirectory:{0}", folder);
            }

            return X9Result.Success;
        }

        /// <summary>
        /// Builds X9Parameters from the properties. With an empty WorkingDirectory it returns
        /// WorkingDirectoryNotSet and leaves p with only its defaults, so callers must check the
        /// code before they rely on p.
        /// </summary>
        internal X9Result Start(out X9Parameters p)
        {
            var rc = Start();
            p = new X9Parameters();
            if (rc == X9Result.Success && string.IsNullOrEmpty(WorkingDirectory))
            {
                rc = X9Result.WorkingDirectoryNotSet;
            }
            if (rc == X9Result.Success)
            {
                p.bNonABAtoCredit = false;
                CopyIfExists(WorkingDirectory, ref p.szWorkingDir);
                CopyIfExists(ReportFile, ref p.szReportFileName);
                CopyIfExists(PickFile, ref p.szPickFileName);
                CopyIfExists(AuxillaryFile, ref p.szAuxFileName);
                CopyIfExists(DestinationFile, ref p.szDestFileName);

                // Example of the remapping below: a VersionDestRecord61 of 55 is sent as 15, and
                // every other value passes through unchanged. StartParam2 later sees the remapped
                // value.
                p.nVersion61Dest = VersionDestRecord61;
                // Backwards compatibility for Exchange 35, 55, 75, 95
                if (p.nVersion61Dest == 35 || p.nVersion61Dest == 55 || p.nVersion61Dest == 75 || p.nVersion61Dest == 95)
                {
                    p.nVersion61Dest = 15;
                }
                p.nVersion61Sour = VersionSourceRecord61;
                p.szDestFileName = DestinationFile;
                p.szPickFileName = PickFile;
                p.szReportFileName = ReportFile;
                p.nRepairThreshold = RepairThreshold;
                p.bRepairImages = RepairImages;
                p.nMaxImageSize = MaxImageSize;
                p.nMaxBundleItems = MaxBundleItems;
                p.szCashLetterID = CashLetterID;
                p.szCreatorDate = CreatorDate;
                p.szCreatorRouting = CreatorRouting;
                p.szDestinationRouting = DestinationRouting;
                p.bFed = this.FederalFormat;
                p.bLogging = EnableLogging;
                // The native side calls back into this instance rather than straight into the
                // application delegate, so the dialog and the Stop handling apply.
                p.callback = this.DefaultProgressCallback;
                del = ProgressCallback;
                // Sequence and account are sent as fixed-width byte arrays of 16 and 21 entries.
                p.arSequence = axConvert.StrToByteArray(SequenceNumber, 16);
                p.arAccount = axConvert.StrToByteArray(AccountNumber, 21);
                p.nDataLength = 0;
                p.szData = "";
            }
            if (rc == X9Result.Success)
            {
                // Tracing is reconfigured on every successful setup. EnableTrace runs Finish
                // itself, so LastResult and LastMessage reflect the trace call until the
                // operation's own Finish.
                EnableTrace(LogFile, EnableVerboseLogging);
            }
            return (X9Result)rc;
        }

        /// <summary>
        /// Adds the 3072-character szData buffer that native calls fill with output text, and
        /// reports its full size in nDataLength.
        /// </summary>
        internal X9Result Start(out X9Parameters p, out StringBuilder sb)
        {
            var rc = Start(out p);
            axString.InitStr(3072, ref p.szData, out sb);
            p.nDataLength = 3072;
            return rc;
        }

        /// <summary>
        /// True for destination Record 61 versions 5, 25 and 45. StartParam2 then sends Default for
        /// all three credit totaling schemes instead of the properties.
        /// </summary>
        private bool IsWells936(int version)
        {
            return version == 5 ||
                   version == 25 ||
                   version == 45;
        }

        /// <summary>
        /// Builds X9Parameters2 from the Record 68, credit, depositor and coordinate properties.
        /// dest61 is the destination Record 61 version after the remapping in Start(out
        /// X9Parameters), so a VersionDestRecord61 of 55 is tested here as 15.
        /// </summary>
        internal void StartParam2(int dest61, out X9Parameters2 p2)
        {
            p2 = new X9Parameters2
            {
                Version68Sour = VersionSourceRecord68,
                Version68Dest = VersionDestRecord68,
                bUpdateCreditImage = UpdateCreditImage,
                szDepositorName = DepositorName,
                szDepositorRouting = DepositorRouting,
                nXAccountNumber = XAccountNumber,
                nYAccountNumber = YAccountNumber,
                nXDepositorRouting = XDepositorRouting,
                nYDepositorRouting = YDepositorRouting,
                nXDepositorName = XDepositorName,
                nYDepositorName = YDepositorName,
                nXDepositorDate = XDepositorDate,
                nYDepositorDate = YDepositorDate,
                nXAmount = XAmount,
                nYAmount = YAmount,
                nXItemCount = XItemCount,
                nYItemCount = YItemCount,
                bAdd26ForCredit = Add26ForCredit,
                bAdd28ForCredit = Add28ForCredit
            };
            CopyOrDefault(DepositorDate, ref p2.szDepositorDate, DateTime.Today.ToString("yyyyMMdd")); // Length 8 YYYYMMDD
            if (IsWells936(dest61)) // Send Default
            {
                p2.CreditAmountTotalScheme = X9TotalingScheme.Default;
                p2.CreditImageTotalScheme = X9TotalingScheme.Default;
                p2.CreditItemTotalScheme = X9TotalingScheme.Default;
            }
            else
            {
                p2.CreditItemTotalScheme = CreditItemTotalScheme;
                p2.CreditImageTotalScheme = CreditImageTotalScheme;
                p2.CreditAmountTotalScheme = CreditAmountTotalScheme;
            }
            p2.FixedLengthTextFileType = FixedLengthTextFileType;
            p2.IncludeMicrOnCreditImage = IncludeMicrOnCreditImage;
            p2.AddRecord28ToForwardItems = AddRecord28ToForwardItems;
            p2.AddRecord28OnlyIfNotExists = AddRecord28OnlyIfNotExists;
            p2.AddCreditImages = AddCreditImages;
            p2.InsertCreditBeforeBundle = InsertCreditBeforeBundle;
            p2.ImageFileNameFormat = ImageFileNameFormat;
            p2.ReplaceNullsWithSpace = ReplaceNullsWithSpace;
            p2.AddCreditImageRecordsWithNoImages = AddCreditImageRecordsWithNoImages;
            // Allocates the 94-entry reserved block, all zero.
            p2.Reserved = new int[94];
        }

        /// <summary>
        /// Combines the buffer overload with StartParam2, reading p.nVersion61Dest after Start has
        /// remapped it.
        /// </summary>
        internal X9Result Start(out X9Parameters p, out X9Parameters2 p2, out StringBuilder sb)
        {
            var rc = Start(out p, out sb);
            StartParam2(p.nVersion61Dest, out p2);

            return rc;
        }

        internal X9Result Start(out X9Parameters p, out X9Parameters2 p2)
        {
            var rc = Start(out p);
            StartParam2(p.nVersion61Dest, out p2);
            return rc;
        }

        /// <summary>
        /// Like Start(out X9Parameters, out StringBuilder), but preloads a non-empty input into
        /// szData. nDataLength still reports 3072; callers that send data set it to the data length
        /// themselves.
        /// </summary>
        internal X9Result Start(string input, out X9Parameters p, out StringBuilder sb)
        {
            var rc = Start(out p);
            if (string.IsNullOrEmpty(input))
            {
                axString.InitStr(3072, ref p.szData, out sb);
            }
            else
            {
                axString.InitStr(input, 3072, ref p.szData, out sb);
            }
            p.nDataLength = 3072;
            return rc;
        }

        internal X9Result Start(string input, out X9Parameters p, out X9Parameters2 p2, out StringBuilder sb)
        {
            var rc = Start(input, out p, out sb);
            StartParam2(p.nVersion61Dest, out p2);
            return rc;
        }

        /// <summary>
        /// Acts only when no destination was given. The output then goes to WorkingDirectory under
        /// the input's file name, with destExt appended when addDestExt is true, so input.937 with
        /// ".x" becomes input.937.x.
        /// </summary>
        internal void SetFileDefaults(ref X9Parameters param, string fileName, bool addDestExt, string destExt)
        {
            if (string.IsNullOrEmpty(param.szDestFileName))
            {
                param.szDestFileName = Path.Combine(WorkingDirectory, Path.GetFileName(fileName));
                if (addDestExt)
                {
                    param.szDestFileName += destExt;
                }
            }
        }

        /// <summary>
        /// Packs the first 32 flag entries into a mask, with entry i setting bit i when it equals
        /// exactly 1. For example, entries 0 and 19 set give 0x00080001. The array must hold at
        /// least 32 entries.
        /// </summary>
        private uint GetBits(ref int[] LicData)
        {
            uint nBits = 0;
            uint nOne = 0x00000001;

            for (var i = 0; i < 32; i++)
            {
                if (LicData[i] == 1)
                {
                    nBits |= nOne;
                }
                nOne = nOne << 1;
            }

            return nBits;
        }

        /// <summary>
        /// An expdate of -1 means no expiry date: the text reads "Free Version" when nFreeBit is 0
        /// and "Does not expire" otherwise. Any other value is counted in seconds from the 1970
        /// base date and shown as a short date, so 86400 shows the day after the base date.
        /// </summary>
        private string GetExpirationDesc(int expdate, int nFreeBit)
        {
            string sExpDate;
            if (expdate == -1)
            {
                if (nFreeBit == 0)
                {
                    sExpDate = "Free Version";
                }
                else
                {
                    sExpDate = "Does not expire";
                }
            }
            else
            {
                var baseDate = new DateTime(1970, 01, 01, 0, 0, 0);
                var expirationDate = baseDate.AddSeconds(expdate);
                sExpDate = $"Expires {expirationDate.ToShortDateString()}";
            }

            return sExpDate;
        }

        /// <summary>
        /// Get license information from calling AX9LIB GetLicData
        /// </summary>
        /// <param name="info">An X9LicenseInfo struct containing date and feature bits.</param>
        /// <returns>AX9LIB return code on success, otherwise a system or custom return code.</returns>
        public X9Result GetLicenseInfo(out X9LicenseInfo info)
        {
            // Decodes the native license flag array into X9LicenseInfo. A missing array, or a zero
            // in the LIC_AX_947 entry, is reported as LicenseRequired before any feature is read.
            // Each feature is true only when its entry is exactly 1. A failure reading the second
            // library's flags does not change the result.
            info = new X9LicenseInfo();
            var rc = X9Result.Success;
            try
            {
                int[] pLicData;
                var expdate = 0;
                rc = (X9Result) oNative.ax9GetLicenseInfo(ref expdate, out pLicData);
                if (rc == X9Result.Success)
                {
                    if (pLicData == null || pLicData[(int) LicAxflag.LIC_AX_947] == 0)
                    {
                        rc = X9Result.LicenseRequired;
                    }
                }

                if (rc == X9Result.Success)
                {
                    info.Features.E13B = pLicData[(int)LicAxflag.LIC_AX_ALLOW_ON_US] == 1;
                    info.Features.Server = pLicData[(int) LicAxflag.LIC_AX_SIZE] == 1;
                    info.Features.ImageRepair = pLicData[(int) LicAxflag.LIC_AX_REPAIR] == 1;
                    info.Features.MICRVerify = pLicData[(int) LicAxflag.LIC_AX_USES_MICR_LINE] == 1;
                    info.Features.MICRBatch = pLicData[(int) LicAxflag.LIC_AX_MICR_BATCH] == 1;
                    info.Features.Class1 = pLicData[(int) LicAxflag.LIC_AX_SPEED1] == 1;
                    info.Features.Class2 = pLicData[(int) LicAxflag.LIC_AX_SPEED2] == 1;
                    info.Features.Class3 = pLicData[(int) LicAxflag.LIC_AX_SPEED3] == 1;
                    info.Features.Class4 = pLicData[(int) LicAxflag.LIC_AX_SPEED4] == 1;
                    info.Features.Class5 = pLicData[(int) LicAxflag.LIC_AX_SPEED5] == 1;
                    info.Features.FieldParse = pLicData[(int) LicAxflag.LIC_AX_CUTTER_SORT] == 1;
                    info.Features.Bar39 = pLicData[(int) LicAxflag.LIC_AX_BARCODE] == 1;
                    info.Features.X9RCC = pLicData[(int) LicAxflag.LIC_AX_RCC_N_62] == 1;
                    info.Features.BarDM = pLicData[(int) LicAxflag.LIC_AX_BARCODE_DM] == 1;
                    info.Features.PDF = pLicData[(int) LicAxflag.LIC_AX_PDF417] == 1;
                    info.Features.ClickMode = pLicData[(int) LicAxflag.LIC_AX_CLICK_LOWS] == 1;
                    info.Features.X937 = pLicData[(int) LicAxflag.LIC_AX_947] == 1;
                    info.Features.X9180 = pLicData[(int) LicAxflag.LIC_AX_X9180] == 1;
                    info.Features.X9TIFFQUALIFY = pLicData[(int) LicAxflag.LIC_AX_X9TIFFQUALIFY] == 1;
                    info.Features.VMOK = pLicData[(int) LicAxflag.LIC_AX_VMOK] == 1;
                    // ExpirationDate always uses the "Does not expire" wording for -1, while
                    // QualifierExpirationDate says "Free Version" when the X9180 entry is 0.
                    info.ExpirationDate = GetExpirationDesc(expdate, 1);
                    info.QualifierExpirationDate = GetExpirationDesc(expdate, pLicData[(int) LicAxflag.LIC_AX_X9180]);
                    // Only a positive date counts as temporary; -1 (no expiry) and 0 do not.
                    info.IsTemporary = expdate > 0;
                    info.Features.Bits = GetBits(ref pLicData);

                    for (var i = 0; i < 32; i++)
                    {
                        info.Features.Auth[i] = (pLicData[i] == 1);
                    }
                }

                if (rc == X9Result.Success)
                {
                    // The second library's flags are optional: when the query fails,
                    // AmpLibFeatures keeps its defaults and the overall result goes back to
                    // Success.
                    rc = (X9Result) oNative.ax9GetAmplibLicenseInfo(out var pAmpData);
                    if (rc == X9Result.Success)
                    {
                        info.AmpLibFeatures.AmpLib = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_AMPLIB_AX9LIB] == 1;
                        info.AmpLibFeatures.Speed1 = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_SPEED1] == 1;
                        info.AmpLibFeatures.Speed2 = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_SPEED2] == 1;
                        info.AmpLibFeatures.Speed3 = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_SPEED3] == 1;
                        info.AmpLibFeatures.Speed4 = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_SPEED4] == 1;
                        info.AmpLibFeatures.Speed5 = pAmpData[(int)LicAmplibflags.LIC_AMPLIB_SPEED5] == 1;
                        info.AmpLibFeatures.Bits = GetBits(ref pAmpData);
                    }
                    else
                    {
                        rc = X9Result.Success;
                    }
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Adds the **ERROR** prefix and writes to the same shared and per-input logs as LogToFile.
        /// </summary>
        private void LogToFileAsError(string inputFileName, string fmt, params object[] args)
        {
            LogToFile(inputFileName, $"**ERROR** {fmt}", args);
        }

        /// <summary>
        /// Appends one line to the shared log in WorkingDirectory, and to a per-input log beside it
        /// when inputFileName is given. Each line is prefixed with the caller's method name from
        /// GetMethodName. Nothing is written unless the working folder exists, and every failure is
        /// swallowed, so logging never changes an operation's result.
        /// </summary>
        protected void LogToFile(string inputFileName, string fmt, params object[] args)
        {
            try
            {
                var methodName = GetMethodName();
                if (string.IsNullOrEmpty(WorkingDirectory))
                {
                    return;
                }
                if (!Directory.Exists(WorkingDirectory))
                {
                    return;
                }
                // Only the file-name part of LogFile is used, and the log is always opened in
                // append mode inside WorkingDirectory.
                using (var sw = new StreamWriter(Path.Combine(WorkingDirectory, Path.GetFileName(LogFile)), true))
                {
                    sw.WriteLine($"{methodName}: {string.Format(fmt, args)}");
                }

                if (!string.IsNullOrEmpty(inputFileName))
                {
                    // For input items.csv the per-input log is items.log, or items.csv.log when
                    // KeepExtensionForLog is set.
                    var baseFileName = KeepExtensionForLog
                                           ? Path.Combine(WorkingDirectory, Path.GetFileName(inputFileName) + ".log")
                                           : Path.Combine(WorkingDirectory,
                                                          Path.GetFileNameWithoutExtension(inputFileName) + ".log");

                    using (var sw = new StreamWriter(baseFileName, true))
                    {
                        sw.WriteLine($"{methodName}: {string.Format(fmt, args)}");
                    }
                }
            }
            catch
            {
                //ignored
            }
        }

        /// <summary>
        /// Logs the first parameter block only; an empty X9Parameters2 fills the signature and the
        /// flag keeps it out of the log.
        /// </summary>
        internal void LogX9Parameters(string filename, X9Parameters param)
        {
            LogX9Parameters(filename, param, new X9Parameters2(),false);
        }

        internal void LogX9Parameters(string filename, X9Parameters param, X9Parameters2 param2)
        {
            LogX9Parameters(filename, param, param2, true);
        }

        /// <summary>
        /// Writes a field-by-field dump when EnableLogging is on. GetMethodName skips frames whose
        /// names contain "Parameter" or "Log", so it names the operation that asked for the dump.
        /// Each field is a separate LogToFile call, so every line goes to both the shared and the
        /// per-input log.
        /// </summary>
        internal void LogX9Parameters(string filename, X9Parameters param, X9Parameters2 param2, bool bLogParam2)
        {
            var methodName = GetMethodName();
            if (!EnableLogging)
            {
                return;
            }

            if (!string.IsNullOrEmpty(methodName))
            {
                if ((object)param != null)
                {
                    LogToFile(filename, "AX9LibNet: {0} with input AX9 Parameters ", methodName);
                }
                else
                {
                    LogToFile(filename, "AX9LibNet: {0} ", methodName);
                }
            }
            else
            {
                if ((object)param != null)
                {
                    LogToFile(filename, "AX9LibNet function with input AX9 Parameters ");
                }
                else
                {
                    LogToFile(filename, "AX9LibNet function ");
                }
            }

            if (!string.IsNullOrEmpty(filename))
            {
                LogToFile(filename, "Filename: {0} ", filename);
            }

            if ((object)param != null)
            {
                LogToFile(filename, "Input Parameters: ");
                LogToFile(filename, "      szDestinationRouting = {0}", param.szDestinationRouting);
                LogToFile(filename, "      szCreatorRouting = {0}", param.szCreatorRouting);
                LogToFile(filename, "      szCreatorDate = {0}", param.szCreatorDate);
                LogToFile(filename, "      szWorkingDir = {0}", param.szWorkingDir);
                // A buffer that is empty or starts with a NUL character is logged as empty, rather
                // than as the unused 3072-character buffer.
                string szData = "";
                if (param.szData.Length > 0 && param.szData[0] != 0)
                {
                    szData = param.szData;
                }
                LogToFile(filename, "      szData = {0}", szData);
                LogToFile(filename, "      szAuxFileName = {0}", param.szAuxFileName);
                LogToFile(filename, "      szDestFileName = {0}", param.szDestFileName);
                LogToFile(filename, "      szPickFileName = {0}", param.szPickFileName);
                LogToFile(filename, "      szReportFileName = {0}", param.szReportFileName);
                LogToFile(filename, "      szCashLetterID = {0}", param.szCashLetterID);
                LogToFile(filename, "      nCsvOn = {0}", param.eCsvOn);
                LogToFile(filename, "      nCashLetter = {0}", param.nCashLetter);
                LogToFile(filename, "      nBundle = {0}", param.nBundle);
                LogToFile(filename, "      nItem = {0}", param.nItem);
                LogToFile(filename, "      nRecord = {0}", param.nRecord);
                LogToFile(filename, "      nField = {0}", param.nField);
                LogToFile(filename, "      nDataLength = {0}", param.nDataLength);
                LogToFile(filename, "      nFileSet = {0}", param.nFileSet);
                LogToFile(filename, "      nTiffOutput = {0}", param.eTiffOutput);
                LogToFile(filename, "      nRepair = {0}", param.bRepair);
                LogToFile(filename, "      nUp = {0}", param.nUp);
                LogToFile(filename, "      nOccurrence = {0}", param.nOccurrence);
                LogToFile(filename, "      nLogging = {0}", param.bLogging);
                LogToFile(filename, "      nTiffVerify = {0}", param.bTiffVerify);
                LogToFile(filename, "      nFed = {0}", param.bFed);
                LogToFile(filename, "      szSequence = {0}", param.arSequence);
                LogToFile(filename, "      nVersion61Sour = {0}", param.nVersion61Sour);
                LogToFile(filename, "      nVersion61Dest = {0}", param.nVersion61Dest);

                // The second block is dumped only when the caller supplied a real X9Parameters2.
                if (bLogParam2)
                {
                    LogToFile(filename, "      Version68Sour = {0}", param2.Version68Sour);
                    LogToFile(filename, "      Version68Dest = {0}", param2.Version68Dest);
                    LogToFile(filename, "      bUpdateCreditImage = {0}", param2.bUpdateCreditImage);
                    LogToFile(filename, "      szDepositorDate = {0}", param2.szDepositorDate);
                    LogToFile(filename, "      szDepositorName = {0}", param2.szDepositorName);
                    LogToFile(filename, "      nXAccountNumber = {0}", param2.nXAccountNumber);
                    LogToFile(filename, "      nYAccountNumber = {0}", param2.nYAccountNumber);
                    LogToFile(filename, "      nXDepositorName = {0}", param2.nXDepositorName);
                    LogToFile(filename, "      nYDepositorName = {0}", param2.nYDepositorName);
                    LogToFile(filename, "      nXDepositorDate = {0}", param2.nXDepositorDate);
                    LogToFile(filename, "      nYDepositorDate = {0}", param2.nYDepositorDate);
                    LogToFile(filename, "      nXAmount = {0}", param2.nXAmount);
                    LogToFile(filename, "      nYAmount = {0}", param2.nYAmount);
                    LogToFile(filename, "      nXItemCount = {0}", param2.nXItemCount);
                    LogToFile(filename, "      nYItemCount = {0}", param2.nYItemCount);
                    LogToFile(filename, "      szDepositorRouting = {0}", param2.szDepositorRouting);
                    LogToFile(filename, "      nXDepositorRouting = {0}", param2.nXDepositorRouting);
                    LogToFile(filename, "      nYDepositorRouting = {0}", param2.nYDepositorRouting);
                    LogToFile(filename, "      bAdd26ForCredit = {0}", param2.bAdd26ForCredit);
                    LogToFile(filename, "      bAdd28ForCredit = {0}", param2.bAdd28ForCredit);
                    LogToFile(filename, "      addRecord28ToForwardItems = {0}", param2.AddRecord28ToForwardItems);
                    LogToFile(filename, "      addRecord28OnlyIfNotExists = {0}", param2.AddRecord28OnlyIfNotExists);
                }
                LogToFile(filename, "      nConvertImages = {0}", param.bConvertImages);
                LogToFile(filename, "      szAccount = {0}", param.arAccount);
                LogToFile(filename, "      bNonABAtoCredit = {0}", param.bNonABAtoCredit);
                LogToFile(filename, "      nMaxBundleItems = {0}", param.nMaxBundleItems);
                LogToFile(filename, "      bRepairImages = {0}", param.bRepairImages);
                LogToFile(filename, "      nRepairThreshold = {0}", param.nRepairThreshold);
                LogToFile(filename, "      nMaxImageSize = {0}", param.nMaxImageSize);
            }
        }

        /// <summary>
        /// When EnableLogging is on, logs the three conversion settings as their integer enum
        /// values, or a note that no conversions were given.
        /// </summary>
        private void LogX9Conversions(string filename, X9Conversions conversions)
        {
            var rc = 0;
            if (!EnableLogging)
            {
                return;
            }

            if ((object)conversions != null)
            {
                LogToFile(filename, "X9 Conversion Parameters: ", rc);
                rc = (int)conversions.convertTiffToByte;
                LogToFile(filename, "      convertTiffToByte = {0}", rc);
                rc = (int) conversions.convertToByte;
                LogToFile(filename, "      convertToByte = {0}", rc);
                rc = (int) conversions.convertToChar;
                LogToFile(filename, "      convertToChar = {0}", rc);
            }
            else
            {
                LogToFile(filename, "No Conversion Parameters present", rc);
            }
        }

        /// <summary>
        /// When EnableLogging is on, logs the second pick file that SortDetectDups copies from
        /// SourcePickFile.
        /// </summary>
        private void LogX9ParametersExtra(string filename, X9ParametersExtra extra)
        {
            var rc = 0;
            if (!EnableLogging)
            {
                return;
            }

            if ((object)extra != null)
            {
                LogToFile(filename, "X9 Extra Parameters: ", rc);
                LogToFile(filename, "      szPickFileTwo = %s\r\n", extra.szPickFileTwo);
            }
            else
            {
                LogToFile(filename, "No X9 Extra Parameters present", rc);
            }
        }

        /// <summary>
        /// Closes every operation. It computes LastProcessTime, optionally forgives non-conforming
        /// results, fills LastMessage, stores LastResult, disposes the progress form and logs the
        /// outcome. nResult is passed by ref because it may be rewritten. If anything here throws,
        /// a result that is still Success is replaced by the code mapped from the exception.
        /// </summary>
        protected void Finish(string filename, ref X9Result nResult, bool ignoreNonConforming = false, bool ignoreInvalidChars = false)
        {
            try
            {
                LastProcessTime = DateTime.Now - StartDateTime;
                // With ignoreNonConforming set, a NonConforming result is reported as Success.
                if (ignoreNonConforming && nResult == X9Result.NonConforming)
                {
                    nResult = X9Result.Success;
                }
                // The same flag also turns InvalidCharsInSourceFile into Success.
                if (ignoreNonConforming && nResult == X9Result.InvalidCharsInSourceFile)
                {
                    nResult = X9Result.Success;
                }
                // For a missing license the message comes from the native availability query,
                // using the folders stored by RefreshLicense, instead of the generic text for the
                // code.
                if (nResult == X9Result.LicenseRequired)
                {
                    var avail = LicAvailability.Available;
                    var info = "";
                    oNative.ax9GetLicenseAvailability((int)LicProductCode.Ax9Lib, PrimaryFolder, SecondaryFolder, ref avail, ref info);
                    _LastMessage = info;
                }
                else
                {
                    GetMessage(nResult, out _LastMessage);
                }
                LastResult = nResult;
                // Disposing here means the next operation starts without a dialog;
                // DefaultProgressCallback creates a new one when needed.
                if (formProgress != null)
                {
                    formProgress.Hide();
                    formProgress.Dispose();
                    formProgress = null;
                }

                if (EnableLogging)
                {
                    // Missing-DLL results get an extra log line naming the executing folder where
                    // the DLLs must be placed.
                    if (nResult == X9Result.MissingAx9LibDLL || nResult == X9Result.MissingDll)
                    {
                        LogToFile(filename, "{0}. X9LIB SDK for .NET requires ALL DLLs in the application folder.  Copy 'C:\\Program Files\\MelsaRia\\Ax9Lib\\bin\\*.dll to '{1}' (or '\\bin' for a Website).  For Websites, you may also need to add the application folder to the PATH, and it is required that you call X9Lib methods on a separate thread if running under IIS.", nResult, GetExecutingDirectory());
                    }
                    LogToFile(filename, "Result is {0}", nResult);
                }
            }
            catch (Exception ex)
            {
                // The exception text replaces the message built above, and then HandleException
                // overwrites LastMessage with its own text.
                LastMessage = ex.Message;
                var rc = 0;
                HandleException(ex, ref rc);
                // Only a Success result is replaced, so an earlier failure code is kept.
                if (nResult == X9Result.Success)
                {
                    nResult = (X9Result)rc;

                }
                LastResult = nResult;
            }
        }

        #endregion

        /// <summary>
        /// Indexes into the native license flag array used by GetLicenseInfo, GetLicense and the
        /// GetLicenseInfo(out string, out uint) overload. GetBits still reads all 32 entries,
        /// including indexes with no name here.
        /// </summary>
        internal enum LicAxflag
        {
            LIC_AX_ALLOW_ON_US = 0,
            LIC_AX_SIZE = 1,
            LIC_AX_SPEED1 = 2,
            LIC_AX_SPEED2 = 3,
            LIC_AX_SPEED3 = 4,
            LIC_AX_SPEED4 = 5,
            LIC_AX_SPEED5 = 6,
            LIC_AX_REPAIR = 7,
            LIC_AX_USES_MICR_LINE = 8,
            LIC_AX_MICR_BATCH = 9,
            LIC_AX_CUTTER_SORT = 10,
            LIC_AX_BARCODE = 11,
            LIC_AX_PRODUCT_PIC = 12,
            LIC_AX_RCC_N_62 = 13,
            LIC_AX_PRODUCT_S100 = 14,
            LIC_AX_BARCODE_DM = 15,
            LIC_AX_PDF417 = 16,
            LIC_AX_CLICK_LOWS = 17,
            LIC_AX_947 = 19,
            LIC_AX_PDF417_SFLD = 20,
            LIC_AX_X9180 = 22,
            LIC_AX_X9TIFFQUALIFY = 23,
            LIC_AX_VMOK = 27
        }

        /// <summary>
        /// Indexes into the second flag array returned by ax9GetAmplibLicenseInfo; GetBits packs
        /// all 32 of its entries.
        /// </summary>
        internal enum LicAmplibflags
        {
            // NOTE: when adding to this list maintain same order as for LicProductCode enum
            LIC_AMPLIB_SPEED1 = 2,
            LIC_AMPLIB_SPEED2 = 3,
            LIC_AMPLIB_SPEED3 = 4,
            LIC_AMPLIB_SPEED4 = 5,
            LIC_AMPLIB_SPEED5 = 6,
            LIC_AMPLIB_AMPLIB_AX9LIB = 14
        }

    }
}
