using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib.Native
{
    /// <summary>
    /// Parameter blocks passed by reference to the native Ax9Lib. Layout: sequential, ANSI text
    /// in fixed buffers, bool as a 4-byte BOOL. The native side (stubs/Ax9Lib) reads the same layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct X9Parameters
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szDestinationRouting;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szCreatorRouting;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szCreatorDate;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szWorkingDir;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3072)] public string szData;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szAuxFileName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szDestFileName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szPickFileName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szReportFileName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szCashLetterID;
        public int eCsvOn;
        public int nCashLetter;
        public int nBundle;
        public int nItem;
        public int nRecord;
        public int nField;
        public int nDataLength;
        public int nFileSet;
        public X9TiffType eTiffOutput;
        public bool bRepair;
        public int nUp;
        public int nOccurrence;
        public bool bLogging;
        public bool bTiffVerify;
        public bool bFed;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)] public byte[] arSequence;
        public int nVersion61Sour;
        public int nVersion61Dest;
        public bool bConvertImages;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 21)] public byte[] arAccount;
        public bool bNonABAtoCredit;
        public int nMaxBundleItems;
        public bool bRepairImages;
        public int nRepairThreshold;
        public int nMaxImageSize;
        public X9NativeProgress callback;
    }

    /// <summary>The progress callback the native code calls; a nonzero answer stops it.</summary>
    [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
    public delegate int X9NativeProgress(int totalItems, int currentItems, int totalStages, int currentStages, string stageDescription);

    public enum X9TiffType { Default = 0, SingleImageTiff = 1 }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct X9Parameters2
    {
        public X9Record68Format Version68Sour;
        public X9Record68Format Version68Dest;
        public bool bUpdateCreditImage;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szDepositorDate;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)] public string szDepositorName;
        public int nXAccountNumber;
        public int nYAccountNumber;
        public int nXDepositorName;
        public int nYDepositorName;
        public int nXDepositorDate;
        public int nYDepositorDate;
        public int nXAmount;
        public int nYAmount;
        public int nXItemCount;
        public int nYItemCount;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szDepositorRouting;
        public int nXDepositorRouting;
        public int nYDepositorRouting;
        public bool bAdd26ForCredit;
        public bool bAdd28ForCredit;
        public X9TotalingScheme CreditItemTotalScheme;
        public X9TotalingScheme CreditImageTotalScheme;
        public X9TotalingScheme CreditAmountTotalScheme;
        public int FixedLengthTextFileType;
        public bool IncludeMicrOnCreditImage;
        public bool AddRecord28ToForwardItems;
        public bool AddRecord28OnlyIfNotExists;
        public X9YesNoOrDefault AddCreditImages;
        public X9YesNoOrDefault InsertCreditBeforeBundle;
        public X9ImageFileNameFormat ImageFileNameFormat;
        public int ReplaceNullsWithSpace;
        public int AddCreditImageRecordsWithNoImages;
        public bool bCorrectMicr;
        public int nPayorBofdOverride;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 94)] public int[] Reserved;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct X9Conversions
    {
        public X9CharType convertToChar;
        public X9ByteOrder convertToByte;
        public X9ByteOrder convertTiffToByte;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct X9EndorseParameters
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)] public string szBankRouting;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)] public string szBankName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)] public string szDepositorAccountNumber;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)] public string szDepositorName;
        public double dBottomOffset;
        public double dRightOffset;
        public double dTextBoxHeight;
        public double dTextBoxWidth;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)] public string szFont;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)] public string szOptions;
        public X9EndorseType eEndorseType;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct X9ParametersExtra
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szPickFileTwo;
    }

    /// <summary>Image quality (IQA) and exchange test thresholds.</summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct X9ExchangeParameters
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 512)] public string szAnalysisFileName;
        public int nUsageMask;
        public int nUsageMaskIqa;
        public int nTestDecompression;
        public int nPickCount;
        public int nIrdMicrMatchOnly;
        public int nMinMicrConfidence;
        public int nTestAllItems;
        public int nTestMicrUpSideDown;
        public int nDepositSlipAsPC;
        public int nNotOriginallyPaperThreshold;
        public int nConvertOptions;
        public int nToleranceMask;
        /// <summary>Written by the test: items found non-conforming, and items tested.</summary>
        public int nNonConformingCount;
        public int nItemCount;
        public double dblMinWidth;
        public double dblMinHeight;
        public double dblMaxWidth;
        public double dblMaxHeight;
        public double dblFrontBackDiffMaxWidth;
        public double dblFrontBackDiffMaxHeight;
        public double dblPCMinWidth;
        public double dblPCMinHeight;
        public double dblPCMaxWidth;
        public double dblPCMaxHeight;
        public int nFrontCompressedMinSize;
        public int nFrontCompressedMaxSize;
        public int nBackCompressedMinSize;
        public int nBackCompressedMaxSize;
        public double dblFrontMinDark;
        public double dblFrontMaxDark;
        public double dblBackMinDark;
        public double dblBackMaxDark;
        public int nRouteMinConfidence;
        public int nAmountMinConfidence;
        public int nAccountMinConfidence;
        public int nCheckMinConfidence;
        public X9ByteOrder eShouldBeByte;
        public X9CharType eShouldBeChar;
        public double dblFrontCornerUpperLeft;
        public double dblFrontCornerLowerLeft;
        public double dblFrontCornerUpperRight;
        public double dblFrontCornerLowerRight;
        public double dblBackCornerUpperLeft;
        public double dblBackCornerLowerLeft;
        public double dblBackCornerUpperRight;
        public double dblBackCornerLowerRight;
        public double dblFrontSkew;
        public double dblBackSkew;
        public int nFrontSpotSizeWidth;
        public int nFrontSpotSizeHeight;
        public int nFrontSpotsPerInch;
        public int nBackSpotSizeWidth;
        public int nBackSpotSizeHeight;
        public int nBackSpotsPerInch;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct X9MicrInfo
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)] public byte[] resultchar;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)] public byte[] arEpc;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)] public byte[] arAmount;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct X9CameraRes
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)] public byte[] arAuxOnUs;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)] public byte[] arRoute;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)] public byte[] arOnUs;
        public int MICROK;
        public int MICRCONF;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct X9MicrSortOrder
    {
        public int nSortOrderRoute;
        public int nSortOrderAccount;
        public int nSortOrderCheck;
        public int nSortOrderAmount;
        public int nSortOrderSpecial;
    }
}
