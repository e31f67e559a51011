/*
 * Binds managed callers to the native Ax9Lib64.dll and to kernel32's SetDllDirectory through a
 * static class of extern methods that hold no managed logic or state. Each call passes straight
 * into native code. String inputs are copied out as temporary null-terminated text, mostly ANSI
 * with a few UTF-16 exceptions. StringBuilder arguments become output buffers that the caller
 * sizes, and struct arguments go by reference so the native side can read and update the caller's
 * instances. Order matters in two places: SetDllDirectory must run before the first call into the
 * library to change where it is loaded from, and the TOC functions pass around a pointer-sized
 * handle.
 */
using System.Text;
using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib.Native;

/// <summary>
/// P/Invoke declarations for the native Ax9Lib64.dll.
/// </summary>
internal static class Ax9Lib64
{
    /// <summary>
    /// Every [DllImport(DLL)] below resolves against this one name, so changing it redirects all of
    /// them at once; with no path in it, Windows searches for the library. No declaration sets
    /// EntryPoint, so each C# method name must match the native export exactly, including case
    /// (note the x9 and X9 prefixes). A renamed method fails to bind only when it is first called.
    /// </summary>
    private const string DLL = "Ax9Lib64.dll";

    #region SetDllDirectory

    /// <summary>
    /// CharSet.Auto selects the Unicode SetDllDirectoryW on current Windows, and SetLastError lets
    /// a false result be explained through Marshal.GetLastWin32Error. The runtime loads
    /// Ax9Lib64.dll lazily on the first call to any DLL method, so this must run before that call
    /// to change where the library is searched for. A null path restores the default search order.
    /// </summary>
    [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern bool SetDllDirectory(string lpPathName);

    #endregion

    #region Version / License

    /// <summary>
    /// The StringBuilder is marshaled as an ANSI buffer allocated from its Capacity, so the caller
    /// sets Capacity before the call. The four ref ints reach native code as pointers, so any
    /// values stored there are visible to the caller after return.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9GetFileVersion(
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder name,
        ref int major1, ref int major2, ref int minor1, ref int minor2);

