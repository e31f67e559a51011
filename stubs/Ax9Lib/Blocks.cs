// Stands in for the native Ax9Lib64.dll: the parameter blocks as the native side sees them, in
// the layout Ax9LibNet marshals (014 src/X9Lib/Native/X9NativeTypes.cs): ANSI text in fixed
// zero-terminated buffers, BOOL as 4 bytes.
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Ax9Lib
{
    [StructLayout(LayoutKind.Sequential)]
    unsafe struct Params
    {
        public fixed byte szDestinationRouting[16];
        public fixed byte szCreatorRouting[16];
        public fixed byte szCreatorDate[16];
        public fixed byte szWorkingDir[512];
        public fixed byte szData[3072];
        public fixed byte szAuxFileName[512];
        public fixed byte szDestFileName[512];
        public fixed byte szPickFileName[512];
        public fixed byte szReportFileName[512];
        public fixed byte szCashLetterID[16];
        public int eCsvOn, nCashLetter, nBundle, nItem, nRecord, nField, nDataLength, nFileSet, eTiffOutput;
        public int bRepair, nUp, nOccurrence, bLogging, bTiffVerify, bFed;
        public fixed byte arSequence[16];
        public int nVersion61Sour, nVersion61Dest, bConvertImages;
        public fixed byte arAccount[21];
        public int bNonABAtoCredit, nMaxBundleItems, bRepairImages, nRepairThreshold, nMaxImageSize;
        public IntPtr callback;
    }

    [StructLayout(LayoutKind.Sequential)]
    unsafe struct Params2
    {
        public int Version68Sour, Version68Dest, bUpdateCreditImage;
        public fixed byte szDepositorDate[16];
        public fixed byte szDepositorName[64];
        public int nXAccountNumber, nYAccountNumber, nXDepositorName, nYDepositorName, nXDepositorDate, nYDepositorDate;
        public int nXAmount, nYAmount, nXItemCount, nYItemCount;
        public fixed byte szDepositorRouting[16];
        public int nXDepositorRouting, nYDepositorRouting, bAdd26ForCredit, bAdd28ForCredit;
        public int CreditItemTotalScheme, CreditImageTotalScheme, CreditAmountTotalScheme, FixedLengthTextFileType;
        public int IncludeMicrOnCreditImage, AddRecord28ToForwardItems, AddRecord28OnlyIfNotExists;
        public int AddCreditImages, InsertCreditBeforeBundle, ImageFileNameFormat, ReplaceNullsWithSpace;
        public int AddCreditImageRecordsWithNoImages, bCorrectMicr, nPayorBofdOverride;
        public fixed int Reserved[94];
    }

    [StructLayout(LayoutKind.Sequential)]
    struct Conversions
    {
        public int convertToChar, convertToByte, convertTiffToByte;
    }

    [StructLayout(LayoutKind.Sequential)]
    unsafe struct Exchange
    {
        public fixed byte szAnalysisFileName[512];
        public int nUsageMask, nUsageMaskIqa, nTestDecompression, nPickCount, nIrdMicrMatchOnly, nMinMicrConfidence;
        public int nTestAllItems, nTestMicrUpSideDown, nDepositSlipAsPC, nNotOriginallyPaperThreshold, nConvertOptions;
        public int nToleranceMask, nNonConformingCount, nItemCount;
        // dimensions, compressed sizes, darkness and MICR confidences: the stand-in measures none
        public fixed double dimensions[10];
        public fixed int compressedSizes[4];
        public fixed double darkness[4];
        public fixed int confidences[4];
        public int eShouldBeByte, eShouldBeChar;
        // the image quality thresholds follow
    }

    /// <summary>Reads and writes the fixed text buffers (Mono marshals ANSI text as UTF-8).</summary>
    static unsafe class Ansi
    {
        public static string Get(byte* p, int size)
        {
            int n = 0;
            while (n < size && p[n] != 0) n++;
            return Encoding.UTF8.GetString(p, n);
        }

        public static void Set(byte* p, int size, string s)
        {
            var b = Encoding.UTF8.GetBytes(s ?? "");
            int n = Math.Min(b.Length, size - 1);
            Marshal.Copy(b, 0, (IntPtr)p, n);
            p[n] = 0;
        }

        public static string Str(IntPtr p) => p == IntPtr.Zero ? "" : Marshal.PtrToStringUTF8(p) ?? "";

        /// <summary>A path as the Windows DLL takes it: a backslash is a separator too.</summary>
        public static string FilePath(string s) => s.Replace('\\', '/');
    }
}
