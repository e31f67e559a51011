/*
 * Declares the full COM-visible contract of the X9 library, pairing settable properties with
 * methods. The properties carry options and identifiers such as record versions, routing numbers,
 * depositor data, endorsement positions and logging switches. Most methods take a file name and
 * return an X9Result code, and hand back any extra data through out parameters. Items inside a
 * file are addressed by a cash letter, bundle and item index, and fields by record, field and
 * occurrence numbers. The interface is dual, so late-bound script clients and early-bound clients
 * reach the same members, in declaration order for the vtable.
 */
using System;
using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib
{
    /// <summary>Interface with full available functions</summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual),
    Guid("34C04CE1-771F-4EB5-BFF5-61E14921F6AC")]
    public interface IX9Lib
    {
        ///////////////////////////////////////////////////////////////////
        // Properties
        ///////////////////////////////////////////////////////////////////
        string WorkingDirectory { get; set; }
        /// <summary>
        /// A string font setting, separate from the endorseFont argument of SetEndorseOptions.
        /// </summary>
        string EndorseFontStyle { get; set; }
        /// <summary>
        /// Record versions come as independent source and destination setters, so input and output
        /// versions can be set to different values.
        /// </summary>
        int VersionSourceRecord61 { get; set; }
        int VersionDestRecord61 { get; set; }
        int VersionSource { get; set; }
        int VersionDestination { get; set; }
        /// <summary>
        /// Unlike the int version properties above, the record 68 versions are typed as the
        /// X9Record68Format enum, so C# callers are limited to that enum's members at compile time.
        /// </summary>
        X9Record68Format VersionSourceRecord68 { get; set; }
        X9Record68Format VersionDestRecord68 { get; set; }
        string AccountNumber { get; set; }
        string DestinationFile { get; set; }
        string PickFile { get; set; }
        string ReportFile { get; set; }
        /// <summary>
        /// RepairImages is a bool here, while IX9LibClassic declares the same property as an int.
        /// </summary>
        int RepairThreshold { get; set; }
        bool RepairImages { get; set; }
        int MaxImageSize { get; set; }
        int MaxBundleItems { get; set; }
        string AuxillaryFile { get; set; }
        string CashLetterID { get; set; }
        string CreatorDate { get; set; }
        string CreatorRouting { get; set; }
        string SequenceNumber { get; set; }
        string DestinationRouting { get; set; }
        string DestinationDescription { get; set; }
        /// <summary>
        /// FederalFormat is a bool here, while the classic interface uses an int; ConvertFromNsf
        /// also takes its own fed flag per call.
        /// </summary>
        bool FederalFormat { get; set; }
        string AnalysisFile { get; set; }
        bool UpdateCreditImage { get; set; }
        bool IncludeMicrOnCreditImage { get; set; }
        /// <summary>
        /// Separate flags for record 26 and record 28 on credits, both independent of
        /// AddRecord28ToForwardItems below.
        /// </summary>
        bool Add26ForCredit { get; set; }
        bool Add28ForCredit { get; set; }
        string DepositorDate { get; set; }
        string DepositorName { get; set; }
        string DepositorRouting { get; set; }
        /// <summary>
        /// ProgressStatus is typed as X9ProgressStatus here and as a plain int in the classic
        /// interface.
        /// </summary>
        X9ProgressStatus ProgressStatus { get; set; }
        string LogFile { get; set; }
        bool EnableLogging { get; set; }
        bool EnableVerboseLogging { get; set; }
        string SourcePickFile { get; set; }
        bool ShowProgressDialog { get; set; }
        /// <summary>
        /// Holds a delegate, so a .NET caller can assign a method or lambda matching
        /// X9ProgressDelegate's signature.
        /// </summary>
        X9ProgressDelegate ProgressCallback { get; set; }
        /// <summary>
        /// These three are get-only, so callers can read them but cannot set them; LastResult has
        /// the same type that the methods return.
        /// </summary>
        TimeSpan LastProcessTime { get; }
        string LastMessage { get; }
        X9Result LastResult { get; }
        /// <summary>
        /// Twelve int coordinates in six X/Y pairs, one pair each for depositor routing, account
        /// number, depositor name, depositor date, amount and item count. The interface enforces no
        /// range on them.
        /// </summary>
        int XDepositorRouting { get; set; }
        int YDepositorRouting { get; set; }
        int XAccountNumber { get; set; }
        int YAccountNumber { get; set; }
        int XDepositorName { get; set; }
        int YDepositorName { get; set; }
        int XDepositorDate { get; set; }
        int YDepositorDate { get; set; }
        int XAmount { get; set; }
        int YAmount { get; set; }
        int XItemCount { get; set; }
        int YItemCount { get; set; }
        /// <summary>
        /// Three totaling settings for credit items, images and amounts, each chosen independently
        /// from X9TotalingScheme.
        /// </summary>
        X9TotalingScheme CreditItemTotalScheme { get; set; }
        X9TotalingScheme CreditImageTotalScheme { get; set; }
        X9TotalingScheme CreditAmountTotalScheme { get; set; }
        /// <summary>
        /// Both license properties are get-only: one as text, one as an int count.
        /// </summary>
        string LicenseDaysLeftText { get; }
        int LicenseDaysLeft { get; }
        string VersionText { get; }
        /// <summary>
        /// These two flags mirror the per-call onlyAddIfNotExists argument of AddRecord28 at the
        /// end of the method list.
        /// </summary>
        bool AddRecord28ToForwardItems { get; set; }
        bool AddRecord28OnlyIfNotExists { get; set; }
        /// <summary>
        /// X9YesNoOrDefault gives a three-way choice instead of a bool, so a default option is
        /// separate from an explicit yes or no.
        /// </summary>
        X9YesNoOrDefault AddCreditImages { get; set; }
        X9YesNoOrDefault InsertCreditBeforeBundle { get; set; }
        AddendumUsage SortAddendumRecordUsage { get; set; }
        /// <summary>
        /// Retry count and wait interval work alongside ResultsToRetry, an array of the same
        /// X9Result type the methods return.
        /// </summary>
        int NumberOfRetries { get; set; }
        int WaitBetweenRetriesMs { get; set; }
        X9ImageFileNameFormat ImageFileNameFormat { get; set; }
        /// <summary>
        /// These two switches are ints, not bools like most other flags in this list.
        /// </summary>
        int ReplaceNullsWithSpace { get; set; }
        int AddCreditImageRecordsWithNoImages { get; set; }
        X9Result[] ResultsToRetry { get; set; }
        ///////////////////////////////////////////////////////////////////
        // methods
        ///////////////////////////////////////////////////////////////////
        X9Result WriteReturn(string fileName, string listFileName, string creatorRouting,
            string creatorDate, string sequence);
        /// <summary>
        /// The WriteReturn variants share creatorRouting, creatorDate and sequence. FindList picks
        /// items by record, field and occurrence, All takes a return code, and Item addresses one
        /// item by cash letter, bundle and item.
        /// </summary>
        X9Result WriteReturnFindList(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence, int record, int field, int occurrence);
        X9Result WriteReturnAll(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence, string returnCode, int occurrence);
        /// <summary>
        /// Here sequence comes last, after the item index, not right after creatorDate as in the
        /// list-based variants, so positional callers must keep that order.
        /// </summary>
        X9Result WriteReturnItem(string fileName, string creatorRouting, string creatorDate,
            string returnCode, int cashLetter, int bundle, int item, string sequence);
        X9Result WriteReturnToForward(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence);
        /// <summary>
        /// ObsoleteAttribute only makes .NET compilers warn at call sites. COM clients still see
        /// and call the member as usual, so it must stay in place to keep the vtable layout.
        /// </summary>
        [Obsolete("WriteReturnToForwardFindList has been deprecated, and is now obsolete. Use WriteReturnFindList instead.")]
        X9Result WriteReturnToForwardFindList(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence, int record, int field, int occurrence);
        [Obsolete("WriteReturnToForwardAll has been deprecated, and is now obsolete. Use WriteReturnAll instead.")]
        X9Result WriteReturnToForwardAll(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence, string returnCode, int occurrence);
        /// <summary>
        /// Unlike the ToForward FindList and All variants above it, this item-level variant carries
        /// no Obsolete attribute.
        /// </summary>
        X9Result WriteReturnToForwardItem(string fileName, string creatorRouting, string creatorDate,
            string returnCode, int cashLetter, int bundle, int item, string sequence);
        /// <summary>
        /// The data byte order and the TIFF byte order are separate parameters, so they can be set
        /// independently.
        /// </summary>
        X9Result ConvertFromCsv(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            X9ByteOrder tifByteOrder);
        X9Result ConvertToCsvSit(string fileName);
        /// <summary>
        /// The List methods select items through an auxiliary file, while the Item methods address
        /// one item by cash letter, bundle and item index.
        /// </summary>
        X9Result ListCopy(string fileName, string auxFileName);
        X9Result ItemCopy(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result ListDelete(string fileName, string auxFileName);
        X9Result ItemDelete(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result Split(string fileName);
        X9Result SplitCashLetter(string fileName);
        /// <summary>
        /// Append and Prepend take both an auxiliary file and an item triple, in CSV and 937 forms.
        /// </summary>
        X9Result AppendCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result PrependCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result Append937(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result Prepend937(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        X9Result TestBalance(string fileName);
        X9Result Balance(string fileName);
        /// <summary>
        /// A field is located by six numbers: cash letter, bundle and item find the item, then
        /// record, field and occurrence pick the value inside it. GetField returns the text through
        /// data and the status through its X9Result.
        /// </summary>
        X9Result GetField(string fileName, int cashLetter, int bundle, int item, int record,
            int field, int occurrence, out string data);
        X9Result SetField(string fileName, int cashLetter, int bundle, int item, int record,
            int field, int occurrence, string data);
        /// <summary>
        /// SetAllFields takes no item coordinates, only record and field numbers, plus the data to
        /// write.
        /// </summary>
        X9Result SetAllFields(string fileName, int record, int field, string data);
        X9Result SelectList937(string fileName, string auxFileName);
        X9Result SelectItem937(string fileName, int cashLetter, int bundle, int item);
        X9Result SelectItemCsv(string fileName, int cashLetter, int bundle, int item);
        X9Result SelectListCsv(string fileName, string auxFileName);
        /// <summary>
        /// The Sort family shares fileSetIndex; the Bofd, BofdAccount and Payor variants also take
        /// an auxiliary file.
        /// </summary>
        X9Result Sort(string fileName, int fileSetIndex);
        X9Result SortBofd(string fileName, int fileSetIndex, string auxFileName);
        X9Result SortBofdAccount(string fileName, int fileSetIndex, string auxFileName);
        X9Result SortPayor(string fileName, int fileSetIndex, string auxFileName);
        /// <summary>
        /// Both duplicate tests compare a file against a history file named by histName and return
        /// text through data.
        /// </summary>
        X9Result TestDup(string fileName, string histName, out string data);
        X9Result TestAddDup(string fileName, string histName, out string data);
        X9Result Template(string fileName, string destinationRouting, string creatorRouting,
            int cashLetter, int bundle, int item, int record, int field, string data, int fileSetIndex);
        /// <summary>
        /// The three out values have the same types as the encoding and byte-order inputs of
        /// ConvertFromCsv, ConvertFrom937 and the Merge methods, so a detected file type can be
        /// passed straight on.
        /// </summary>
        X9Result GetFileType(string fileName, out X9CharType encoding, out X9ByteOrder byteOrder,
            out X9ByteOrder tifByteOrder);
        /// <summary>
        /// nUp is a plain int with no range enforced by the interface.
        /// </summary>
        X9Result CutterSort(string fileName, int nUp);
        X9Result ConvertToNsfSit(string fileName);
        [Obsolete("ConvertToNsfMit is not implemented and currently creates an NsfSit formatted file. Use ConvertToNsfSit instead.")]
        X9Result ConvertToNsfMit(string fileName);
        /// <summary>
        /// Takes a source encoding and byte order but no TIFF byte order, unlike ConvertFromCsv.
        /// </summary>
        X9Result ConvertFromNsf(string fileName, string destinationRouting, string creatorRouting,
            string sequence, bool fed, X9CharType srcEncoding, X9ByteOrder srcByteOrder);
        X9Result FindPick(string fileName, string auxFileName, int record, int field, int occurrence);
        X9Result ConvertToCsvBlob(string fileName);
        X9Result ConvertToCatalyst(string fileName);
        X9Result ConvertToFRB(string fileName);
        X9Result ConvertToNsfBlob(string fileName);
        /// <summary>
        /// MergeCashLetters, MergeBundles and LimitBundles below share this exact parameter list.
        /// </summary>
        X9Result ConvertFrom937(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit);
        X9Result ConvertTo180(string fileName, bool nonABAtoCredit);
        /// <summary>
        /// Both readiness tests return text plus its length as separate out values.
        /// </summary>
        X9Result TestPrintReady(string fileName, out string data, out int dataLength);
        X9Result TestExchangeReady(string fileName, out string data, out int dataLength);
        X9Result Verify937ToNsfBlob(string fileName, X9VerifyMode mode, int processes);
        X9Result MergeCashLetters(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit);
        X9Result MergeBundles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit);
        X9Result LimitBundles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit);
        /// <summary>
        /// Two MergeFiles overloads differ only by the encoding and byte-order parameters. COM has
        /// no overloading, so type-library export gives the second overload a decorated name.
        /// </summary>
        [Obsolete("MergeFiles with X9CharType and X9ByteOrder has been deprecated, and is now obsolete.")]
        X9Result MergeFiles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder,
            bool convertImages, bool nonABAtoCredit);
        X9Result MergeFiles(string fileName, bool convertImages, bool nonABAtoCredit);
        X9Result Merge(string fileName);
        /// <summary>
        /// Extends ConvertFrom937's parameters with a string input and a string output that has a
        /// separate length.
        /// </summary>
        X9Result ConvertFrom937Ex(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder,
            bool convertImages, bool nonABAtoCredit, string inputData, out string outputData, out int outputDataLength);
        /// <summary>
        /// Turns an X9Result into text through message, while the call itself also returns an
        /// X9Result.
        /// </summary>
        X9Result GetMessage(X9Result result, out string message);
        /// <summary>
        /// GetLicense, GetLicenseEx and the three GetLicenseInfo overloads report license data only
        /// through out parameters. The overloads get distinct exported names for COM callers.
        /// </summary>
        X9Result GetLicense(out string expirationDate, out int x937, out int speed3, out int speed4, out int speed5);
        X9Result GetLicenseEx(out string expirationDate, out int x9TQ, out int ampLib, out UInt32 ampLicenseBits, out int spare1, out int spare2);
        X9Result GetLicenseInfo(out string expirationDate, out UInt32 LicData);
        X9Result GetLicenseInfo(out Boolean isTemporary, out string sExpDate, out Boolean[] auth);
        X9Result GetLicenseInfo(out X9LicenseInfo info);
        /// <summary>
        /// hWnd is an IntPtr, so the handle is pointer-sized on both 32- and 64-bit processes.
        /// </summary>
        [Obsolete("StartProgressDialog has been deprecated, and is now obsolete. Use ShowProgressDialog=true and/or ProgressCallback instead.")]
        X9Result StartProgressDialog(IntPtr hWnd, int hst, string title);
        [Obsolete("StopProgressDialog has been deprecated, and is now obsolete. Use ShowProgressDialog=false and/or ProgressCallback instead.")]
        X9Result StopProgressDialog();
        X9Result CreateNotCorrectableList(string fileName);
        /// <summary>
        /// The Ex form adds an X9CorrectType choice to the plain list call.
        /// </summary>
        X9Result CreateNotCorrectableListEx(string fileName, X9CorrectType correctType);
        [Obsolete("GetCOMVersion has been deprecated, and is now obsolete. Use GetVersion instead.")]
        X9Result GetCOMVersion(out string version, out int major1, out int major2, out int minor1, out int minor2);
        /// <summary>
        /// GetVersion and GetAmpLibVersion share one shape: a version string plus four int parts.
        /// </summary>
        X9Result GetVersion(out string version, out int major1, out int major2, out int minor1, out int minor2);
        X9Result GetAmpLibVersion(out string version, out int major1, out int major2, out int minor1, out int minor2);
        X9Result ConvertToSOP(string fileName);
        X9Result TestDebug(string fileName, out string textResult, out int length);
        /// <summary>
        /// The two license strings are optional parameters, so C# callers may leave them out. The
        /// classic interface's version has no such parameters.
        /// </summary>
        X9Result SecurityEnableAppsFile(string fileName, int productCode, string userDefinitionName, ulong p1, ulong p2,
            string primaryLicense = "", string secondaryLicense = "");
        X9Result SecurityEnableAppsFileWc(string fileName, int productCode, string userDefinitionName, ulong p1, ulong p2,
            string primaryLicense = "", string secondaryLicense = "");
        X9Result ConvertFromMal(string fileName);
        X9Result ConvertToMal(string fileName);
        /// <summary>
        /// SetEndorseDimensions and SetEndorseOptions take no file name, unlike Endorse937 and
        /// CanadianEndorse937, which take the file and the bank and depositor text per call.
        /// </summary>
        X9Result SetEndorseDimensions(double endorseTextBoxWidth, double endorseTextBoxHeight,
            double endorseRightOffset, double endorseBottomOffset);
        X9Result SetEndorseOptions(X9EndorseType endorseType, string endorseFont, string endorseDrawingOptions);
        X9Result Endorse937(string fileName, string bankRouting, string bankName, string depositorAccountNumber,
            string depositorName);
        X9Result CanadianEndorse937(string fileName, string bankName);
        X9Result ConvertToUCD(string fileName);
        /// <summary>
        /// Returns the duplicate count through an out int; disableAmount and startItem are the only
        /// tuning inputs.
        /// </summary>
        X9Result SortDetectDups(string fileName, Boolean disableAmount, int startItem, out int duplicateCount);
        /// <summary>
        /// Takes one X9SortOrder per MICR field (route, account, check, amount, special), plus a
        /// putData string.
        /// </summary>
        X9Result SortMicrFields(string fileName, X9SortOrder routeSortOrder, X9SortOrder accountSortOrder,
            X9SortOrder checkSortOrder, X9SortOrder amountSortOrder, X9SortOrder specialSortOrder, string putData);
        /// <summary>
        /// All seven header values, including creation date and time, come back as strings.
        /// </summary>
        X9Result GetHeaderInFile(string fileName, out string immedDestRouting, out string immedOrigRouting, out string immedDestName,
            out string immedOrigName, out string fileCreationDate, out string fileCreationTime, out string fileIDModifier);
        /// <summary>
        /// The amount is a long while the three counts are ints.
        /// </summary>
        X9Result GetItemsInFile(string fileName, out int items, out int cashLetters, out int records, out long amount);
        X9Result GroupAccount(string fileName, int fileSetIndex, string auxFileName);
        [Obsolete("StartProgressDialogEx has been deprecated, and is now obsolete. Use ShowProgressDialog=true and/or ProgressCallback instead.")]
        X9Result StartProgressDialogEx(IntPtr hWnd, int hst, string strTitle);
        [Obsolete("StopProgressDialogEx has been deprecated, and is now obsolete. Use ShowProgressDialog=false and/or ProgressCallback instead.")]
        X9Result StopProgressDialogEx();
        [Obsolete("UpdateProgressDialog has been deprecated, and is now obsolete. Use ShowProgressDialog=true and/or ProgressCallback instead.")]
        X9Result UpdateProgressDialog(IntPtr hWnd, int hst, int totalItems, int currentItem,
            int totalStages, int currentStage, string stageDescription);
        [Obsolete("EnableTrace has been deprecated, and is now obsolete. Use EnableVerboseLogging instead.")]
        X9Result EnableTrace(string traceFile, Boolean traceEnableFlag);
        [Obsolete("OutputTraceMessage has been deprecated, and is now obsolete. Use LogMessage() instead.")]
        X9Result OutputTraceMessage(string traceMessage);
        X9Result LogMessage(string message);
        X9Result LogErrorMessage(string message);
        X9Result ConvertFromUCD(string fileName);
        /// <summary>
        /// Splits account data from the aux on-us and on-us inputs under formatData, returning four
        /// strings plus an int account type.
        /// </summary>
        X9Result ParseAccount(string formatData, string inAuxOnUs, string inOnUs, out string outAuxOnUs, out string outOnUs, out string outAccount,
            out string outNotAccount, out int accountType);
        X9Result ParseAccountCheckTrans(string auxOnUs, string onUs, out string account, out string checknum,
            out string transcode);
        /// <summary>
        /// GetLicenseAvailability and the UsersAvailable overloads query by LicProductCode; the
        /// second UsersAvailable overload omits the product code.
        /// </summary>
        X9Result GetLicenseAvailability(LicProductCode productCode, out LicAvailability availability, out string msg);
        /// <summary>
        /// MicrParse needs char_translator, while MicrRead below makes it an optional last
        /// parameter.
        /// </summary>
        X9Result MicrParse(string source, string char_translator, out string auxOnus, out string epc, out string route,
            out string onus, out string amount);
        X9Result SortItems(string fileName, int record, int field);
        /// <summary>
        /// LoadTOC produces tocCount and the pointer-sized pToc that GetFieldTOC, SetFieldTOC and
        /// UnLoadTOC take back, so LoadTOC must run before them. The pointer is opaque to callers.
        /// </summary>
        X9Result LoadTOC(string fileName, out int tocCount, out UIntPtr pToc);
        X9Result UnLoadTOC(UIntPtr pToc);
        /// <summary>
        /// The same six-number addressing as GetField, plus the table handle and its count from
        /// LoadTOC.
        /// </summary>
        X9Result GetFieldTOC(int tocCount, UIntPtr pToc, string fileName, int cashLetter, int bundle, int item,
            int record, int field, int occurrence, out string data);
        X9Result SetFieldTOC(int tocCount, UIntPtr pToc, string fileName, int cashLetter, int bundle, int item,
            int record, int field, int occurrence, string data);
        X9Result BadCharCorrection(string fileName);
        /// <summary>
        /// Takes a folder instead of a file, and recursive controls whether subfolders are
        /// included.
        /// </summary>
        X9Result ConvertFromImages(string folder, bool recursive);
        X9Result UsersAvailable(LicProductCode productCode, out bool concurrentEnvironment, out int available);
        X9Result UsersAvailable(out bool concurrentEnvironment, out int available);
        X9Result MicrCorrection(string fileName, string auxFileName);
        /// <summary>
        /// Returns a MicrMatchResult instead of an X9Result, and compares raw image bytes against
        /// expected MICR fields. It uses per-field minimum confidences and an overall character
        /// minimum.
        /// </summary>
        MicrMatchResult MicrMatch(MicrFields micrFields, MicrFieldsConfidence minConfidences,
            int minCharConfidence, byte[] image);
        X9Result MicrRead(byte[] image, out string auxOnus, out string epc, out string route, out string onus,
            out string amount, out int confidence, string char_translator = "");
        /// <summary>
        /// Delete61Items and AddRecord28 take the source file's encoding and data and TIFF byte
        /// orders explicitly.
        /// </summary>
        X9Result Delete61Items(string from937File, X9CharType encoding, X9ByteOrder byteOrder, X9ByteOrder tiffByteOrder);
        /// <summary>
        /// Returns module names as a string array instead of a result code.
        /// </summary>
        string[] CurrentModules(bool ampOnly);
        X9Result RefreshLicense(string primaryFolder, string secondaryFolder);
        /// <summary>
        /// The per-call onlyAddIfNotExists and Record28Type go alongside the AddRecord28 properties
        /// declared above.
        /// </summary>
        X9Result AddRecord28(string from937File, X9CharType encoding, X9ByteOrder byteOrder,
            X9ByteOrder tiffByteOrder, bool onlyAddIfNotExists, string endorsingBankRouting, Record28Type record28Type);
        /// <summary>
        /// RemoveFirstLine and PrependLine act on whole lines of the named file.
        /// </summary>
        X9Result RemoveFirstLine(string fileName);
        X9Result PrependLine(string fileName, string lineToPrepend);

    }
}