    /// <summary>
    /// Like ax9GetFileVersion, but with an extra fileVersion value ahead of the four parts; all
    /// five ints are passed as pointers.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9GetAmplibFileVersionInfo(
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder name,
        ref int fileVersion, ref int major1, ref int major2, ref int minor1, ref int minor2);

    /// <summary>
    /// Both license calls take NativeLicData by ref, so its managed layout must match the native
    /// struct field for field; a mismatch corrupts memory rather than raising a managed error.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9GetLicenseInfo(ref int nExpdate, ref NativeLicData lic);

    [DllImport(DLL)]
    public static extern int ax9GetAmplibLicenseInfo(ref NativeLicData lic);

    #endregion

    #region Print Ready / Reporting

    /// <summary>
    /// Strings marked LPStr become a null-terminated ANSI copy that lives only for the call, so
    /// path characters outside the system code page cannot be represented. The X9Parameters block
    /// goes by reference, and its contents after return are whatever native code left there.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9PrintReady(
        [MarshalAs(UnmanagedType.LPStr)] string inputFileName,
        ref X9Parameters param);

    /// <summary>
    /// The Ex form adds an X9Parameters2 block next to the first. Both go by reference, and this
    /// pattern repeats across the Ex functions below.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9PrintReadyEx(
        [MarshalAs(UnmanagedType.LPStr)] string inputFileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    /// <summary>
    /// No text buffer is passed, so any message produced for messageNumber can only come back
    /// through param.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9MessageText(int messageNumber, ref X9Parameters param);

    /// <summary>
    /// Same shape as ax9PrintReadyEx; ax9ExchangeReady4 further down adds an X9ExchangeParameters
    /// block.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ExchangeReady3(
        [MarshalAs(UnmanagedType.LPStr)] string inputFileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    #endregion

    #region File Info

    /// <summary>
    /// The counts and the total come back through the ref arguments. C# picks this overload when
    /// amount is a double; the declaration under Pick Lists, with a long amount, binds to the same
    /// export name.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ItemsInFile(
        ref X9Parameters param,
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref int items, ref int cashLetters, ref int records, ref double amount);

    #endregion

    #region Cash Letter Processing

    [DllImport(DLL)]
    public static extern int ax9ReadNsfSitWrite937(
        [MarshalAs(UnmanagedType.LPStr)] string inputFileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9SetAllEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9FindPickEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9ReturnFindList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    #endregion

    #region File Format Conversion

    /// <summary>
    /// The conversion functions take one input path plus parameter blocks, so any output location
    /// must travel inside those blocks, since no other argument names one.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9Read937WriteCsvEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteFixedLengthText(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteNsfBlob(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937Write937_3(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReadMalWrite937(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteMal(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937Write180(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param);

    #endregion

    #region Header / Parameter Functions

    /// <summary>
    /// None of the eight StringBuilders comes with a length argument. Each builder's Capacity must
    /// be set large enough beforehand, because the marshaler allocates the native buffer from it
    /// and copies back only up to the first null.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9HeaderInFile(
        ref X9Parameters param,
        [MarshalAs(UnmanagedType.LPStr)] string SourceFileName,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder testFileIndicator,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder immediateDestinationRouting,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder immediateOriginRouting,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder immediateDestinationName,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder immediateOriginName,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder fileCreationDate,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder fileCreationTime,
        [MarshalAs(UnmanagedType.LPStr)]  StringBuilder fileIdModifier);

    [DllImport(DLL)]
    public static extern int ax9Append937(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param);

    #endregion

    #region Balance / Test

    /// <summary>
    /// The balance and test-balance functions share one signature, so the compiler cannot catch a
    /// call to the wrong one.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9BalanceFileEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9TestBalanceFileEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    #endregion

    #region Return / Delete / Copy Functions

    [DllImport(DLL)]
    public static extern int ax9ReturnList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReturnItem(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReadCsvWrite937Ex(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9DeleteList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9DeleteItem(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9CopyList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9CopyItem(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9TypeTest(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9Read937Write937MergeCLEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9Read937Write937MergeBUEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9Conversions conversions);

    #endregion

    #region Get / Set Fields

    [DllImport(DLL)]
    public static extern int ax9GetField(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9GetFieldEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    /// <summary>
    /// Endorse and conversion settings travel in their own structs. P/Invoke matches arguments by
    /// position, not by name, so the order of the four by-ref blocks must match the native
    /// parameter order.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9Read937EndorseEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9EndorseParameters endorse, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9SetField(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SetFieldEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    #endregion

    #region CSV/937 Helpers

    [DllImport(DLL)]
    public static extern int ax9AppendCsv(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9PrependCsv(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Prepend937(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteSOP(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    #endregion

    #region Split / Merge

    [DllImport(DLL)]
    public static extern int ax9SplitBundle(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SplitCashLetter(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Merge(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteNsfSit(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Read937WriteNsfMit(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    #endregion

    #region Sort Functions

    [DllImport(DLL)]
    public static extern int ax9CutterSortEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9SelectList937(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SelectItem937(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SelectItemCsv(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SelectListCsv(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9Sort(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SortPayor(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SortBofd(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SortBofdAccountEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2);

    [DllImport(DLL)]
    public static extern int ax9GroupAccount(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9SortMicr(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9MicrSortOrder sort);

    /// <summary>
    /// duplicateCount is by ref, so a value stored by native code is visible afterwards, while
    /// startItem is passed by value and cannot be changed by the call. The WithoutAmount variant
    /// below has an identical signature.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9SortDups(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref int duplicateCount,
        int startItem, ref X9ParametersExtra extra);

    [DllImport(DLL)]
    public static extern int ax9SortDupsWithoutAmount(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref int duplicateCount,
        int startItem, ref X9ParametersExtra extra);

    #endregion

    #region BU / Limits

    [DllImport(DLL)]
    public static extern int ax9Read937Write937LimitBU(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9MergeFiles(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9NotCorrectablePickList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    #endregion

    #region Debug / Diagnostic

    /// <summary>
    /// UnmanagedType.Bool sends state as a 4-byte Win32 BOOL, 1 for true and 0 for false, rather
    /// than as a single byte.
    /// </summary>
    [DllImport(DLL)]
    public static extern int x9TraceEnable(
        [MarshalAs(UnmanagedType.Bool)] bool state,
        [MarshalAs(UnmanagedType.LPStr)] string fileName);

    /// <summary>
    /// fileName and logFileName are both ANSI input paths, placed ahead of the three parameter
    /// blocks.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9TemplateEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        [MarshalAs(UnmanagedType.LPStr)] string logFileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9Verify937WriteNsfBlob(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        int mode, int processes, ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9NotCorrectablePickListEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, int correctType);

    #endregion

    #region Security / License

    /// <summary>
    /// p1 and p2 are unsigned 32-bit values passed by value, and all four strings go as ANSI.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9SecurityEnableAppsFile2020(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, int product,
        [MarshalAs(UnmanagedType.LPStr)] string userDefName, uint p1, uint p2,
        [MarshalAs(UnmanagedType.LPStr)] string primaryFolder,
        [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);

    /// <summary>
    /// Unlike the previous declaration, fileName and userDefName go as UTF-16 (LPWStr), so
    /// characters outside the ANSI code page survive, while the two folders still go as ANSI. This
    /// is a separate export, not an overload.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9SecurityEnableAppsFileWc2020(
        [MarshalAs(UnmanagedType.LPWStr)] string fileName, int product,
        [MarshalAs(UnmanagedType.LPWStr)] string userDefName, uint p1, uint p2,
        [MarshalAs(UnmanagedType.LPStr)] string primaryFolder,
        [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);

    /// <summary>
    /// Each StringBuilder is followed by an int that the marshaler does not link to it, so the
    /// caller keeps each size at or below the matching builder's Capacity; a larger size would
    /// describe more room than was allocated for the call.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9AccountParse(
        ref X9Parameters param,
        [MarshalAs(UnmanagedType.LPStr)] System.Text.StringBuilder onusField, int nSizeOnus,
        [MarshalAs(UnmanagedType.LPStr)] System.Text.StringBuilder auxOnusField, int nSizeAux,
        [MarshalAs(UnmanagedType.LPStr)] System.Text.StringBuilder accountField, int nSizeAccount,
        [MarshalAs(UnmanagedType.LPStr)] System.Text.StringBuilder notAccountField, int nSizeNotAccount,
        ref int accountType, int nSizeAccountType);

    /// <summary>
    /// LicAvailability is passed by reference, and info is an ANSI buffer allocated from its
    /// Capacity. infoSize is passed exactly as given and is not derived from the builder.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9GetLicenseAvailability2020(
        int product,
        [MarshalAs(UnmanagedType.LPStr)] string primaryFolder,
        [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder,
        ref LicAvailability infoType, int infoSize,
        [MarshalAs(UnmanagedType.LPStr)] System.Text.StringBuilder info);

    #endregion

    #region Dup Detection

    /// <summary>
    /// fileName and histName are separate ANSI paths. The Add variant shares this signature, so the
    /// compiler cannot tell a call to one from the other.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9DupFileTest(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        [MarshalAs(UnmanagedType.LPStr)] string histName,
        ref X9Parameters param);

    [DllImport(DLL)]
    public static extern int ax9DupFileTestAdd(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        [MarshalAs(UnmanagedType.LPStr)] string histName,
        ref X9Parameters param);

    #endregion

    #region Pick Lists

    /// <summary>
    /// X9ExchangeParameters is the same struct type that ax9MicrMatch takes, so one layout
    /// definition serves both calls.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ExchangeReady4(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9ExchangeParameters toughparam);

    /// <summary>
    /// This binds to the same export as the earlier ax9ItemsInFile, and C# picks it when amount is
    /// a long. Both overloads pass a pointer to an 8-byte value, so the overload used decides
    /// whether the stored bits are read as a double or as a long.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ItemsInFile(
        ref X9Parameters param,
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref int items, ref int cashletters, ref int records, ref long amount);

    #endregion

    #region Trace / Debug

    [DllImport(DLL)]
    public static extern int x9TraceMessage(
        [MarshalAs(UnmanagedType.LPStr)] string traceMessage);

    [DllImport(DLL)]
    public static extern int x9TraceError(
        [MarshalAs(UnmanagedType.LPStr)] string traceMessage);

    #endregion

    #region Return / FindList Variants

    [DllImport(DLL)]
    public static extern int ax9Return(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    /// <summary>
    /// Results come through five StringBuilders with no sizes passed, so each needs enough Capacity
    /// before the call; source and char_translator are input strings.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9MicrParseold(
        [MarshalAs(UnmanagedType.LPStr)] string source,
        [MarshalAs(UnmanagedType.LPStr)] string char_translator,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder auxOnus,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder epc,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder route,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder onus,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder amount);

    /// <summary>
    /// Same inputs as ax9MicrParseold, but the five buffers are raw nint addresses that the runtime
    /// passes unchanged. The caller allocates each one, for example with Marshal.AllocHGlobal,
    /// keeps it valid through the call, reads any result itself and frees it afterwards.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9MicrParse(
        [MarshalAs(UnmanagedType.LPStr)] string source,
        [MarshalAs(UnmanagedType.LPStr)] string char_translator,
        nint auxOnus, nint epc, nint route, nint onus, nint amount);

    [DllImport(DLL)]
    public static extern int ax9ReturnToForwardFindList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReturnToForwardList(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReturnToForwardItem(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    [DllImport(DLL)]
    public static extern int ax9ReturnToForward(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Conversions conversions);

    #endregion

    #region Sort Items

    [DllImport(DLL)]
    public static extern int ax9SortItems(
        [MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);

    #endregion

    #region TOC Bulk Get/Set

    /// <summary>
    /// hTocData is an opaque pointer-sized handle passed by value, and tocCount is a plain int;
    /// managed code never dereferences the handle.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9GetFieldTOCEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        int tocCount, nuint hTocData);

    [DllImport(DLL)]
    public static extern int ax9SetFieldTOCEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        int tocCount, nuint hTocData);

    /// <summary>
    /// Here tocCount and hTocData are by ref, so native code can return a count and a handle of the
    /// same types that ax9GetFieldTOCEx, ax9SetFieldTOCEx and ax9UnLoadTOC accept by value.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9LoadTOCEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref int tocCount, ref nuint hTocData);

    [DllImport(DLL)]
    public static extern int ax9UnLoadTOC(nuint hTocData);

    #endregion

    #region BadCorrection / OCR

    /// <summary>
    /// The parameter list matches ax9Read937EndorseEx exactly, including the position of the
    /// endorse block.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9BadCharCorrectionEx(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        ref X9Parameters param, ref X9Parameters2 param2,
        ref X9EndorseParameters endorse, ref X9Conversions conversions);

    #endregion

    #region Image / Account Helpers

    /// <summary>
    /// workDir goes as ANSI text, so characters outside the system code page cannot be represented
    /// in it.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9SetWorkDir(
        [MarshalAs(UnmanagedType.LPStr)] string workDir);

    /// <summary>
    /// A ref bool marked UnmanagedType.Bool is copied in as a 4-byte BOOL and copied back after the
    /// call, where any nonzero native value reads as true. nAvailable also comes back by ref.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9RoamingUsersAvailable(
        int nProductCode,
        [MarshalAs(UnmanagedType.Bool)] ref bool bRoamingEnvironment,
        ref int nAvailable);

    [DllImport(DLL)]
    public static extern int x9BaseFormat(int inFormat);

    /// <summary>
    /// The runtime pins the image array and passes the address of its first byte. nImageLen is not
    /// checked against image.Length, so it must not exceed it. The four ref ints and both structs
    /// are in/out, and the five new* builders are ANSI buffers that need Capacity set beforehand.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9MicrMatch(
        [MarshalAs(UnmanagedType.LPStr)] string auxOnus,
        [MarshalAs(UnmanagedType.LPStr)] string epc,
        [MarshalAs(UnmanagedType.LPStr)] string route,
        [MarshalAs(UnmanagedType.LPStr)] string onus,
        [MarshalAs(UnmanagedType.LPStr)] string amount,
        byte[] image, int nImageLen,
        ref X9ExchangeParameters toughParams,
        ref MicrFieldsConfidence conf,
        ref int minConfidenceInput, ref int minTotalConfidence,
        ref int nReportAsterisk, ref int corrected,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder newAuxOnus,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder newEpc,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder newRoute,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder newOnus,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder newAmount);

    /// <summary>
    /// image and nImageLen follow the same rule as in ax9MicrMatch. micrLine is an ANSI buffer
    /// sized from its Capacity, and camera and micr come back by reference.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ReadCamera(
        byte[] image, int nImageLen,
        [MarshalAs(UnmanagedType.LPStr)] string options,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder micrLine,
        ref X9CameraRes camera, ref X9MicrInfo micr);

    /// <summary>
    /// Only the image bytes, their length and an X9MicrInfo block by reference are passed;
    /// nImageLen again must not exceed image.Length.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9ReadMicr(
        byte[] image, int nImageLen, ref X9MicrInfo micr);

    /// <summary>
    /// onusField and auxOnusField are inputs. account, check and transcode are buffers with no
    /// sizes passed, so their Capacity must be set first.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9AccountCheckTransParse(
        [MarshalAs(UnmanagedType.LPStr)] string onusField,
        [MarshalAs(UnmanagedType.LPStr)] string auxOnusField,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder account,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder check,
        [MarshalAs(UnmanagedType.LPStr)] StringBuilder transcode);

    #endregion

    #region Phase A+ Additions

    [DllImport(DLL)]
    public static extern int X9FormatHasCreditImages(int format);

    /// <summary>
    /// Both folder paths go as ANSI, like the folder arguments of the other license functions.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ampRefreshLicense(
        [MarshalAs(UnmanagedType.LPStr)] string primaryFolder,
        [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);

    /// <summary>
    /// With a void return, any result can only come through the memory at pchars. The caller passes
    /// a pinned or unmanaged buffer of at least length bytes and keeps it valid for the call; the
    /// runtime neither copies nor checks it.
    /// </summary>
    [DllImport(DLL)]
    public static extern void ax9EBCDIC_to_ASCII(nint pchars, int length);

    /// <summary>
    /// Same pointer-and-length rule as ax9EBCDIC_to_ASCII, and the two share one signature, so the
    /// compiler cannot catch a call to the wrong one.
    /// </summary>
    [DllImport(DLL)]
    public static extern void ax9ASCII_to_EBCDIC(nint pchars, int length);

    /// <summary>
    /// Source and destination are separate ANSI paths, and lineToPrepend also goes as ANSI text.
    /// </summary>
    [DllImport(DLL)]
    public static extern int ax9PrependLine(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        [MarshalAs(UnmanagedType.LPStr)] string destinationFilename,
        [MarshalAs(UnmanagedType.LPStr)] string lineToPrepend);

    [DllImport(DLL)]
    public static extern int ax9RemoveFirstLine(
        [MarshalAs(UnmanagedType.LPStr)] string fileName,
        [MarshalAs(UnmanagedType.LPStr)] string destinationFilename);

    #endregion
}
