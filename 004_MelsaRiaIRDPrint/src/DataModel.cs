/*
 * Declares the shared data types the print code passes between layers. These are a parameter block
 * and a print range that go to a print library through x9plib_if, the compression codes stored in
 * that block, an image-extraction interface, a paper form contract, and a stdcall progress
 * callback that the parameter block carries.
 */
using System;
using System.Runtime.InteropServices;

/// <summary>
/// Values 1 to 3 follow the Win32 DMDUP duplex constants whose names the members reuse.
/// </summary>
internal enum PageDuplex
{
    DMDUP_SIMPLEX = 1,
    DMDUP_VERTICAL = 2,
    DMDUP_HORIZONTAL = 3
}

namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// StdCall makes the delegate usable as a native stdcall function pointer when marshaled; a
    /// marshaled delegate must stay reachable for as long as native code may call it.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    internal delegate bool ProgressCallback(IntPtr h);
    internal delegate x9Image fnOpen(string filename);

    internal interface x9plib_if
    {
        int PrintRange(string source, x9Parameters parameters, x9PrintRange range);
    }

    /// <summary>
    /// Carries every print option as a flat value: flags are ints holding 0 or 1 rather than bools,
    /// and strings marshal as ANSI char pointers. As a C# struct its layout is sequential by
    /// default, so reordering fields changes the marshaled layout.
    /// </summary>
    internal struct x9Parameters
    {
        #region fields
        [MarshalAs(UnmanagedType.LPStr)]
        public string szPrinterName;

        [MarshalAs(UnmanagedType.LPStr)]
        public string szCreatorRouting;

        [MarshalAs(UnmanagedType.LPStr)]
        public string szCreatorDate;

        public int nUp;

        public MelsaRia.IRDPrint.Formatters.PrinterType printerType;
        public int nParseOnly;
        public int nQualified;
        public int nGenerateSeparator;
        public int nMainTray;
        public int nSeparatorTray;

        public double front_dblXoffset;
        public double front_dblYoffset;
        public double front_dblXscale;
        public double front_dblYscale;

        public double back_dblXoffset;
        public double back_dblYoffset;
        public double back_dblXscale;
        public double back_dblYscale;

        [MarshalAs(UnmanagedType.LPStr)]
        public string szWorkingDir;
        public int nMicrVerify;
        public int nPrintSelective;
        public int nCsvOn;
        public int reverseFrontBack;
        public int reverseTopBottom;
        public int printDensity;
        public int nVerifyRoutingSort;
        public int nVerifyType;
        public int nVerifyAutoInsert;
        public int nVerifyBestOK;
        public int nPrintToFile;

        [MarshalAs(UnmanagedType.LPStr)]
        public string szCustomerId;

        public int nCompression;
        public int nOutputDPI;

        public ProgressCallback fnProgress;
        public IntPtr progressContext;

        public int bCRD;
        public int bImagesOnly;
        public int bRNL;
        public int bVOID;
        public int bGenerateSemaphoreFiles;
        #endregion
    }

    /// <summary>
    /// Start and stop positions, each given as three ints; a default instance has all six fields at
    /// zero.
    /// </summary>
    internal struct x9PrintRange
    {
        public int startCl;
        public int startBu;
        public int startIt;
        public int stopCl;
        public int stopBu;
        public int stopIt;
    }

    /// <summary>
    /// Members after None take consecutive values, so G32D, which x9Printer.Print stores in
    /// nCompression, is 3, and TIFLZW is 9.
    /// </summary>
    internal enum CompressionType
    {
        None = 0,
        G3,
        G4,
        G32D,
        M1D,
        M1DPDF,

        RLC,
        TIFPB,
        TIFJPEG,
        TIFLZW,
    }

    internal interface ipcllib_if
    {
        bool ExtractPDFImage(string sourceFile, string destinationFile, int imageIndex, out int compressionType, out int xDPI, out int yDPI);
        bool ExtractTIFFImage(string sourceFile, string destinationFile, int imageIndex, out int compressionType, out int xDPI, out int yDPI, out int pixelDepth);
        bool GetFileInfo(string file, out long fileSize, out int images, out int compression, out int xDPI, out int yDPI);
    }

    /// <summary>
    /// x9Printer.Setup builds its forms from sizes it has already converted to inches.
    /// </summary>
    public interface x9Form
    {
        string Name { get; }
        float Height { get; }
        float Width { get; }
    }
}
