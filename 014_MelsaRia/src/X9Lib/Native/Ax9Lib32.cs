/*
 * Declares static P/Invoke entry points into the native Ax9Lib.dll library, plus kernel32's
 * SetDllDirectory, for the rest of the assembly to call. Most imports return an int status and
 * take an ANSI file name together with an X9Parameters struct passed by reference. Many "Ex" or
 * numbered forms add an X9Parameters2, X9Conversions or other struct that the native side can read
 * and fill in. Input strings are marshalled as null-terminated ANSI text, while StringBuilder and
 * IntPtr arguments are buffers the caller supplies and the library writes into. The runtime loads
 * the DLL on the first call to any of these imports, so SetDllDirectory must run before that call
 * if the library sits outside the default search path.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace MelsaRia.X9Lib.Native
{
    /// <summary>
    /// Internal and static, so it holds no state and only code in this assembly can call these
    /// declarations directly; each method maps one-to-one onto a native export of the same name.
    /// </summary>
    internal static class Ax9Lib32
    {
        /// <summary>
        /// A bare file name with no path, so Windows resolves it through the normal DLL search
        /// order, which SetDllDirectory can extend. Every import below except SetDllDirectory
        /// shares this constant, so all of them bind to the same loaded module.
        /// </summary>
        private const string DLL = "Ax9Lib.dll";

        /// <summary>
        /// Adds one directory to the process-wide DLL search path, and it only affects Ax9Lib.dll
        /// if it runs before the first call to any import below. SetLastError is true here only, so
        /// after a false result Marshal.GetLastWin32Error gives the Win32 reason; that call means
        /// nothing after the other imports, which do not set it.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool SetDllDirectory(string lpPathName);

        
        /// <summary>
        /// The StringBuilder is marshalled as a writable ANSI buffer whose capacity bounds what the
        /// native code can put in it; the four ref ints are passed as pointers so the library can
        /// write the version parts back into the caller's variables.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9GetFileVersion([MarshalAs(UnmanagedType.LPStr)] StringBuilder name, ref int major1, ref int major2, ref int minor1, ref int minor2);
        /// <summary>
        /// Same shape as ax9GetFileVersion with one extra ref int; every numeric output comes back
        /// through a ref argument, and the int return is a separate status.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9GetAmplibFileVersionInfo([MarshalAs(UnmanagedType.LPStr)] StringBuilder name, ref int fileVersion,ref int major1, ref int major2, ref int minor1, ref int minor2);
        /// <summary>
        /// Both arguments are passed by reference, so the caller's NativeLicData struct and the int
        /// are filled in by the native side rather than returned.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9GetLicenseInfo(ref int nExpdate, ref NativeLicData lic);
        [DllImport(DLL)]
        public static extern int ax9GetAmplibLicenseInfo(ref NativeLicData lic);
        /// <summary>
        /// The base form that takes only X9Parameters; the Ex form below adds an X9Parameters2 by
        /// reference.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9PrintReady([MarshalAs(UnmanagedType.LPStr)]string inputFileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9PrintReadyEx([MarshalAs(UnmanagedType.LPStr)] string inputFileName, ref X9Parameters param, ref X9Parameters2 param2);
        /// <summary>
        /// Takes a message number rather than a file name; the text, if any, can only come back
        /// through the X9Parameters struct, since no string buffer is passed.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9MessageText(int messageNumber, ref X9Parameters param);
        /// <summary>
        /// CallingConvention.Winapi is the same default every other import here uses, so this
        /// declaration binds exactly like its neighbours.
        /// </summary>
        [DllImport(DLL, CallingConvention = CallingConvention.Winapi)]
        public static extern int ax9ExchangeReady3([MarshalAs(UnmanagedType.LPStr)] string inputFileName, ref X9Parameters param, ref X9Parameters2 param2);

        /// <summary>
        /// The amount comes back as a double in this overload; the overload further down with a
        /// long amount imports the same export name, and the compiler picks between them by the
        /// type of the variable passed. Both pass a pointer to an 8-byte value.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9ItemsInFile(ref X9Parameters param, [MarshalAs(UnmanagedType.LPStr)] string fileName, ref int items, ref int cashLetters, ref int records, ref double amount);
        [DllImport(DLL)]
        public static extern int ax9ReadNsfSitWrite937([MarshalAs(UnmanagedType.LPStr)] string inputFileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9SetAllEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9FindPickEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9ReturnFindList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param,ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9Read937WriteCsvEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9Read937WriteFixedLengthText([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9Read937WriteNsfBlob([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9Read937Write937_3([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReadMalWrite937([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9Read937WriteMal([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9Read937Write180([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        /// <summary>
        /// Eight StringBuilder outputs are passed with no lengths, so the native side is not told
        /// their sizes and each builder's capacity must be large enough for the field written into
        /// it before the call.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9HeaderInFile(ref X9Parameters param, [MarshalAs(UnmanagedType.LPStr)] string SourceFileName, [MarshalAs(UnmanagedType.LPStr)] StringBuilder testFileIndicator,
            [MarshalAs(UnmanagedType.LPStr)] StringBuilder immediateDestinationRouting
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder immediateOriginRouting
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder immediateDestinationName
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder immediateOriginName
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder fileCreationDate
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder fileCreationTime
            ,[MarshalAs(UnmanagedType.LPStr)] StringBuilder fileIdModifier);
        [DllImport(DLL)]
        public static extern int ax9Append937([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9BalanceFileEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9TestBalanceFileEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9ReturnList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReturnItem([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReadCsvWrite937Ex([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions );
        [DllImport(DLL)]
        public static extern int ax9DeleteList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9DeleteItem([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9CopyList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9CopyItem([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9TypeTest([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        /// <summary>
        /// Shares its signature with the BU merge below; the two differ only in the export they
        /// bind to.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9Read937Write937MergeCLEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2,ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9Read937Write937MergeBUEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9GetField([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9GetFieldEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9Read937EndorseEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9EndorseParameters endorse, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9SetField([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9SetFieldEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]
        public static extern int ax9AppendCsv([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9PrependCsv([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Prepend937([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Read937WriteSOP([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SplitBundle([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SplitCashLetter([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Merge([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Read937WriteNsfSit([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Read937WriteNsfMit([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9CutterSortEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]        
        public static extern int ax9SelectList937([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SelectItem937([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SelectItemCsv([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SelectListCsv([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9Sort([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SortPayor([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SortBofd([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SortBofdAccountEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2);
        [DllImport(DLL)]        
        public static extern int ax9GroupAccount([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]        
        public static extern int ax9SortMicr([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9MicrSortOrder sort);
        /// <summary>
        /// duplicateCount is written back by the native side, while startItem goes in by value;
        /// X9ParametersExtra is passed by reference alongside the usual X9Parameters.
        /// </summary>
        [DllImport(DLL)]        
        public static extern int ax9SortDups([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref int duplicateCount,int startItem,ref X9ParametersExtra extra);
        /// <summary>
        /// Same argument layout as ax9SortDups, so a caller can switch between the two without
        /// changing how it prepares arguments.
        /// </summary>
        [DllImport(DLL)]        
        public static extern int ax9SortDupsWithoutAmount([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref int duplicateCount, int startItem, ref X9ParametersExtra extra);
        [DllImport(DLL)]
        public static extern int ax9Read937Write937LimitBU([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9MergeFiles([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9NotCorrectablePickList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        /// <summary>
        /// The bool is marshalled as a 4-byte Win32 BOOL, and the file name is passed as ANSI text.
        /// </summary>
        [DllImport(DLL)]
        public static extern int x9TraceEnable([MarshalAs(UnmanagedType.Bool)] bool state, [MarshalAs(UnmanagedType.LPStr)]string fileName);
        /// <summary>
        /// Takes two path strings, the second named for a log, ahead of the three parameter
        /// structs.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9TemplateEx([MarshalAs(UnmanagedType.LPStr)] string fileName,
            [MarshalAs(UnmanagedType.LPStr)] string logFileName, ref X9Parameters param, ref X9Parameters2 param2,ref X9Conversions conversions);
        /// <summary>
        /// mode and processes go in by value and cannot be changed by the native side; only
        /// X9Parameters is passed by reference.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9Verify937WriteNsfBlob([MarshalAs(UnmanagedType.LPStr)] string fileName,int mode, int processes,ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9NotCorrectablePickListEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, int correctType);
        [DllImport(DLL)]
        public static extern int ax9SecurityEnableAppsFile2020([MarshalAs(UnmanagedType.LPStr)] string fileName, int product, [MarshalAs(UnmanagedType.LPStr)] string userDefName, uint p1, uint p2, [MarshalAs(UnmanagedType.LPStr)] string primaryFolder,[MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);
        /// <summary>
        /// Differs from the declaration above only in marshalling: fileName and userDefName go out
        /// as UTF-16 (LPWStr), while both folder paths stay ANSI. p1 and p2 are unsigned 32-bit
        /// values.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9SecurityEnableAppsFileWc2020([MarshalAs(UnmanagedType.LPWStr)] string fileName, int product, [MarshalAs(UnmanagedType.LPWStr)] string userDefName, uint p1, uint p2, [MarshalAs(UnmanagedType.LPStr)] string primaryFolder, [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);
        /// <summary>
        /// Each StringBuilder is paired with an int size that tells the native code how much room
        /// it may use; those sizes should agree with the builders' capacities, or the library can
        /// be told a buffer is bigger than it is.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9AccountParse(ref X9Parameters param, [MarshalAs(UnmanagedType.LPStr)] StringBuilder onusField, int nSizeOnus, [MarshalAs(UnmanagedType.LPStr)] StringBuilder auxOnusField, int nSizeAux,
            [MarshalAs(UnmanagedType.LPStr)] StringBuilder accountField, int nSizeAccount, [MarshalAs(UnmanagedType.LPStr)] StringBuilder notAccountField,
            int nSizeNotAccount, ref int accountType, int nSizeAccountType);
        /// <summary>
        /// infoSize describes the info buffer that follows it, and infoType is passed by reference
        /// so the native side can report back through it.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9GetLicenseAvailability2020(int product, [MarshalAs(UnmanagedType.LPStr)] string primaryFolder, [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder,ref LicAvailability infoType,
            int infoSize,[MarshalAs(UnmanagedType.LPStr)] StringBuilder info);
        [DllImport(DLL)]
        public static extern int ax9DupFileTest([MarshalAs(UnmanagedType.LPStr)] string fileName, [MarshalAs(UnmanagedType.LPStr)] string histName, ref X9Parameters param);
        [DllImport(DLL)]
        public static extern int ax9DupFileTestAdd([MarshalAs(UnmanagedType.LPStr)] string fileName, [MarshalAs(UnmanagedType.LPStr)] string histName, ref X9Parameters param);
        /// <summary>
        /// Extends the ExchangeReady3 argument list with an X9ExchangeParameters struct passed by
        /// reference.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9ExchangeReady4([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2,
            ref X9ExchangeParameters toughparam);
        /// <summary>
        /// Imports the same export as the earlier ax9ItemsInFile but receives the amount as a long
        /// instead of a double.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9ItemsInFile(ref X9Parameters param, [MarshalAs(UnmanagedType.LPStr)] string fileName, ref int items , ref int cashletters, ref int records, ref long amount);
        [DllImport(DLL)]
        public static extern int x9TraceMessage([MarshalAs(UnmanagedType.LPStr)] string traceMessage);
        [DllImport(DLL)]
        public static extern int x9TraceError([MarshalAs(UnmanagedType.LPStr)] string traceMessage);
        [DllImport(DLL)]
        public static extern int ax9Return([MarshalAs(UnmanagedType.LPStr)] string fileName,ref X9Parameters param, ref X9Conversions conversions);
        /// <summary>
        /// Takes StringBuilder outputs with no sizes, so capacities must be set before the call;
        /// the IntPtr form below takes raw buffers instead.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9MicrParseold([MarshalAs(UnmanagedType.LPStr)] string source, [MarshalAs(UnmanagedType.LPStr)] string char_translator, [MarshalAs(UnmanagedType.LPStr)] StringBuilder auxOnus,
            [MarshalAs(UnmanagedType.LPStr)] StringBuilder epc, [MarshalAs(UnmanagedType.LPStr)] StringBuilder route,
            [MarshalAs(UnmanagedType.LPStr)] StringBuilder onus, [MarshalAs(UnmanagedType.LPStr)] StringBuilder amount);
        /// <summary>
        /// The five outputs are raw pointers, so the caller owns the memory: it must allocate large
        /// enough unmanaged buffers, read the text back (for example with Marshal.PtrToStringAnsi)
        /// and free them afterwards.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9MicrParse([MarshalAs(UnmanagedType.LPStr)] string source, [MarshalAs(UnmanagedType.LPStr)] string char_translator, IntPtr auxOnus,
            IntPtr epc, IntPtr route, IntPtr onus, IntPtr amount);
        [DllImport(DLL)]
        public static extern int ax9ReturnToForwardFindList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReturnToForwardList([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReturnToForwardItem([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9ReturnToForward([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Conversions conversions);
        [DllImport(DLL)]
        public static extern int ax9SortItems([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param);
        /// <summary>
        /// Takes the table count and handle by value; in this class ax9LoadTOCEx is the only import
        /// that hands them out.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9GetFieldTOCEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, int tocCount, UIntPtr hTocData);
        [DllImport(DLL)]
        public static extern int ax9SetFieldTOCEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, int tocCount, UIntPtr hTocData);
        /// <summary>
        /// Both tocCount and hTocData are passed by reference, so this is where the caller receives
        /// the count and handle that the Get and Set TOC calls take by value.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9LoadTOCEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref int tocCount, ref UIntPtr hTocData);
        /// <summary>
        /// Receives only the handle obtained from ax9LoadTOCEx; a caller should not use that handle
        /// in the Get or Set TOC calls after passing it here.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9UnLoadTOC(UIntPtr hTocData);
        [DllImport(DLL)]
        public static extern int ax9BadCharCorrectionEx([MarshalAs(UnmanagedType.LPStr)] string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9EndorseParameters endorse, ref X9Conversions conversions);
        /// <summary>
        /// Takes a directory path instead of a file name and no parameter struct.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9SetWorkDir([MarshalAs(UnmanagedType.LPStr)] string workDir);
        /// <summary>
        /// The ref bool is marshalled as a 4-byte Win32 BOOL, so the native side can write a true
        /// or false value back along with the nAvailable count.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9RoamingUsersAvailable(int nProductCode,[MarshalAs(UnmanagedType.Bool)] ref bool bRoamingEnvironment, ref int nAvailable);
        [DllImport(DLL)]
        public static extern int x9BaseFormat(int inFormat);
        /// <summary>
        /// The byte array is passed as a pointer to its first element and nImageLen tells the
        /// native code how many bytes to read, so nImageLen must not exceed image.Length. The four
        /// ref ints are passed both in and out, and the five StringBuilder outputs carry no sizes.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9MicrMatch([MarshalAs(UnmanagedType.LPStr)] string auxOnus, [MarshalAs(UnmanagedType.LPStr)] string epc, [MarshalAs(UnmanagedType.LPStr)] string route,
                [MarshalAs(UnmanagedType.LPStr)] string onus, [MarshalAs(UnmanagedType.LPStr)] string amount, byte[] image, int nImageLen,
                ref X9ExchangeParameters toughParams, ref MicrFieldsConfidence conf,
                ref int minConfidenceInput, ref int minTotalConfidence, ref int nReportAsterisk, ref int corrected,
                [MarshalAs(UnmanagedType.LPStr)] StringBuilder newAuxOnus, [MarshalAs(UnmanagedType.LPStr)] StringBuilder newEpc, [MarshalAs(UnmanagedType.LPStr)] StringBuilder newRoute,
                [MarshalAs(UnmanagedType.LPStr)] StringBuilder newOnus, [MarshalAs(UnmanagedType.LPStr)] StringBuilder newAmount);
        /// <summary>
        /// Like ax9MicrMatch, image goes in as a pointer with its length passed separately; the
        /// camera and MICR results come back through the two ref structs, and the MICR line through
        /// the StringBuilder.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9ReadCamera(byte[] image, int nImageLen, [MarshalAs(UnmanagedType.LPStr)] string options, [MarshalAs(UnmanagedType.LPStr)] StringBuilder micrLine,
                                               ref X9CameraRes camera, ref X9MicrInfo micr);
        /// <summary>
        /// Fills the caller's X9MicrInfo from an image buffer of nImageLen bytes.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9ReadMicr(byte[] image, int nImageLen, ref X9MicrInfo micr);
        /// <summary>
        /// The two fields go in as ANSI strings; account, check and transcode come back in
        /// StringBuilders whose capacities must be set before the call, since no sizes are passed.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9AccountCheckTransParse([MarshalAs(UnmanagedType.LPStr)] string onusField, [MarshalAs(UnmanagedType.LPStr)] string auxOnusField,
                [MarshalAs(UnmanagedType.LPStr)] StringBuilder account, [MarshalAs(UnmanagedType.LPStr)] StringBuilder check, [MarshalAs(UnmanagedType.LPStr)] StringBuilder transcode);
        /// <summary>
        /// The result is a plain int with no conversion to bool, so the caller decides how to read
        /// it.
        /// </summary>
        [DllImport(DLL)]
        public static extern int X9FormatHasCreditImages(int format);

        // amplib - license refresh
        [DllImport(DLL)]
        public static extern int ampRefreshLicense([MarshalAs(UnmanagedType.LPStr)] string primaryFolder, [MarshalAs(UnmanagedType.LPStr)] string secondaryFolder);

        // Convert between ebcdic and ascii.
        [DllImport(DLL)]
        public static extern void ax9EBCDIC_to_ASCII(IntPtr pchars, int length);
        /// <summary>
        /// Both conversion routines return nothing and work on raw memory at pchars for exactly
        /// length bytes, so the caller must supply a pinned or unmanaged buffer at least that long
        /// and reads the converted bytes back from the same place.
        /// </summary>
        [DllImport(DLL)]
        public static extern void ax9ASCII_to_EBCDIC(IntPtr pchars, int length);
        /// <summary>
        /// Takes separate source and destination file names, so the result is written to
        /// destinationFilename rather than back into fileName.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9PrependLine([MarshalAs(UnmanagedType.LPStr)] string fileName,
                                                [MarshalAs(UnmanagedType.LPStr)] string destinationFilename,
                                                [MarshalAs(UnmanagedType.LPStr)] string lineToPrepend);
        /// <summary>
        /// Same source and destination pattern as ax9PrependLine, without a line argument.
        /// </summary>
        [DllImport(DLL)]
        public static extern int ax9RemoveFirstLine([MarshalAs(UnmanagedType.LPStr)] string fileName,
                                                    [MarshalAs(UnmanagedType.LPStr)] string destinationFilename);
    }
}
