/*
 * Describes a system printer and prints IRD files through it. On construction and on every
 * printer-name change, Setup asks the platform for the printer's trays and paper forms; on Windows
 * it also reads the port and the printable-area margins. On Unix these come from
 * System.Drawing.Printing; on Windows they come from winspool OpenPrinter, GetPrinter and
 * DeviceCapabilities, plus a GDI device context. Print copies an x9IRD's settings into an
 * x9Parameters block, passes it with the IRD's file to x9plib.PrintRange, and turns the returned
 * code or any exception into an x9Result.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Security.Cryptography;
using MelsaRia.Internal.Extensions;
using MelsaRia.IRDPrint.x9Out;
using MelsaRia.IRDPrint.Formatters;
using Microsoft.Win32;

namespace MelsaRia.IRDPrint.OutputDevices
{
    /// <summary>
    /// Subclasses decide the output key that Print sends as the printer name and the output
    /// interface for a file.
    /// </summary>
    public abstract class x9Printer : x9Device
    {
        #region Fields
        private string m_description;
        private string m_printerName;
        /// <summary>
        /// Forms and trays are replaced with new lists on every Setup, so a list fetched earlier
        /// keeps the contents it had then.
        /// </summary>
        private List<x9Form> m_forms;
        /// <summary>
        /// Both margins are fractions of the physical page size, not lengths; they stay 0 until a
        /// Windows Setup measures them.
        /// </summary>
        private float m_leftMargin;
        private float m_topMargin;
        private List<x9Tray> m_trays;
        #endregion

        #region Imports
        //Input an IntPtr to an object that is unmanaged, and read it into a managed object. 
        //For this to work, the types in the managed and unmanaged objects must match. 
        //In this case the managed object is a structure. 
        //In cases where you need to interact with unmanaged code that requires structs or callback functions to be passed, 
        //you will need to use the StructLayoutAttribute and the MarshalAs attribute to help guide the runtime in how to convert 
        //the datatypes between managed and unmanaged memory.

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        internal struct PRINTER_INFO_5
        {
            [MarshalAs(UnmanagedType.LPTStr)]
            public string pPrinterName;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string pPortName;
            public uint Attributes;
            public uint DeviceNotSelectedTimeout;
            public uint TransmissionRetryTimeout;
        }
        #endregion

       

        #region Winspool and GDI    

        /// <summary>
        /// Called twice per capability: with a null buffer it returns the entry count, then with a
        /// buffer sized from that count it fills the entries.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "DeviceCapabilities", SetLastError = true)]
        static extern int DeviceCapabilities([MarshalAs(UnmanagedType.LPStr)] string device,
                                              [MarshalAs(UnmanagedType.LPStr)] string port,
                                              DeviceCapabilitiesFlags capability,
                                              IntPtr outBuf, IntPtr devMode);

        [DllImport("winspool.drv", EntryPoint = "OpenPrinter", SetLastError = true)]
        private static extern bool OpenPrinter(string printerName, out IntPtr h,
                                               ref PRINTER_DEFAULTS defaults);

        /// <summary>
        /// Passed to OpenPrinter with no datatype and no device mode, so only the access field is
        /// used.
        /// </summary>
        private struct PRINTER_DEFAULTS
        {
            public IntPtr pDatatype;
            public IntPtr pDevMode;
            public int DesiredAccess;
        }

        [DllImport("winspool.drv", EntryPoint = "GetPrinter", SetLastError = true, CharSet = CharSet.Auto)]
        private static extern bool GetPrinter(IntPtr h, uint level, IntPtr printer, uint cb,
                                              ref uint cbRequired);

        [DllImport("winspool.drv", EntryPoint = "ClosePrinter", SetLastError = true)]
        private static extern int ClosePrinter(IntPtr h);

        [DllImport("gdi32.dll")]
        private static extern IntPtr CreateDC(string driver, string name, string port, IntPtr initData);

        [DllImport("gdi32.dll")]
        private static extern int GetDeviceCaps(IntPtr hDC, int index);

        [DllImport("gdi32.dll")]
        private static extern bool DeleteDC(IntPtr h);       

        #endregion

        #region Constuctor
        /// <summary>
        /// m_description must be set before Setup runs, because PrinterName falls back to it and
        /// the Unix path compares against it.
        /// </summary>
        protected x9Printer(string description)
        {
            m_description = description;
            m_printerName = description;
            m_leftMargin = 0;
            m_topMargin = 0;

            Setup();
        }
        #endregion

        #region Properties
        public override string Description
        {
            get { return m_description; }
        }

        public override string PrinterName
        {
            // An empty or null name falls back to the description, so the printer is addressed by
            // its description until a name is set.
            get { return string.IsNullOrEmpty(m_printerName) ? m_description : m_printerName; }
            set
            {
                // Setup reruns only when the name actually changes, so assigning the same name
                // keeps the current trays, forms and margins.
                if (m_printerName != value)
                {
                    m_printerName = value;
                    Setup();
                }
            }
        }

        public override List<x9Form> Forms
        {
            get { return m_forms; }
        }

        internal float LeftMargin
        {
            get { return m_leftMargin; }
        }

        /// <summary>
        /// Filled only by the Windows path of Setup, from the level-5 printer info, and then reused
        /// by every DeviceCapabilities call, including SupportsDuplex.
        /// </summary>
        private string Port
        {
            get;
            set;
        }

        internal float TopMargin
        {
            get { return m_topMargin; }
        }

        public List<x9Tray> Trays
        {
            get { return m_trays; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Queries the driver on every read; only a return of exactly 1 means duplex, so 0 and an
        /// error return of -1 both give false.
        /// </summary>
        public bool SupportsDuplex => 1 == DeviceCapabilities(m_printerName,Port,
                                                                DeviceCapabilitiesFlags.DC_DUPLEX,
                                                                IntPtr.Zero, IntPtr.Zero);

       
        private void Setup()
        {
            IntPtr h;

            PRINTER_DEFAULTS p = new PRINTER_DEFAULTS
            {
                pDatatype = IntPtr.Zero,
                pDevMode = IntPtr.Zero,
                DesiredAccess = 8
            };

            // The lists are recreated before the platform branch, so every path, including a
            // failed open, ends with fresh and possibly empty lists.
            m_trays = new List<x9Tray>();
            m_forms = new List<x9Form>();

            // There is no winspool/gdi32 here: the trays and papers come from the printing system
            // (CUPS) through System.Drawing.Printing.
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                PrinterSettings ps = new PrinterSettings();
                // The default-printer name or the description leaves PrinterSettings on the system
                // default printer.
                if (PrinterName != x9Direct_Printer.DefaultPrinter && PrinterName != Description)
                    ps.PrinterName = PrinterName;
                // An invalid printer leaves both lists empty.
                if (ps.IsValid)
                {
                    foreach (System.Drawing.Printing.PaperSource source in ps.PaperSources)
                        m_trays.Add(new x9Tray(source.SourceName, (PaperSource)source.RawKind));
                    foreach (PaperSize size in ps.PaperSizes)
                        m_forms.Add(new x9Form_Implementation((gdiPAPER)size.RawKind, size.PaperName, new SizeF(size.Width / 100F, size.Height / 100F)));
                }
                // Returning here skips the margin measurement, so margins keep their previous
                // values.
                return;
            }

            // If the printer cannot be opened, trays and forms stay empty and Port and margins are
            // left as they were.
            if (OpenPrinter(PrinterName,out h,ref p))
            {
                IntPtr ptrPrinter;

                uint cbNeeded = 0;
                // The first GetPrinter call only reports the buffer size needed for level 5 into
                // cbNeeded.
                GetPrinter(h, 5, IntPtr.Zero, 0, ref cbNeeded);

                if (cbNeeded != 0)
                {
                    ptrPrinter = Marshal.AllocHGlobal((int)cbNeeded);
                    if (GetPrinter(h, 5, ptrPrinter, cbNeeded, ref cbNeeded))
                    {
                        PRINTER_INFO_5 info5 = (PRINTER_INFO_5)Marshal.PtrToStructure(ptrPrinter, typeof(PRINTER_INFO_5));
                        Port = info5.pPortName;

                        int  capcount = DeviceCapabilities(PrinterName, Port,
                                                    DeviceCapabilitiesFlags.DC_BINS,
                                                    IntPtr.Zero, IntPtr.Zero);

                        if (capcount > 0)
                        {
                            // Bin IDs are 16-bit values, and each bin name occupies a fixed
                            // 24-byte slot.
                            IntPtr binPtr = Marshal.AllocHGlobal(capcount * Marshal.SizeOf(typeof(Int16)));
                            IntPtr namesPtr = Marshal.AllocHGlobal(capcount * 24);

                            DeviceCapabilities(PrinterName, Port,
                                               DeviceCapabilitiesFlags.DC_BINS,
                                               binPtr, IntPtr.Zero);

                            DeviceCapabilities(PrinterName, Port,
                                               DeviceCapabilitiesFlags.DC_BINNAMES,
                                               namesPtr, IntPtr.Zero);

                            byte[] bNames = new byte[capcount * 24];
                            Marshal.Copy(namesPtr, bNames, 0, capcount * 24);

                            Int16[] bins = new Int16[capcount];
                            Marshal.Copy(binPtr, bins, 0, capcount);

                            for (int index = 0; index < capcount; index += 1)
                            {
                                // ASCII decodes one char per byte, so tmp is 24 chars long and the
                                // NUL search below stays in range.
                                char[] tmp = new char[Encoding.ASCII.GetCharCount(bNames, index * 24, 24)];
                                Encoding.ASCII.GetChars(bNames, index * 24, 24, tmp, 0);

                                int i;

                                // Cuts the name at its first NUL; a name that fills all 24 bytes
                                // keeps every character.
                                for (i = 0; i < 24; i += 1)
                                    if (tmp[i] == 0)
                                        break;

                                string name = new String(tmp, 0, i);
                                // Names and IDs are paired by position, so the third name belongs
                                // to the third bin ID.
                                m_trays.Add(new x9Tray(name, (PaperSource)bins[index]));
                            }

                            Marshal.FreeHGlobal(namesPtr);
                            Marshal.FreeHGlobal(binPtr);
                        }

                        capcount = DeviceCapabilities(PrinterName, Port,
                                                      DeviceCapabilitiesFlags.DC_PAPERNAMES,
                                                      IntPtr.Zero, IntPtr.Zero);

                        if (capcount > 0)
                        {
                            // Paper names use fixed 64-byte slots, paper IDs are 16-bit, and each
                            // paper size is a pair of 32-bit ints.
                            IntPtr formNamesPtr = Marshal.AllocHGlobal(capcount * 64);
                            IntPtr paperSizesPtr = Marshal.AllocHGlobal(capcount * Marshal.SizeOf(typeof(Int16)));
                            IntPtr paperPointsPtr = Marshal.AllocHGlobal(capcount * 2 * Marshal.SizeOf(typeof(Int32)));

                            DeviceCapabilities(PrinterName, Port,
                                               DeviceCapabilitiesFlags.DC_PAPERNAMES,
                                               formNamesPtr, IntPtr.Zero);

                            DeviceCapabilities(PrinterName, Port,
                                               DeviceCapabilitiesFlags.DC_PAPERS,
                                               paperSizesPtr, IntPtr.Zero);

                            DeviceCapabilities(PrinterName, Port,
                                               DeviceCapabilitiesFlags.DC_PAPERSIZE,
                                               paperPointsPtr, IntPtr.Zero);

                            byte[] FormNames = new byte[capcount * 64];
                            Marshal.Copy(formNamesPtr, FormNames, 0, capcount * 64);

                            Int16[] Papers = new Int16[capcount];
                            Marshal.Copy(paperSizesPtr, Papers, 0, capcount);

                            Int32[] Points = new Int32[capcount * 2];
                            Marshal.Copy(paperPointsPtr, Points, 0, capcount * 2);

                            for (int index = 0; index < capcount; index += 1)
                            {
                                char[] tmp = new char[Encoding.ASCII.GetCharCount(FormNames, index * 64, 64)];
                                Encoding.ASCII.GetChars(FormNames, index * 64, 64, tmp, 0);

                                int i;

                                for (i = 0; i < 64; i += 1)
                                    if (tmp[i] == 0)
                                        break;

                                string name = new String(tmp, 0, i);

                                Int16 paper = Papers[index];

                                // Sizes are interleaved, with the width at the even index and the
                                // height at the next one.
                                Int32 width = Points[index * 2];
                                Int32 height = Points[index * 2 + 1];

                                // DC_PAPERSIZE reports tenths of a millimetre, and 254 of them
                                // make an inch: 2159 by 2794 becomes 8.5 by 11 inches.
                                SizeF s = new SizeF(width / 254F, height / 254F);

                                m_forms.Add(new x9Form_Implementation((gdiPAPER)paper, name, s));
                            }

                            Marshal.FreeHGlobal(formNamesPtr);
                            Marshal.FreeHGlobal(paperSizesPtr);
                            Marshal.FreeHGlobal(paperPointsPtr);
                        }
                    }

                    // Freed whether or not the second GetPrinter call succeeded.
                    Marshal.FreeHGlobal(ptrPrinter);
                    ptrPrinter = IntPtr.Zero;
                }

                // Runs even when GetPrinter failed, in which case Port keeps its earlier value,
                // possibly null.
                IntPtr hDC = CreateDC("WINSPOOL", PrinterName, Port, IntPtr.Zero);
                if (hDC != IntPtr.Zero)
                {
                    // 112 and 113 are the physical offsets and 110 and 111 the physical page size,
                    // all in device pixels.
                    int LeftX = GetDeviceCaps(hDC, 112);
                    int PhyW = GetDeviceCaps(hDC, 110);
                    int TopY = GetDeviceCaps(hDC, 113);
                    int PhyH = GetDeviceCaps(hDC, 111);

                    // Example: a 100-pixel left offset on a 5100-pixel physical width gives a
                    // margin of about 0.0196.
                    m_leftMargin = ((float)LeftX / (float)PhyW);
                    m_topMargin = ((float)TopY / (float)PhyH);

                    DeleteDC(hDC);
                }

                // Closes the handle only on the path where OpenPrinter succeeded.
                ClosePrinter(h);
            }
        }
        #endregion
       

        internal abstract x9Out.x9Out GetIF(string file);
        /// <summary>
        /// Print sends the result of this method as szPrinterName, so the subclass decides where
        /// the output goes.
        /// </summary>
        internal abstract string GetOutputKey(string file);

        /// <summary>
        /// Never throws; failures come back as an x9Result, and an exception also sets LastMessage.
        /// </summary>
        public override x9Result Print(x9IRD ird)
        {
            x9Result r = new x9Result(0);

            try
            {
                // Booleans from the IRD become 1 or 0, the verify, CSV, selective, parse-only and
                // print-to-file options are fixed at 0, compression is fixed at G32D, and the
                // creation date becomes eight digits in year, month, day order. The three type
                // flags come from the IRD's runtime type.
                x9Parameters param = new x9Parameters()
                {
                    szPrinterName = GetOutputKey(ird.OutputToFileDestination),
                    nSeparatorTray = (int)ird.SeparatorTray.ID,
                    nMainTray = (int)ird.MainTray.ID,
                    printerType = ird.PrinterType,
                    printDensity = ird.PrintDensity,
                    front_dblXoffset = ird.FrontSideOffsets.X,
                    front_dblYoffset = ird.FrontSideOffsets.Y,
                    front_dblXscale = ird.FrontSideScaling.X,
                    front_dblYscale = ird.FrontSideScaling.Y,
                    back_dblXoffset = ird.BackSideOffsets.X,
                    back_dblYoffset = ird.BackSideOffsets.Y,
                    back_dblXscale = ird.BackSideScaling.X,
                    back_dblYscale = ird.BackSideScaling.Y,
                    szCreatorRouting = ird.CreatorRoutingNumber,
                    szCreatorDate = ird.CreationDate.ToString("yyyyMMdd"),                    
                    nUp = ird.nUp,
                    nParseOnly = 0,
                    nQualified = ird.IsQualifiedReturn ? 1 : 0,
                    nGenerateSeparator = ird.GenerateSeparatorPages ? 1 : 0,
                    szWorkingDir = ird.WorkDirectory,
                    nMicrVerify = 0,
                    nPrintSelective = 0,
                    nCsvOn = 0,
                    reverseFrontBack = ird.ReverseFrontAndBack ? 1 : 0,
                    reverseTopBottom = 0,
                    nVerifyRoutingSort = 0,
                    nVerifyType = 0,
                    nVerifyAutoInsert = 0,
                    nVerifyBestOK = 0,
                    nPrintToFile = 0,
                    szCustomerId = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\MelsaRia", "OEM", ""),
                    nCompression = (int)CompressionType.G32D,
                    nOutputDPI = ird.DPI,
                    fnProgress = (h) =>
                     {
                         // The progress callback ignores its argument and always answers false.
                         return false;
                     },
                    progressContext = IntPtr.Zero,
                    bCRD = (ird is x9CRD) ? 1 : 0,
                    bImagesOnly = (ird is x9Images) ? 1 : 0,
                    bRNL = (ird is x9RNL) ? 1 : 0,
                    bVOID = ird.Void ? 1 : 0
                };

                // A default range has all six positions at zero.
                x9PrintRange range = new x9PrintRange();
                param.bGenerateSemaphoreFiles = ird.GenerateSemaphoreFiles ? 1 : 0;
                // The library's integer result is wrapped as the result code without further
                // checks here.
                int errorCode = x9plib.PrintRange(ird.File, param, range);
                r = new x9Result(errorCode);                
            }
            catch (Exception e)
            {
                // DeepMessage builds the text stored in LastMessage, which is also the message of
                // the returned error result.
                LastMessage = e.DeepMessage();
                r = new x9Result(x9Result.Code.ERRORPRINTING, LastMessage);
            }

            return r;
        }
    }
}
