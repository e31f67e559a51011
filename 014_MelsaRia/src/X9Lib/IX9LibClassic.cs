/*
 * Declares a second COM-visible dual interface, with its own GUID, that offers an older-style
 * contract over the same X9 operations. Options, flags and enum choices appear as plain ints
 * instead of bools and enums, and every method returns an int instead of X9Result. A class that
 * implements both interfaces must satisfy each one separately. Members whose names differ only by
 * case from IX9Lib, such as creatorDate, are distinct members in C#.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// Dual interface vtable slots follow declaration order, so reordering or inserting members
    /// breaks early-bound clients compiled against this GUID; new members can only be appended.
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual),
    Guid("002361A0-C20A-452C-A133-906B576E05DF")]
    public interface IX9LibClassic
    {
        ///////////////////////////////////////////////////////////////////
        // Properties
        ///////////////////////////////////////////////////////////////////
        string WorkingDirectory { get; set; }
        int VersionSourceRecord61 { get; set; }
        int VersionDestRecord61 { get; set; }
        string AccountNumber { get; set; }
        string DestinationFile { get; set; }
        string PickFile { get; set; }
        string ReportFile { get; set; }
        int RepairThreshold { get; set; }
        /// <summary>
        /// RepairImages is an int here, while IX9Lib declares it as a bool.
        /// </summary>
        int RepairImages { get; set; }
        int MaxImageSize { get; set; }
        int MaxBundleItems { get; set; }
        string AuxillaryFile { get; set; }
        string CashLetterID { get; set; }
        /// <summary>
        /// creatorDate, creatorRouting and destinationRouting are lower-case here. C# treats them
        /// as different members from IX9Lib's CreatorDate, CreatorRouting and DestinationRouting.
        /// </summary>
        string creatorDate { get; set; }
        string creatorRouting { get; set; }
        string SequenceNumber { get; set; }
        string destinationRouting { get; set; }
        string LogFile { get; set; }
        /// <summary>
        /// FederalFormat, ProgressStatus and EnableLogging are ints here, where IX9Lib uses a bool,
        /// an enum and a bool.
        /// </summary>
        int FederalFormat { get; set; }
        string AnalysisFile { get; set; }
        int ProgressStatus { get; set; }
        int EnableLogging { get; set; }
        string SourcePickFile { get; set; }
        ///////////////////////////////////////////////////////////////////
        // methods
        ///////////////////////////////////////////////////////////////////
        int WriteReturn(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence);
        /// <summary>
        /// Here, as in IX9Lib, sequence follows the item index instead of creatorDate.
        /// </summary>
        int WriteReturnItem(string fileName, string creatorRouting, string creatorDate,
            string returnCode, int cashLetter, int bundle, int item, string sequence);
        /// <summary>
        /// The encoding and byte orders are ints, so callers pass raw values that the interface
        /// does not check against any enum.
        /// </summary>
        int ConvertFromCsv(string fileName, int srcEncoding, int srcByteOrder, int tifByteOrder);
        int ConvertToCsvSit(string fileName);
        int ListCopy(string fileName, string auxFileName);
        int ItemCopy(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int ListDelete(string fileName, string auxFileName);
        int ItemDelete(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int Split(string fileName);
        int SplitCashLetter(string fileName);
        int AppendCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int PrependCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int Append937(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int Prepend937(string fileName, string auxFileName, int cashLetter, int bundle, int item);
        int TestBalance(string fileName);
        int Balance(string fileName);
        int GetField(string fileName, int cashLetter, int bundle, int item, int record,
            int field, int occurrence, out string data);
        int SetField(string fileName, int cashLetter, int bundle, int item, int record,
            int field, int occurrence, string data);
        int SelectList937(string fileName, string auxFileName);
        int SelectItem937(string fileName, int cashLetter, int bundle, int item);
        int SelectItemCsv(string fileName, int cashLetter, int bundle, int item);
        int SelectListCsv(string fileName, string auxFileName);
        int Sort(string fileName, int fileSetIndex);
        int Merge(string fileName);
        int TestDup(string fileName, string histName, out string data);
        int TestAddDup(string fileName, string histName, out string data);
        int Template(string outFile, string destinationRouting, string creatorRouting,
            int cashLetter, int bundle, int item, int record, int field, string data, int fileSetIndex);
        /// <summary>
        /// Returns the detected type as three ints that line up with the int inputs of
        /// ConvertFromCsv and ConvertFrom937.
        /// </summary>
        int GetFileType(string fileName, out int encodg, out int byteOrder, out int tifByteOrder);
        int CutterSort(string fileName, int nUp);
        int GetVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2);
        int ConvertToNsfSit(string fileName);
        int ConvertFromNsf(string fileName, string destinationRouting, string creatorRouting,
            string sequence, bool fed, int srcEncoding, int srcByteOrder);
        int SetAllFields(string fileName, int record, int field, string data);
        int FindPick(string fileName, string auxFileName, int record, int field, int occurrence);
        int WriteReturnFindList(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence,
            int record, int field, int occurrence);
        int ConvertToCsvBlob(string fileName);
        int ConvertToNsfBlob(string fileName);
        /// <summary>
        /// convertImages and nonABAtoCredit are ints here, where IX9Lib uses bools.
        /// </summary>
        int ConvertFrom937(string fileName, int srcEncoding, int srcByteOrder, int tifByteOrder,
            int convertImages, int nonABAtoCredit);
        int ConvertTo180(string fileName, int nonABAtoCredit);
        int TestPrintReady(string fileName, out string textResult, out int length);
        int TestExchangeReady(string fileName, out string textResult, out int length);
        int Verify937ToNsfBlob(string fileName, int IRDMode, int processes);
        int MergeCashLetters(string fileName, int srcEncoding, int srcByteOrder, int tifByteOrder,
            int convertImages, int nonABAtoCredit);
        int MergeBundles(string fileName, int srcEncoding, int srcByteOrder, int tifByteOrder,
            int convertImages, int nonABAtoCredit);
        int LimitBundles(string fileName, int srcEncoding, int srcByteOrder, int tifByteOrder,
            int convertImages, int nonABAtoCredit);
        int MergeFiles(string fileName, int srcEncoding, int srcByteOrder, int convertImages, int nonABAtoCredit);
        int ConvertFrom937Ex(string fileName, int srcEncoding, int srcByteOrder,
            int tifByteOrder, int convertImages, int nonABAtoCredit, string putData,
            out string outputData, out int outputDataLength);
        /// <summary>
        /// Takes the int result of another call and returns its text through strMessage.
        /// </summary>
        int GetMessage(int rcVal, out string strMessage);
        int GetLicense(out string strExpDate, out int X937, out int speed3, out int speed4, out int speed5);
        int StartProgressDialog(IntPtr hWnd, int hst, string strTitle);
        /// <summary>
        /// PreserveSig makes this int the COM method's own return value. Members without it are
        /// exported with an HRESULT return and their int as an out, retval parameter.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int StopProgressDialog();
        /// <summary>
        /// Spelled SortBoFD here and SortBofd in IX9Lib, so the two are separate members.
        /// </summary>
        int SortBoFD(string fileName, int fileSetIndex, string auxFileName);
        int GetLicenseEx(out string strExpDate, out int X9TQ, out int AmpLib,
            out uint pAmpLicenseBits, out int pSpare1, out int pSpare2);
        int CreateNotCorrectableList(string fileName);
        int GetCOMVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2);
        int GetAmpLibVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2);
        int CreateNotCorrectableListEx(string fileName, int nType);
        int ConvertToSOP(string fileName);
        int TestDebug(string fileName, out string textResult, out int length);
        /// <summary>
        /// Has no optional license-string parameters, unlike IX9Lib's SecurityEnableAppsFile.
        /// </summary>
        int SecurityEnableAppsFile(string fileName, int product, string userDefName, ulong p1, ulong p2);
        int ConvertFromMal(string fileName);
        int ConvertToMal(string fileName);
        int WriteReturnAll(string fileName, string auxFileName, string creatorRouting,
            string creatorDate, string sequence, string data, int occurrence);
        int SetEndorseDimensions(double dblEndorseTextBoxWidth, double dblEndorseTextBoxHeight,
            double dblEndorseRightOffset, double dblEndorseBottomOffset);
        int SetEndorseOptions(int nEndorseType, string EndorseFont, string EndorseDrawgOptions);
        int Endorse937(string fileName, string BankRouting, string BankName, string DepositorAccountNumber,
            string DepositorName);
        int ConvertToUCD(string fileName);
        /// <summary>
        /// disableAmount is an int here, where IX9Lib uses a Boolean.
        /// </summary>
        int SortDetectDups(string fileName, int disableAmount, int startItem, out int pnDuplicateCount);
        int SortMicrFields(string fileName, int routeSortOrder, int accountSortOrder,
            int checkSortOrder, int amountSortOrder, int specialSortOrder, string putData);
        int GetHeaderInFile(string fileName, out string immedDestRouting, out string immedOrigRouting, out string immedDestName,
            out string immedOrigName, out string fileCreationDate, out string fileCreationTime, out string fileIDModifier);
        int GetItemsInFile(string fileName, out int nItems, out int nCashLetters, out int nRecords, out long nAmount);
        int GroupAccount(string fileName, int fileSetIndex, string auxFileName);
        int SortPayor(string fileName, int fileSetIndex, string auxFileName);
        int StartProgressDialogEx(IntPtr hWnd, int hst, string strTitle);
        /// <summary>
        /// Same PreserveSig rule as StopProgressDialog: the int is returned directly, not through
        /// an HRESULT wrapper.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int StopProgressDialogEx();
        int UpdateProgressDialog(IntPtr hWnd, int hst, int nTotalItems, int nCurrentItem,
            int nTotalStages, int nCurrentStage, string strStageDescription);
        /// <summary>
        /// The enable flag is an int instead of a Boolean.
        /// </summary>
        int EnableTrace(string traceFile, int traceEnableFlag);
        int OutputTraceMessage(string traceMessage);
        int ConvertFromUCD(string fileName);
        int ParseAccount(string formatData, string auxOnUsField, string onUsField, out string outAuxOnUs, out string outOnUs,
            out string outAccount, out string outNotAccount, out int accountType);
        /// <summary>
        /// The product code and availability are ints here, where IX9Lib uses LicProductCode and
        /// LicAvailability.
        /// </summary>
        int GetLicenseAvailability(int productCode, out int infoType, out string info);
        /// <summary>
        /// The license bits come back as a uint, the same type as the first GetLicenseInfo overload
        /// in IX9Lib.
        /// </summary>
        int GetLicenseInfo(out string expirationDate, out uint ax9LicenseBits);
    }
}
