/*
 * Base for file devices that hand the whole IRD to the x9plib native library rather than drawing
 * pages themselves. Print validates the IRD and lets the subclass force its settings. It then
 * fills an x9Parameters block with neutral offsets and scales, the IRD's flags, an output key from
 * the subclass and a print range covering everything. The native call runs under s_deviceSyncLock
 * after a fresh status file is written to the working directory. Afterwards the log files are
 * moved, and the working directory is purged when AutoCleanUp is set.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.x9Out;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;

namespace MelsaRia.IRDPrint.OutputDevices
{
    public abstract class x9File : x9Device
    {
        internal abstract MelsaRia.IRDPrint.x9Out.x9Out GetIF(string file);

        /// <summary>
        /// Builds the printer-name string passed to the native library from the output destination.
        /// </summary>
        internal abstract string GetOutputKey(string file);

        /// <summary>
        /// Called before the parameters are built, so changes it makes to the IRD reach the native
        /// call.
        /// </summary>
        internal abstract void ForcePrintSettings(x9IRD ird);

        //
        // Summary:
        //     Define the list of printer types that can output to a file
        //
        public override List<x9Form> Forms
        {
            // A new list is built on every read, so no two callers share one.
            get
            {
                return new List<x9Form>
            {
                new x9Form_Implementation(ampPAPER.Wide_IRD_Overet),
                new x9Form_Implementation(ampPAPER.Wide_IRD_Rolled),
                new x9Form_Implementation(ampPAPER.Wide_IRD_Blank),
                new x9Form_Implementation(ampPAPER.Narrow_IRD_One_Up_Overet),
                new x9Form_Implementation(ampPAPER.Narrow_IRD_Overet),
                new x9Form_Implementation(ampPAPER.Narrow_IRD_Rolled),
                new x9Form_Implementation(ampPAPER.NarrowRL_One_Up_Overet),
                new x9Form_Implementation(ampPAPER.NarrowRL_Overet),
                new x9Form_Implementation(ampPAPER.NarrowRL_Rolled),
                new x9Form_Implementation(ampPAPER.Narrow_CustomRL_Light_Overet),
                new x9Form_Implementation(ampPAPER.Yellow_Overet_Narrow),
                new x9Form_Implementation(ampPAPER.Letter_104_Overet),
                new x9Form_Implementation(ampPAPER.Letter_57_Overet),
                new x9Form_Implementation(ampPAPER.Letter_262_Overet),
                new x9Form_Implementation(ampPAPER.Letter_262_Rolled),
                new x9Form_Implementation(ampPAPER.Halfletter_Qr_Overet),
                new x9Form_Implementation(ampPAPER.Halfletter_Qr_Rolled),
                new x9Form_Implementation(ampPAPER.Laser_Letter_1up_SkipControl),
                new x9Form_Implementation(ampPAPER.Laser_Letter_2up),
                new x9Form_Implementation(ampPAPER.Laser_Letter_2up_With_IRDEL),
                new x9Form_Implementation(ampPAPER.Laser_Letter_3up_SkipControl)
            };
            }
        }

        //
        // Summary:
        //     File device consructor
        protected x9File()
        {
        }

        //
        // Summary:
        //     Output a given IRD to the output device
        //
        // Parameters:
        //   ird:
        //     IRD object to use to output
        //
        // Returns:
        //     x9Result object with code and status
        public override x9Result Print(x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                ird.Validate();
                ForcePrintSettings(ird);
                x9Parameters param = default(x9Parameters);
                // With no destination set, output goes beside the input file under its name
                // without extension: "C:\in\batch.x9" gives "C:\in\batch".
                if (string.IsNullOrEmpty(ird.OutputToFileDestination))
                {
                    ird.OutputToFileDestination = Path.Combine(Path.GetDirectoryName(ird.File), Path.GetFileNameWithoutExtension(ird.File));
                }
                param.szPrinterName = GetOutputKey(ird.OutputToFileDestination);
                param.printerType = PrinterType.Image;
                // Fixed zero offsets and unit scales: the IRD's own side offsets are not passed
                // for file output.
                param.front_dblXoffset = 0.0;
                param.front_dblYoffset = 0.0;
                param.front_dblXscale = 1.0;
                param.front_dblYscale = 1.0;
                param.back_dblXoffset = 0.0;
                param.back_dblYoffset = 0.0;
                param.back_dblXscale = 1.0;
                param.back_dblYscale = 1.0;
                param.szCreatorRouting = ird.CreatorRoutingNumber;
                // Eight digits, year first.
                param.szCreatorDate = ird.CreationDate.ToString("yyyyMMdd");
                param.nUp = ird.nUp;
                param.nParseOnly = 0;
                param.nQualified = (ird.IsQualifiedReturn ? 1 : 0);
                param.nGenerateSeparator = (ird.GenerateSeparatorPages ? 1 : 0);
                param.szWorkingDir = ird.WorkDirectory;
                param.nMicrVerify = 0;
                param.nPrintSelective = 0;
                param.nCsvOn = 0;
                param.reverseFrontBack = (ird.ReverseFrontAndBack ? 1 : 0);
                param.reverseTopBottom = 0;
                param.nVerifyRoutingSort = 0;
                param.nVerifyType = 0;
                param.nVerifyAutoInsert = 0;
                param.nVerifyBestOK = 0;
                param.nPrintToFile = 0;
                // Registry.GetValue gives "" when the OEM value is missing and null when the key
                // itself is missing.
                param.szCustomerId = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\Software\\MelsaRia", "OEM", "");
                param.nCompression = (int)CompressionType.G32D;
                param.nOutputDPI = ird.DPI;
                // The progress callback does nothing but return false.
                param.fnProgress = ((nint hdc) => false);
                param.progressContext = IntPtr.Zero;
                // These flags come from the IRD's runtime type and its settings.
                param.bCRD = ((ird is x9CRD) ? 1 : 0);
                param.bImagesOnly = ((ird is x9Images) ? 1 : 0);
                param.bRNL = (ird.IsRNL ? 1 : 0);
                param.bVOID = (ird.Void ? 1 : 0);
                // The range runs from zero to int.MaxValue at all three levels, so it excludes
                // nothing.
                x9PrintRange printRange = default(x9PrintRange);
                printRange.startCl = 0;
                printRange.startBu = 0;
                printRange.startIt = 0;
                printRange.stopCl = int.MaxValue;
                printRange.stopBu = int.MaxValue;
                printRange.stopIt = int.MaxValue;
                param.bGenerateSemaphoreFiles = (ird.GenerateSemaphoreFiles ? 1 : 0);
                int errorCode = 0;
                // The status file is reset to a new IrdStatus, and the native call runs inside the
                // same lock right after it.
                lock (s_deviceSyncLock)
                {
                    IrdStatus status = new IrdStatus();
                    IrdStatusFile irdStatusFile = new IrdStatusFile(ird.WorkDirectory);
                    irdStatusFile.Save(status);
                    errorCode = x9plib.PrintRange(ird.File, param, printRange);
                }
                // Logs are moved whatever error code came back.
                MoveFiles(ird.WorkDirectory, ird.LogDirectory, ".log");
                if (ird.AutoCleanUp)
                {
                    Purge(ird.WorkDirectory);
                }
                // The native return code becomes the result.
                result = new x9Result(errorCode);
            }
            catch (Exception ex)
            {
                // Any exception becomes ERRORPRINTING with the message from DeepMessage, which is
                // also kept in LastMessage.
                LastMessage = ex.DeepMessage();
                result = new x9Result(x9Result.Code.ERRORPRINTING, LastMessage);
            }
            return result;
        }
    }
}
