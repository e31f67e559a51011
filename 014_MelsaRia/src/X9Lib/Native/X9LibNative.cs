using MelsaRia.CsvFile.Model;
using System.Runtime.InteropServices;
using MelsaRia.Tools;
using System;
using System.Text;
namespace MelsaRia.X9Lib.Native
{
    /// <summary>
    /// Calls native code in Ax9Lib32.DLL or Ax9Lib64.DLL.  Dynamically determines whether to call 32-bit or 64-bit version.
    /// </summary>
    internal class X9LibNative : IX9LibNative
    {
        /// <summary>
        /// Return value indicating success.
        /// </summary>
        public const int Success = 0;

        /// <summary>
        /// Return value indicating error.
        /// </summary>
        public const int Error = 1;

        /// <summary>
        /// Get this library's file version number
        /// </summary>
        /// <param name="name">File and version with extension</param>
        /// <param name="major1">First number before dot</param>
        /// <param name="major2">First number after dot</param>
        /// <param name="minor1">Second number before dot</param>
        /// <param name="minor2">Second number after dot</param>
        /// <returns>Return Success or Error</returns>
        public int ax9GetFileVersion(ref string name, ref int major1, ref int major2, ref int minor1, ref int minor2)
        {
            // local variables
            int rc = Error;
            StringBuilder sb;

            // init local variables
            axString.InitStr(128, ref name, out sb);

            // The 32-bit or 64-bit export is chosen by process bitness, as in every wrapper in
            // this class.
            if (Is64())
                rc = Ax9Lib64.ax9GetFileVersion(sb, ref major1, ref major2, ref minor1, ref minor2);
            else
                rc = Ax9Lib32.ax9GetFileVersion(sb, ref major1, ref major2, ref minor1, ref minor2);

            // The name buffer is read back whatever rc is.
            name = sb.ToString();

            return rc;
        }

        /// <summary>
        /// Get the Amplib file version number
        /// </summary>
        /// <param name="name">File and version with extension</param>
        /// <param name="major1">First number before dot</param>
        /// <param name="major2">First number after dot</param>
        /// <param name="minor1">Second number before dot</param>
        /// <param name="minor2">Second number after dot</param>
        /// <returns>Return Success or Error</returns>
        public int ax9GetAmplibFileVersionInfo(ref string name, ref int major1, ref int major2, ref int minor1, ref int minor2)
        {
            // local variables
            int rc = Error;
            // All outputs are zeroed first, so the caller never keeps stale values.
            major1 = 0;
            major2 = 0;
            minor1 = 0;
            minor2 = 0;
            name = "";
            StringBuilder sb;
            // The native call also fills this value, but the wrapper drops it.
            int fileVersion = 0;

            // init local variables
            axString.InitStr(128, ref name, out sb);

            if (Is64())
                rc = Ax9Lib64.ax9GetAmplibFileVersionInfo(sb, ref fileVersion, ref major1, ref major2, ref minor1, ref minor2);
            else
                rc = Ax9Lib32.ax9GetAmplibFileVersionInfo(sb, ref fileVersion, ref major1, ref major2, ref minor1, ref minor2);

            // The name is copied back even when rc reports an error.
            name = sb.ToString();

            return rc;
        }

        /// <summary>
        /// Retrieves license information.
        /// </summary>
        /// <param name="expirationDate">Returns number of days until license expires. Zero if never. Negative if expired.</param>
        /// <returns>Return Success or Error</returns>
        public int ax9GetLicenseInfo(ref int expirationDate, out int[] LicData)
        {
            // local variables
            int rc = Error;
            LicData = null;
            NativeLicData nld;

            // init local variables
            nld = new NativeLicData();
            // The struct is initialised before it is passed by ref, so the native side never reads
            // uninitialised fields.
            nld.Init();

            if (Is64())
                rc = Ax9Lib64.ax9GetLicenseInfo(ref expirationDate, ref nld);
            else
                rc = Ax9Lib32.ax9GetLicenseInfo(ref expirationDate, ref nld);

            // LicData is allocated and filled only on Success; on any other code the caller gets
            // null.
            if (rc == Success)
            {
                // The array holds 32 ints, the size CopyStructToArray fills from NativeLicData.
                LicData = new int[32];
                nld.CopyStructToArray(ref LicData);
            }

            return rc;
        }

        /// <summary>
        /// Retrieves Amplib license information.
        /// </summary>
        /// <returns>Return Success or Error</returns>
        public int ax9GetAmplibLicenseInfo(out int[] LicData)
        {
            // local variables
            int rc = Error;
            LicData = null;
            NativeLicData nld;

            // init local variables
            nld = new NativeLicData();
            nld.Init();

            if (Is64())
                rc = Ax9Lib64.ax9GetAmplibLicenseInfo(ref nld);
            else
                rc = Ax9Lib32.ax9GetAmplibLicenseInfo(ref nld);

            // As with ax9GetLicenseInfo, LicData stays null unless the call returns Success.
            if (rc == Success)
            {
                LicData = new int[32];
                nld.CopyStructToArray(ref LicData);
            }

            return rc;
        }

        /// <summary>
        /// Creates an image printable file from any supported X9 format file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns>Return Success or Error</returns>
        public int ax9PrintReady(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9PrintReadyEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9PrintReadyEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Gets extra messages like those exported to the event log.
        /// </summary>
        /// <param name="messageNumber">The message number</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns>Return Success or Error</returns>
        public int ax9MessageText(int messageNumber, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9MessageText(messageNumber, ref param);
            else
                rc = Ax9Lib32.ax9MessageText(messageNumber, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Converts any X9 supported file to a summary or a forwarding file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9ExchangeReady(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ExchangeReady3(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9ExchangeReady3(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Determines the number of items in an X9 file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="fileName">The name of the file.</param>
        /// <param name="items">The number of items in the file.</param>
        /// <returns></returns>
        public int ax9ItemsInFile(ref X9Parameters param, string fileName, ref int items, ref int cashLetters, ref int records, ref double amount)
        {
            // local variables
            int rc = Error;
            long total = 0;

            // call native function (the export writes the amount as a long)
            if (Is64())
                rc = Ax9Lib64.ax9ItemsInFile(ref param, fileName, ref items, ref cashLetters, ref records, ref total);
            else
                rc = Ax9Lib32.ax9ItemsInFile(ref param, fileName, ref items, ref cashLetters, ref records, ref total);
            amount = total;

            // return success
            return rc;
        }


        /// <summary>
        /// Converts a .NSF file to X9 format
        /// </summary>
        /// <param name="fileName">The .NSF file to convert to the X9 format.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReadNsfSitWrite937(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReadNsfSitWrite937(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReadNsfSitWrite937(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Sets a field in the X9 file
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9SetAll(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SetAllEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9SetAllEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Filters images with data in a list.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9FindPick(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9FindPickEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9FindPickEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Create a list of 508 returns of all items.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnFindList(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnFindList(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnFindList(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an X9 file to CSV format.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9Read937WriteCsv(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteCsvEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9Read937WriteCsvEx(fileName, ref param, ref param2);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an X9 file to Fixed Length Text format.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9Read937WriteFixedLengthText(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteFixedLengthText(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9Read937WriteFixedLengthText(fileName, ref param, ref param2);

            // return success
            return rc;
        }

        /// <summary>
        /// Returns detail and summary blob files of unbalanced items.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Read937WriteNsfBlob(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteNsfBlob(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937WriteNsfBlob(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts a X9 file to another X9 type.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9Read937Write937(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937Write937_3(fileName, ref param, ref param2, ref conversions);
            else
                rc = Ax9Lib32.ax9Read937Write937_3(fileName, ref param, ref param2, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Creates a list from an ASCII .MAL file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9ReadMalWrite937(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReadMalWrite937(fileName, ref param);
            else
                rc = Ax9Lib32.ax9ReadMalWrite937(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Converts an X9 format to an ANSI x9.37-2003 list
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Read937WriteMal(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteMal(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937WriteMal(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an image to .180 for summary items.
        /// </summary>
        /// <param name="fileName">The file to process</param> 
        /// <param name="param">The parameter struct used for the native call</param>
        /// <returns></returns>
        public int ax9Read937Write180(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937Write180(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937Write180(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Gets header data from an X9 file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="fileName">The source file.</param>
        /// <param name="testFileIndicator">Contains the test file indicator. P means non-test file.</param>
        /// <param name="immediateDestinationRouting">Returns the immediate destination routing.</param>
        /// <param name="immediateOriginRouting">Returns the immediate origin routing.</param>
        /// <param name="immediateDestinationName">Returns the immediate destination name.</param>
        /// <param name="immediateOriginName">Returns the immediate origin name.</param>
        /// <param name="fileCreationDate">Returns the file creation date in YYYYMMDD format.</param>
        /// <param name="fileCreationTime">Returns the file creation time in HHMM format.</param>
        /// <param name="fileIdModifier">Returns the file ID modifier.</param>
        /// <returns></returns>
        public int ax9HeaderInFile(ref X9Parameters param, string fileName, ref string testFileIndicator, ref string immediateDestinationRouting, ref string immediateOriginRouting, ref string immediateDestinationName, ref string immediateOriginName, ref string fileCreationDate, ref string fileCreationTime, ref string fileIdModifier)
        {
            // local variables
            int rc = Error;
            StringBuilder sb1;
            StringBuilder sb2;
            StringBuilder sb3;
            StringBuilder sb4;
            StringBuilder sb5;
            StringBuilder sb6;
            StringBuilder sb7;
            StringBuilder sb8;

            // init local variables
            axString.InitStr(128, ref testFileIndicator, out sb1);
            // Every header field gets a 128-character buffer. Each builder is read back into its
            // ref string after the call, whatever rc is.
            axString.InitStr(128, ref immediateDestinationRouting, out sb2);
            axString.InitStr(128, ref immediateOriginRouting, out sb3);
            axString.InitStr(128, ref immediateDestinationName, out sb4);
            axString.InitStr(128, ref immediateOriginName, out sb5);
            axString.InitStr(128, ref fileCreationDate, out sb6);
            axString.InitStr(128, ref fileCreationTime, out sb7);
            axString.InitStr(128, ref fileIdModifier, out sb8);

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9HeaderInFile(ref param, fileName, sb1, sb2, sb3, sb4, sb5, sb6, sb7, sb8);
            else
                rc = Ax9Lib32.ax9HeaderInFile(ref param, fileName, sb1, sb2, sb3, sb4, sb5, sb6, sb7, sb8);

            // Get the return values.
            testFileIndicator = sb1.ToString();
            // Read back in the same order as the builders were created, so sb1 through sb8 line up
            // with the parameter list.
            immediateDestinationRouting = sb2.ToString();
            immediateOriginRouting = sb3.ToString();
            immediateDestinationName = sb4.ToString();
            immediateOriginName = sb5.ToString();
            fileCreationDate = sb6.ToString();
            fileCreationTime = sb7.ToString();
            fileIdModifier = sb8.ToString();

            // return success
            return rc;

        }

        /// <summary>
        /// Adds a list of items to the existing X9 file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Append937(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Append937(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Append937(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Runs balancing utility on an X9 file, and returns balanced items only.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9BalanceFile(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9BalanceFileEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9BalanceFileEx(fileName, ref param, ref param2);

            // return success
            return rc;
        }

        /// <summary>
        /// Runs balancing utility on an X9 file, and returns balanced items only.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9TestBalanceFile(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9TestBalanceFileEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9TestBalanceFileEx(fileName, ref param, ref param2);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an X9 file to another x9 type including conversion settings.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnList(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnList(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnList(fileName, ref param, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Converts a item to X9.37-2003 RR return.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnItem(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnItem(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnItem(fileName, ref param, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Converts a CSV File to X9 Z9 format.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9ReadCsvWrite937(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReadCsvWrite937Ex(fileName, ref param, ref param2,ref conversions);
            else
                rc = Ax9Lib32.ax9ReadCsvWrite937Ex(fileName, ref param, ref param2, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Every wrapper calls this to pick the native build. A 32-bit process has a 4-byte IntPtr
        /// and goes to Ax9Lib32; any other size goes to Ax9Lib64. Process bitness cannot change
        /// while it runs, so all calls in one process reach the same DLL.
        /// </summary>
        private bool Is64()
        {
            return IntPtr.Size != 4;
        }

        /// <summary>
        /// Takes an X9 file with bundles and reassembles it into an X9 file only containing items (a BlobEditor transaction).
        /// Workable only if a DestCashLetter has one DestBundle containing items.
        /// Transactions spanning folders unsupported.  To support BlobEditor multi-folder syntax, just split the blob transaction statement and call this once per each folder group (with FOLDERs).
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9SplitBundle(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SplitBundle(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SplitBundle(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Takes an X9 file with cash letters that contain bundles and creates CSV files.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9SplitCashLetter(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SplitCashLetter(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SplitCashLetter(fileName, ref param);

            // return success
            return rc;

        }

        ////////////////////////////////////////////////////////////////////////////////
        // X9Lib function ax9Merge
        // Merge one x9 file into another x9 file
        ////////////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Merges one X9 file into another X9 file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Merge(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Merge(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Merge(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an X9 file to SIT format (archive sit). 
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9Read937WriteNsfSit(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteNsfSit(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937WriteNsfSit(fileName, ref param);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an X9 file to MIT format. 
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Read937WriteNsfMit(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteNsfMit(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937WriteNsfMit(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an intermediate file and several output files, so that each output file has one cash letter, one deposit media file and has no data after the imaging section of the physical records.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9CutterSortEx(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9CutterSortEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9CutterSortEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        ////////////////////////////////////////////////////////////////////////////////
        // X9Lib function ax9CopyList
        // Copy List from one x9 file to another
        ////////////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Creates an x9 file by copying selected items (enabled with x9SelectList*()) from the input file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9CopyList(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9CopyList(fileName, ref param);
            else
                rc = Ax9Lib32.ax9CopyList(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an x9 file by copying the specified item from the input file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9CopyItem(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9CopyItem(fileName, ref param);
            else
                rc = Ax9Lib32.ax9CopyItem(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Deletes all files in the input X9.37 file not in the list of files to keep.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9DeleteList(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9DeleteList(fileName, ref param);
            else
                rc = Ax9Lib32.ax9DeleteList(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Deletes a single item from an X9 file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9DeleteItem(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9DeleteItem(fileName, ref param);
            else
                rc = Ax9Lib32.ax9DeleteItem(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Adds X9.37 items to the existing X9.37 parent file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9Prepend937(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Prepend937(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Prepend937(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Adds CSV items to the existing CSV parent file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9AppendCsv(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9AppendCsv(fileName, ref param);
            else
                rc = Ax9Lib32.ax9AppendCsv(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Adds CSV items to the beginning of an existing CSV file.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9PrependCsv(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9PrependCsv(fileName, ref param);
            else
                rc = Ax9Lib32.ax9PrependCsv(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Retrieves the contents of X9 fields and subfields.
        /// </summary>
        /// <param name="fileName">The source file</param> 
        /// <param name="param">The parameter struct used for the native call</param>
        /// <param name="param2">Extra paramaters</param>
        /// <returns></returns>
        public int ax9GetField(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9GetFieldEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9GetFieldEx(fileName, ref param, ref param2);

            // return success
            return rc;
        }

        /// <summary>
        /// Sets the contents of X9 fields and subfields.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9SetField(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SetFieldEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9SetFieldEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an X9 file by selecting items from the input file in their original order..
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9SelectList937(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SelectList937(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SelectList937(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an X9 output file that contains the specified item.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9SelectItem937(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SelectItem937(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SelectItem937(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an .OPS file containing the specified item(s).
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9SelectItemCsv(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SelectItemCsv(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SelectItemCsv(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates an X9 output file that contains the specified list.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9SelectListCsv(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SelectListCsv(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SelectListCsv(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts an x9.37 file by the requested field.
        /// 
        /// X9Sort uses quick sort algorithm and is very efficient in speed.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9Sort(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Sort(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Sort(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Checks whether an input X9 file is duplicate to a historical file.
        /// </summary>
        /// <param name="fileName">Input X9 file to test.</param>
        /// <param name="histName">Input historical X9 file. The X9 input file, fileName, will be tested against this file for duplicate images.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9DupFileTest(string fileName, string histName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9DupFileTest(fileName, histName, ref param);
            else
                rc = Ax9Lib32.ax9DupFileTest(fileName, histName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Compares a list of historical items to existing duplicate items, updating the historical file.
        /// </summary>
        /// <param name="fileName">Input X9 file to test.</param>
        /// <param name="histName">Input historical X9 file. The X9 input file, fileName, will be tested against this file for duplicate images.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        public int ax9DupFileTestAdd(string fileName, string histName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9DupFileTestAdd(fileName, histName, ref param);
            else
                rc = Ax9Lib32.ax9DupFileTestAdd(fileName, histName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sets the X9 type values.
        /// 
        /// This allows you to change the X9 type from X9.37-2003 TXT to X9.100-180 TXT or any combination of X9 file type to X9 file type conversion.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        public int ax9TypeTest(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9TypeTest(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9TypeTest(fileName, ref param, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Merges one X9 format file to another X9 format file with the same cash letter ID.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9Read937Write937MergeCL(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937Write937MergeCLEx(fileName, ref param, ref param2, ref conversions); 
            else
                rc = Ax9Lib32.ax9Read937Write937MergeCLEx(fileName, ref param, ref param2, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Merges one X9 format file to another X9 format file with the same destination routing number.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9Read937Write937MergeBU(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937Write937MergeBUEx(fileName, ref param, ref param2, ref conversions);
            else
                rc = Ax9Lib32.ax9Read937Write937MergeBUEx(fileName, ref param, ref param2, ref conversions);

            // return success
            return rc;

        }

        /// <summary>Endorses a X9.37-2003 file.</summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <param name="endorse">Endorsement parameters.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9Read937Endorse(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9EndorseParameters endorse, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937EndorseEx(fileName, ref param, ref param2, ref endorse, ref conversions);
            else
                rc = Ax9Lib32.ax9Read937EndorseEx(fileName, ref param, ref param2, ref endorse, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts .180 X9 format to UNC-005
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Read937WriteSOP(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937WriteSOP(fileName, ref param);
            else
                rc = Ax9Lib32.ax9Read937WriteSOP(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts X9 files by amount within Payer within Cash Letter ID
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9SortPayor(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortPayor(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SortPayor(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts X9 files by amount within BOFD routing number within Cash Letter ID
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9SortBofd(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortBofd(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SortBofd(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts X9 file by amount within BOFD (Payee Bank) routing number within Cash Letter ID based on supplied BOFD routing number.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <returns></returns>
        public int ax9SortBofdAccount(string fileName, ref X9Parameters param, ref X9Parameters2 param2)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortBofdAccountEx(fileName, ref param, ref param2);
            else
                rc = Ax9Lib32.ax9SortBofdAccountEx(fileName, ref param, ref param2);

            // return success
            return rc;

        }

        /// <summary>
        /// Groups account numbers
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9GroupAccount(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9GroupAccount(fileName, ref param);
            else
                rc = Ax9Lib32.ax9GroupAccount(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts X9 file by amount within BOFD routing number within Cash Letter ID based on  the selected sorting value
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="sort">Sorts by micr.</param>
        /// <returns></returns>
        public int ax9SortMicr(string fileName, ref X9Parameters param, ref X9MicrSortOrder sort)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortMicr(fileName, ref param, ref sort);
            else
                rc = Ax9Lib32.ax9SortMicr(fileName, ref param, ref sort);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts an X9 file by duplicate item to create a .OPS file for SortDups project.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="extra">Extra parameters.</param>
        public int ax9SortDups(string fileName, ref X9Parameters param, ref int duplicateCount, int startItem, ref X9ParametersExtra extra)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortDups(fileName, ref param, ref duplicateCount, startItem, ref extra);
            else
                rc = Ax9Lib32.ax9SortDups(fileName, ref param, ref duplicateCount, startItem, ref extra);

            // return success
            return rc;

        }

        /// <summary>
        /// Sorts an X9 file by duplicate item to create a .PKL file ignoring the amount for SortDups project.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="extra">Extra parameters.</param>
        public int ax9SortDupsWithoutAmount(string fileName, ref X9Parameters param, ref int duplicateCount, int startItem, ref X9ParametersExtra extra)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortDupsWithoutAmount(fileName, ref param, ref duplicateCount, startItem, ref extra);
            else
                rc = Ax9Lib32.ax9SortDupsWithoutAmount(fileName, ref param, ref duplicateCount, startItem, ref extra);

            // return success
            return rc;

        }

        /// <summary>
        /// Limits X9 output to include only items with specific BOFD routing number (payee bank), split by cash letter. Not dependent on X9 balancing.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9Read937Write937LimitBU(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Read937Write937LimitBU(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9Read937Write937LimitBU(fileName, ref param, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Merges one X9 format file to another X9 format file. 
        /// If input file state indicates multiple files, each will get a merge attempt.
        /// If the requested output file state (as indicated by output file extension) is multiple, multiple output files may be created.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9MergeFiles(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9MergeFiles(fileName, ref param);
            else
                rc = Ax9Lib32.ax9MergeFiles(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates a list from an ASCII file pulling only items in the Pick List that cannot be corrected. There must be an "OPS" file extension and its corresponding CHG file to pull these items.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9NotCorrectablePickList(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9NotCorrectablePickList(fileName, ref param);
            else
                rc = Ax9Lib32.ax9NotCorrectablePickList(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Enables or disables logging to a file for debugging.
        /// </summary>
        /// <param name="state">Indicates if tracing should be on or off. If set to false fileName can be null or empty string.</param>
        /// <param name="fileName">Points to a zero terminated text string specifying the log file pathname to use for the logging. Use the null character to logon to the previously specified file in the AX9TRACE registry key.</param>
        /// <returns>Returns x9_OK if successful.</returns>
        public int x9TraceEnable(bool state, string fileName)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.x9TraceEnable(state, fileName);
            else
                rc = Ax9Lib32.x9TraceEnable(state, fileName);

            // return success
            return rc;


        }

        /// <summary>
        /// Runs the native template operation; logFileName is passed through unchanged, along with
        /// all three parameter structs.
        /// </summary>
        public int ax9TemplateEx(string fileName, string logFileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9TemplateEx(fileName, logFileName, ref param, ref param2, ref conversions);
            else
                rc = Ax9Lib32.ax9TemplateEx(fileName, logFileName, ref param, ref param2, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates blob files on an X9 file and determines if it balances. 
        /// If it balances, it returns an additional blob file containing the balanced detail file in addition to the rest.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="mode">The mode.</param>
        /// <param name="processes">The processes.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <returns></returns>
        public int ax9Verify937WriteNsfBlob(string fileName, int mode, int processes, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Verify937WriteNsfBlob(fileName, mode, processes, ref param);
            else
                rc = Ax9Lib32.ax9Verify937WriteNsfBlob(fileName, mode, processes, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Creates a list from an ASCII file pulling only items in the pick list that cannot be corrected. Extension OPS required. Also pulls items in the X9.37-2003 data {DepAcct 2850}.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="correctType"> 1 - Will check whether the amounts matches with the amounts in x9.37-2003 image data. If it matches then it is a user-verified item and doesn't need to be repaired
        ///                            2 - Will check whether the account number matches with the account in x9.37-2003 image data. If it matches then it is a user-verified item and doesn't need to be repaired 
        /// Accounts validated with x9.37-2003 data take precedence over amounts.                              
        ///                             This option uses a more complex algorithm which will skip over imprinted dollar sign, to match picks with the correct offending character within the amount field
        ///                            4 - XML Input. Uses MICR Line columns in the XML's  <UserField> section if present.
        /// </param>
        /// <returns></returns>
        public int ax9NotCorrectablePickListEx(string fileName, ref X9Parameters param, int correctType)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9NotCorrectablePickListEx(fileName, ref param, correctType);
            else
                rc = Ax9Lib32.ax9NotCorrectablePickListEx(fileName, ref param, correctType);

            // return success
            return rc;

        }
        /// <summary>
        /// Enables an Apps product using a pair of license key codes.
        /// </summary>
        /// <returns></returns>
        public int ax9SecurityEnableAppsFile(string fileName,
                    int product,
                    string userDefName,
                    ulong p1,
                    ulong p2,
                    string primaryLicense,
                    string secondaryLicense)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SecurityEnableAppsFile2020(fileName,
                                                            product,
                                                            userDefName,
                                                            (uint)p1,
                                                            (uint)p2,
                                                            primaryLicense,
                                                            secondaryLicense);
            else
                rc = Ax9Lib32.ax9SecurityEnableAppsFile2020(fileName,
                                                            product,
                                                            userDefName,
                                                            (uint)p1,
                                                            (uint)p2,
                                                            primaryLicense,
                                                            secondaryLicense);

            // return success
            return rc;

        }

        /// <summary>
        /// Enables an Apps Wincheck product using a pair of license key codes.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="product"></param>
        /// <param name="userDefName"></param>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <param name="primaryLicense"></param>
        /// <param name="secondaryLicense"></param>
        /// <returns></returns>
        public int ax9SecurityEnableAppsFileWc(string fileName,
                    int product,
                    string userDefName,
                    ulong p1,
                    ulong p2,
                    string primaryLicense,
                    string secondaryLicense)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SecurityEnableAppsFileWc2020(fileName,
                                                            product,
                                                            userDefName,
                                                            (uint)p1,
                                                            (uint)p2,
                                                            primaryLicense,
                                                            secondaryLicense);
            else
                rc = Ax9Lib32.ax9SecurityEnableAppsFileWc2020(fileName,
                                                            product,
                                                            userDefName,
                                                            (uint)p1,
                                                            (uint)p2,
                                                            primaryLicense,
                                                            secondaryLicense);

            // return success
            return rc;

        }

        /// <summary>
        /// Checks an input X9 file to see if it needs to be balanced and split into PayerDate folders.
        /// </summary>
        /// <param name="fileName">Input X9 file to test.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="param2">Extra parameters.</param>
        /// <param name="toughparam">Extra parameters, Extension of x9parameters2</param>
        public int ax9ExchangeReadyEx(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9ExchangeParameters toughparam)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ExchangeReady4(fileName, ref param, ref param2, ref toughparam);
            else
                rc = Ax9Lib32.ax9ExchangeReady4(fileName, ref param, ref param2, ref toughparam);

            // return success
            return rc;

        }

        /// <summary>
        /// Counts the Items In File and amount.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="fileName">X9 File Name</param>
        /// <param name="items">Item count</param>
        /// <param name="cashletters">The cash letters.</param>
        /// <param name="records">The records.</param>
        /// <param name="amount">Amount</param>
        /// <returns></returns>
        public int ax9ItemsInFile(ref X9Parameters param, string fileName, ref int items, ref int cashletters, ref int records, ref long amount)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ItemsInFile(ref param, fileName, ref items, ref cashletters, ref records, ref amount);
            else
                rc = Ax9Lib32.ax9ItemsInFile(ref param, fileName, ref items, ref cashletters, ref records, ref amount);

            // return success
            return rc;
        }

        /// <summary>
        /// Writes a trace message for debugging.
        /// </summary>
        /// <param name="traceMessage">Points to customer supplied zero terminated string.</param>
        /// <returns>Returns x9_OK if successful.</returns>
        public int x9TraceMessage(string traceMessage)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.x9TraceMessage(traceMessage);
            else
                rc = Ax9Lib32.x9TraceMessage(traceMessage);

            // return success
            return rc;

        }

        /// <summary>
        /// Writes an ERROR type of trace message for debugging.
        /// </summary>
        /// <param name="traceMessage">Points to customer supplied zero terminated string.</param>
        /// <returns>Returns x9_OK if successful.</returns>
        public int x9TraceError(string traceMessage)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.x9TraceError(traceMessage);
            else
                rc = Ax9Lib32.x9TraceError(traceMessage);

            // return success
            return rc;

        }

        /// <summary>
        /// Parses an account number from onUs/auxOnUs.
        /// </summary>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="onUs">The account number portion of the MICR line (not translated).</param>
        /// <param name="auxOnUs">The auxiliary MICR line (not translated).</param>
        /// <param name="account">The account number.</param>
        /// <param name="notAccount">The part of the onUs string not the account number.</param>
        /// <param name="accountType">Type of the account.</param>
        /// <returns></returns>
        public int ax9AccountParse(ref X9Parameters param, ref string onUs, ref string auxOnUs, ref string account, ref string notAccount, ref int accountType)
        {
            // local variables
            int rc = Error;
            StringBuilder sbonUs;
            StringBuilder sbauxonUs;
            StringBuilder sbaccount;
            StringBuilder sbnotaccount;


            // init local variables
            axString.InitStr(onUs, 128, ref onUs, out sbonUs);
            // The capacities given here (128 for onUs, 16 for auxOnUs) must equal the lengths
            // passed to the native call below. If they differ, the native side could write past
            // the builder.
            axString.InitStr(auxOnUs, 16, ref auxOnUs, out sbauxonUs );
            axString.InitStr(128, ref account, out sbaccount);
            axString.InitStr(128, ref notAccount, out sbnotaccount);

            // nDataLength is set to 0 on the caller's struct before every parse, so a value left
            // from an earlier call using the same param is not passed in.
            param.nDataLength = 0;


            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9AccountParse(ref param, sbonUs, 128, sbauxonUs, 16, sbaccount, 128, sbnotaccount, 128, ref accountType, 0);
            else
                rc = Ax9Lib32.ax9AccountParse(ref param, sbonUs, 128, sbauxonUs, 16, sbaccount, 128, sbnotaccount, 128, ref accountType, 0);


            // Get the return values.
            onUs = sbonUs.ToString();
            // onUs and auxOnUs are both inputs and outputs; whatever the native call leaves in
            // their buffers replaces the caller's strings.
            auxOnUs = sbauxonUs.ToString();
            account = sbaccount.ToString();
            notAccount = sbnotaccount.ToString();

            // return success
            return rc;

        }

        /// <summary>
        /// Checks whether the Amplib product is valid or determines the number of days remaining on the current trial license for the Amplib product.
        /// </summary>
        /// <param name="product">Chooses the Amplib product.</param>
        /// <param name="primaryFolder">Identifies the primary folder in the local computer. If null is specified will use local folder location.</param>
        /// <param name="secondaryFolder">Identifies the secondary folder in the network computer. Although optional its recommended that you pass this value.</param>
        /// <param name="infoType">Return information status for product use or upgrade.</param>
        /// <param name="info">The info.</param>
        public int ax9GetLicenseAvailability(int product, string primaryFolder, string secondaryFolder, ref LicAvailability infoType, ref string info)
        {
            // local variables
            int rc = Error;
            // The 3072 capacity must stay equal to the length argument passed to the native call.
            StringBuilder sbInfo;

            // init local variables
            axString.InitStr(3072, ref info, out sbInfo);

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9GetLicenseAvailability2020(product, primaryFolder, secondaryFolder, ref infoType, 3072, sbInfo);
            else
                rc = Ax9Lib32.ax9GetLicenseAvailability2020(product, primaryFolder, secondaryFolder, ref infoType, 3072, sbInfo);

            // Get the return values.
            info = sbInfo.ToString();


            // return success
            return rc;

        }

        /// <summary>
        /// Converts an X9 file to 508 format.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        public int ax9Return(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9Return(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9Return(fileName, ref param, ref conversions);

            // return success
            return rc;

        }

        /// <summary>
        /// Parses a MICR line into auxOnUs, Epc, Route, OnUs, Amount.
        /// </summary>
        /// <param name="source">Zero terminated MICR text string.</param>
        /// <param name="char_translator">String specifying characters to translate into MICR E13B characters.</param>
        /// <param name="auxOnus">If non-null it points to a string buffer with length max_field_length in which the auxiliary on-us characters will be returned. If null is given, the data will be discarded.</param>
        /// <param name="epc">If non-null it points to a string buffer with length max_field_length in which the extended process code character(s) will be returned. If null is given, the data will be discarded.</param>
        /// <param name="route">If non-null it points to a string buffer with at length max_field_length in which the routing number will be returned. If null is given, the data will be discarded.</param>
        /// <param name="onus">If non-null it points to a string buffer with length max_field_length in which the on-us field characters will be returned. If null is given, the data will be discarded.</param>
        /// <param name="amount">If non-null it points to a string buffer with length max_field_length in which the amount characters will be returned. If null is given, the data will be discarded.</param>
        /// <returns></returns>
        public int ax9MicrParse(string source, string char_translator, ref string auxOnus, ref string epc, ref string route, ref string onus, ref string amount)
        {
            // local variables
            int rc = Error;

            // All outputs are cleared before anything else, so a failure before the native call
            // never leaves the caller's earlier values in place.
            onus = "";
            auxOnus = "";
            epc = "";
            route = "";
            amount = "";

            // Each of the five fields gets its own 64-byte unmanaged buffer, and the native parser
            // writes a zero-terminated ANSI string into it. This memory belongs to this method and
            // is released in the finally block, so the pointers must not outlive the call.
            IntPtr pOnus = Marshal.AllocHGlobal(64);
            IntPtr pAuxOnus = Marshal.AllocHGlobal(64);
            IntPtr pEpc = Marshal.AllocHGlobal(64);
            IntPtr pRoute = Marshal.AllocHGlobal(64);
            IntPtr pAmount = Marshal.AllocHGlobal(64);

            // The finally block frees all five buffers on every path, including when the native
            // call or string conversion throws.
            try
            {
                // call native function
                if (Is64())
                    rc = Ax9Lib64.ax9MicrParse(source, char_translator, pAuxOnus, pEpc, pRoute, pOnus, pAmount);
                else
                    rc = Ax9Lib32.ax9MicrParse(source, char_translator, pAuxOnus, pEpc, pRoute, pOnus, pAmount);

                // The buffers are read back as zero-terminated ANSI text. They are read even when
                // rc is not Success, so the caller must check rc before trusting these strings.
                onus = Marshal.PtrToStringAnsi(pOnus);
                auxOnus = Marshal.PtrToStringAnsi(pAuxOnus);
                epc = Marshal.PtrToStringAnsi(pEpc);
                route = Marshal.PtrToStringAnsi(pRoute);
                amount = Marshal.PtrToStringAnsi(pAmount);
            }
            catch
            {
                // If an exception is thrown, the outputs are reset to empty before rethrowing. A
                // ref caller that catches the exception then never sees partial results.
                onus = "";
                auxOnus = "";
                epc = "";
                route = "";
                amount = "";
                throw;
            }
            finally
            {
                Marshal.FreeHGlobal(pOnus);
                Marshal.FreeHGlobal(pAuxOnus);
                Marshal.FreeHGlobal(pEpc);
                Marshal.FreeHGlobal(pRoute);
                Marshal.FreeHGlobal(pAmount);
            }

                // return success
                return rc;

        }

        /// <summary>
        /// Converts a return file into forward file.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnToForward(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnToForward(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnToForward(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an return file into forward return find list.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnToForwardFindList(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnToForwardFindList(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnToForwardFindList(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an return file into forward return list.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        /// <returns></returns>
        public int ax9ReturnToForwardList(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnToForwardList(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnToForwardList(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts an return file into forward return item.
        /// </summary>
        /// <param name="fileName">The source file.</param>
        /// <param name="param">The parameter struct used for the native call.</param>
        /// <param name="conversions">Conversion parameters.</param>
        public int ax9ReturnToForwardItem(string fileName, ref X9Parameters param, ref X9Conversions conversions)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReturnToForwardItem(fileName, ref param, ref conversions);
            else
                rc = Ax9Lib32.ax9ReturnToForwardItem(fileName, ref param, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Sorts the X9 items in input file according to the sort parameters. 
        /// The output file contains the sorted order of the items. 
        /// The sort algorithm it uses depends on which subfield values are chosen to sort on.
        /// </summary>
        /// <param name="fileName">The file name.</param>
        /// <param name="param">The parameter.</param>
        public int ax9SortItems(string fileName, ref X9Parameters param)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SortItems(fileName, ref param);
            else
                rc = Ax9Lib32.ax9SortItems(fileName, ref param);

            // return success
            return rc;

        }

        /// <summary>
        /// Gets the X9 fields values and populates the TOC data
        /// </summary>
        /// <param name="tocCount">Number of TOC tokens.</param>
        /// <param name="pTocData">Return buffer to the TOC data.</param>
        public int ax9GetFieldTOC(string fileName, ref X9Parameters param, ref X9Parameters2 param2, int tocCount, UIntPtr pTocData)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9GetFieldTOCEx(fileName, ref param, ref param2, tocCount, pTocData);
            else
                rc = Ax9Lib32.ax9GetFieldTOCEx(fileName, ref param, ref param2, tocCount, pTocData);

            // return success
            return rc;

        }

        /// <summary>
        /// Sets the X9 fields values using TOC 
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="param"></param>
        /// <param name="param2"></param>
        /// <param name="tocCount"></param>
        /// <param name="pTocData"></param>
        /// <returns></returns>
        public int ax9SetFieldTOC(string fileName, ref X9Parameters param, ref X9Parameters2 param2, int tocCount, UIntPtr pTocData)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9SetFieldTOCEx(fileName, ref param, ref param2, tocCount, pTocData);
            else
                rc = Ax9Lib32.ax9SetFieldTOCEx(fileName, ref param, ref param2, tocCount, pTocData);

            // return success
            return rc;

        }

        /// <summary>
        /// Gets the TOC for the selections defined in the param2 structure.
        /// </summary>
        public int ax9LoadTOC(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref int tocCount, ref UIntPtr pTocData)
        {
            // local variables
            int rc = Error;

            // call native function
            pTocData = new UIntPtr(0);
            // pTocData is cleared before the call, so after a failure it stays zero instead of
            // keeping an old handle. A nonzero result is released with ax9UnLoadTOC.
            if (Is64())
                rc = Ax9Lib64.ax9LoadTOCEx(fileName, ref param, ref param2, ref tocCount, ref pTocData);
            else
                rc = Ax9Lib32.ax9LoadTOCEx(fileName, ref param, ref param2, ref tocCount, ref pTocData);

            // return success
            return rc;
        }

        /// <summary>
        /// UnLoads the TOC created with ax9LoadTOC().
        /// </summary>
        /// <param name="hTocData">TOC object to unload.</param>
        public int ax9UnLoadTOC(UIntPtr hTocData)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9UnLoadTOC(hTocData);
            else
                rc = Ax9Lib32.ax9UnLoadTOC(hTocData);

            // return success
            return rc;
        }

        /// <summary>
        /// Corrects picklist items only by replacing incorrectly detected MICR characters with Upper top dot ASCII code.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="param"></param>
        /// <param name="param2"></param>
        /// <param name="endorse"></param>
        /// <param name="conversions"></param>
        /// <returns></returns>
        public int ax9BadCharCorrection(string fileName, ref X9Parameters param, ref X9Parameters2 param2, ref X9EndorseParameters endorse, ref X9Conversions conversions)
        {
          
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9BadCharCorrectionEx(fileName, ref param, ref param2, ref endorse, ref conversions);
            else
                rc = Ax9Lib32.ax9BadCharCorrectionEx(fileName, ref param, ref param2, ref endorse, ref conversions);

            // return success
            return rc;
        }

        /// <summary>
        /// Sets the preferred folder for temporary files.
        /// </summary>
        /// <param name="workingDir"></param>
        /// <returns></returns>
        public int ax9SetWorkDir(string workingDir)
        {
            // local variables
            int rc = Error;
            // Any exception from the native call, such as a missing DLL, is swallowed, and the
            // method returns Error. Callers learn of a failure only through the return value.
            try
            {
                // call native function
                if (Is64())
                    rc = Ax9Lib64.ax9SetWorkDir(workingDir);
                else
                    rc = Ax9Lib32.ax9SetWorkDir(workingDir);
            }
            catch (System.Exception)
            {
                // nothing
            }

            // return success
            return rc;
        }

        /// <summary>
        /// Return roaming client user activations available (Pro product)
        /// </summary>
        /// <param name="product">Specify which Pro Product should be queried.</param>
        /// <param name="roamingEnvironment">Returns true if Roaming License Files are in %APPDATA% folder. Returns false if in the deprecated ProgramData environment.</param>
        /// <param name="available">Returns number of seats available for the product specified. Returns error if roamingEnvironment is set to false.</param>
        public int ax9RoamingUsersAvailable(int product, ref bool roamingEnvironment, ref int available)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9RoamingUsersAvailable(product, ref roamingEnvironment, ref available);
            else
                rc = Ax9Lib32.ax9RoamingUsersAvailable(product, ref roamingEnvironment, ref available);

            // return success
            return rc;
        }

        /// <summary>
        /// This function determines the .NET-supported X9 file type from its type.
        /// </summary>
        /// <param name="inFormat">X9 file type</param>
        /// <returns></returns>
        public int x9BaseFormat(int inFormat)
        {
            // The input is preset as the result, but both branches always overwrite it with the
            // native answer.
            int outFormat = inFormat;

            if (Is64())
                outFormat = Ax9Lib64.x9BaseFormat(inFormat);
            else
                outFormat = Ax9Lib32.x9BaseFormat(inFormat);

            // Holds the native result; the preset value is never returned.
            return outFormat;
        }

        /// <summary>Parses the characters read from a MICR scanner into auxOnUs, Epc, Route, OnUs, Amount.</summary>
        /// <param name="auxOnus">If non-null it points to a string buffer with length max_field_length in which the auxiliary on-us characters will be returned. If null is given, the data will be discarded.</param>
        /// <param name="epc">If non-null it points to a string buffer with length max_field_length in which the extended process code character(s) will be returned. If null is given, the data will be discarded.</param>
        /// <param name="route">If non-null it points to a string buffer with at length max_field_length in which the routing number will be returned. If null is given, the data will be discarded.</param>
        /// <param name="onus">If non-null it points to a string buffer with length max_field_length in which the on-us field characters will be returned. If null is given, the data will be discarded.</param>
        /// <param name="amount">If non-null it points to a string buffer with length max_field_length in which the amount characters will be returned. If null is given, the data will be discarded.</param>
        /// <returns>Returns ErrorNone if successful.</returns>
        /// <param name="image">Pointer to buffer with image data.</param>
        /// <param name="nImageLen">Size of image data in bytes.</param>
        /// <param name="toughParams">The tough parameter.</param>
        /// <param name="conf">Pointer to a structure that contains characters and confidence values for corrections. If null no data is returned. Check MicrFieldsConfidence under helper struct for details.</param>
        /// <param name="minConfidenceInput">Pointer to an integer containing the minimum confidence to accept user supplied Micr Fields.</param>
        /// <param name="minTotalConfidence">Reports the minimum confidence level used by the function.</param>
        /// <param name="nReportAsterisk">If non zero enables the reporting of asterisks (1 enables and 2 disables).</param>
        /// <param name="corrected">If not null returns an indicator if the Micr Fields were corrected with informaton from the image.
        /// If the pointer is null then no data is returned. If the value is nonzero then the file has been betterfied.
        /// If zero the file needs correction. Depending on the Micr Fields string used as input the asterisks might be reported in the string. 
        /// See function ax9MicrParse for details in parsing asterisks.</param>
        /// <param name="newAuxOnus">Points to a string buffer with length max_field_length in which the auxiliary on-US characters will be returned.</param>
        /// <param name="newEpc">Points to a string buffer with length max_field_length in which the extended process code character(s) will be returned.</param>
        /// <param name="newRoute">Points to a string buffer with at length max_field_length in which the routing number will be returned.</param>
        /// <param name="newOnus">Points to a string buffer with length max_field_length in which the on-us field characters will be returned.</param>
        /// <param name="newAmount">Points to a string buffer with length max_field_length in which the amount characters will be returned.</param>
        public int ax9MicrMatch(string auxOnus, string epc, string route, string onus, string amount, byte[] image, int nImageLen, ref X9ExchangeParameters toughParams, ref MicrFieldsConfidence conf, ref int minConfidenceInput, ref int minTotalConfidence, ref int nReportAsterisk, ref int corrected, ref string newAuxOnus, ref string newEpc, ref string newRoute, ref string newOnus, ref string newAmount)
        {
            // local variables
            int rc = Error;
            StringBuilder newAuxOnus2;
            StringBuilder newEpc2;
            StringBuilder newRoute2;
            StringBuilder newOnus2;
            StringBuilder newAmount2;

            //null initialization
            axString.InitStr(50, ref newAuxOnus, out newAuxOnus2);
            axString.InitStr(9, ref newEpc, out newEpc2);
            axString.InitStr(50, ref newRoute, out newRoute2);
            axString.InitStr(50, ref newAmount, out newAmount2);
            axString.InitStr(50, ref newOnus, out newOnus2);

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9MicrMatch(auxOnus, epc, route, onus, amount, image, nImageLen, ref toughParams, ref conf, ref minConfidenceInput, ref minTotalConfidence, ref nReportAsterisk, ref corrected, newAuxOnus2, newEpc2, newRoute2, newOnus2, newAmount2);
            else
                rc = Ax9Lib32.ax9MicrMatch(auxOnus, epc, route, onus, amount, image, nImageLen, ref toughParams, ref conf, ref minConfidenceInput, ref minTotalConfidence, ref nReportAsterisk, ref corrected, newAuxOnus2, newEpc2, newRoute2, newOnus2, newAmount2);

            // Get the values
            newAuxOnus = GetValueFromSB(newAuxOnus2);
            newEpc = GetValueFromSB(newEpc2);
            newRoute = GetValueFromSB(newRoute2);
            newOnus = GetValueFromSB(newOnus2);
            newAmount = GetValueFromSB(newAmount2);

            // return success
            return rc;
        }

        /// <summary>
        /// Turns a native output buffer into a string, mapping both an empty builder and one whose
        /// first character is '\0' to "". Callers never receive null.
        /// </summary>
        private string GetValueFromSB(StringBuilder sb)
        {
            string val = sb.ToString();

            if (string.IsNullOrEmpty(val))
                return "";

            // The length check comes first so that indexing [0] cannot throw on an empty builder.
            if (sb.Length > 0 && sb[0] == 0)
                return "";

            return val;
        }

        /// <summary>
        /// Given a check image containing MICR-line, this function will identify and return MICR characters, their location, 
        /// MICR-related USB Camera database or X9 error codes detected by X9 scanner camera. 
        /// </summary>
        /// <param name="image">Zero terminated null image string.</param>
        /// <param name="nImageLen">Returns length of check image.</param>
        /// <param name="options">Zero terminated null options string.</param>
        /// <param name="micrLine">Points to a null initialized string buffer with micr line for Camera Read Data.</param>
        /// <param name="camera">Returns error code and description.</param>
        /// <param name="micr">Returns error code and description.</param>
        public int ax9ReadCamera(byte[] image, int nImageLen, string options, ref string micrLine, ref X9CameraRes camera, ref X9MicrInfo micr)
        {
            // local variables
            int rc = Error;
            // The MICR line buffer holds 256 characters.
            StringBuilder sb;

            // init local variables
            axString.InitStr(256, ref micrLine, out sb);

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReadCamera(image, nImageLen, options, sb, ref camera, ref micr);
            else
                rc = Ax9Lib32.ax9ReadCamera(image, nImageLen, options, sb, ref camera, ref micr);

            // Get the return values.
            micrLine = sb.ToString();

            // return success
            return rc;

        }

        /// <summary>
        /// Used to read MICR line from image.
        /// </summary>
        /// <param name="image">Zero terminated null image string.</param>
        /// <param name="nImageLen">Returns length of check image.</param>
        /// <param name="micr">Matches MICR.</param>
        public int ax9ReadMicr(byte[] image, int nImageLen, ref X9MicrInfo micr)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9ReadMicr(image, nImageLen, ref micr);
            else
                rc = Ax9Lib32.ax9ReadMicr(image, nImageLen, ref micr);

            // return success
            return rc;

        }

        /// <summary>
        /// Given the Micr OnUs and Auxiliary On-Us fields returns the account, check number and trans code from the OnUs value.
        /// </summary>
        /// <param name="onusField">Micr OnUs fields.</param>
        /// <param name="auxOnusField">Micr Auxiliary On-Us fields</param>
        /// <param name="account">Pointer to a null initialized string that will return the calculated account.</param>
        /// <param name="checknum">Pointer to a null initialized string that will return the calculated check number.</param>
        /// <param name="transcode">Pointer to a null initialized string that will return the calculated transaction code.</param>
        public int ax9AccountCheckTransParse(string onusField, string auxOnusField, ref string account, ref string checknum, ref string transcode)
        {
            //function returns rc but account, checknum and transcode variables are needed
            int rc = Error;

            //Local
            StringBuilder account_sb;
            StringBuilder checknum_sb;
            StringBuilder transcode_sb;


            // The account buffer holds 21 characters, the check number 20 and the transcode 128.
            // Any change to these sizes must match what the native side writes.
            axString.InitStr(21, ref account, out account_sb);
            axString.InitStr(20, ref checknum, out checknum_sb);
            axString.InitStr( 128, ref transcode, out transcode_sb);

            if (Is64())
                rc = Ax9Lib64.ax9AccountCheckTransParse(onusField, auxOnusField, account_sb, checknum_sb, transcode_sb);
            else
                rc = Ax9Lib32.ax9AccountCheckTransParse(onusField, auxOnusField, account_sb, checknum_sb, transcode_sb);

            // The outputs are copied back whatever rc is, so the caller must check rc before using
            // them.
            account = account_sb.ToString();
            checknum = checknum_sb.ToString();
            transcode = transcode_sb.ToString();


            return rc;
        }

        /// <summary>
        /// Sets the folder from which the native library is loaded.
        /// </summary>
        /// <param name="path"></param>
        public bool SetDllDirectory(string path)
        {
            // local variables
            bool rc = false;

            // call native function
            if (Is64())
                rc = Ax9Lib64.SetDllDirectory(path);
            else
                rc = Ax9Lib32.SetDllDirectory(path);

            // return success
            return rc;
        }

        /// <summary>
        /// Check if format has creditImages.
        /// </summary>
        /// <param name="format"></param>
        /// <returns></returns>
        public bool FormatHasCreditImages(int format)
        {
            // local variables
            bool creditImages = false;
            // Only a native result of exactly 1 counts as true; 0, negative values and any other
            // code give false.
            int rc = 0;

            // call native function
            if (Is64())
                rc = Ax9Lib64.X9FormatHasCreditImages(format);
            else
                rc = Ax9Lib32.X9FormatHasCreditImages(format);

            // return success
            if (rc == 1)
                creditImages = true;

            // False also covers any native error code.
            return creditImages;
        }

        /// <summary>
        /// Refreshes the amplib license status
        /// </summary>
        /// <returns></returns>
        public int ampRefreshLicense(string primaryFolder, string secondaryFolder)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ampRefreshLicense(primaryFolder, secondaryFolder);
            else
                rc = Ax9Lib32.ampRefreshLicense(primaryFolder, secondaryFolder);

            // return success
            return rc;
        }

        /// <summary>
        /// Converts EBCDIC characters to ASCII by letting the native library rewrite a private copy
        /// in place. The caller's array is never modified. A null array throws at Length. An empty
        /// array produces "".
        /// </summary>
        public string EBCDIC_to_ASCII(char[] ebcdic)
        {
            StringBuilder sb = new StringBuilder();
            int dataSize = ebcdic.Length;
            // The copy keeps the caller's array unchanged, because the native call converts the
            // buffer in place.
            char[] ebcdicCpy = new char[dataSize];
            GCHandle ebcdicHandle;

            for (int i = 0; i < dataSize; i++)
            {
                ebcdicCpy[i] = ebcdic[i];
            }

            // Pinning stops the garbage collector from moving the array while native code holds
            // its address.
            ebcdicHandle = GCHandle.Alloc(ebcdicCpy, GCHandleType.Pinned);

            try
            {
                IntPtr ebcdicPtr = ebcdicHandle.AddrOfPinnedObject();
                ebcdicPtr = Marshal.UnsafeAddrOfPinnedArrayElement(ebcdicCpy, 0);

                // call native function
                if (Is64())
                    Ax9Lib64.ax9EBCDIC_to_ASCII(ebcdicPtr, dataSize);
                else
                    Ax9Lib32.ax9EBCDIC_to_ASCII(ebcdicPtr, dataSize);

                // The whole copy is appended, including any '\0' characters, so the result always
                // has the same length as the input.
                for (int i = 0; i < ebcdicCpy.Length; i++)
                {
                    sb.Append(ebcdicCpy[i]);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                // The handle is freed in finally; an unfreed pinned handle would keep the array
                // fixed in memory for good.
                ebcdicHandle.Free();
            }

            return sb.ToString();

        }

        /// <summary>
        /// Converts ASCII to EBCDIC in place on a copy of the string's characters. Null or empty
        /// input returns null, not an empty array.
        /// </summary>
        public char[] ASCII_to_EBCDIC(string ascii)
        {
            if (String.IsNullOrEmpty(ascii))
                return null;

            // The string is copied into a char array because strings are immutable and the native
            // call rewrites its buffer.
            char[] asciiCpy = new char[ascii.Length];
            GCHandle asciiHandle;

            for (int i = 0; i < ascii.Length; i++)
            {
                asciiCpy[i] = ascii[i];
            }

            // The array stays pinned for the length of the native call so its address stays valid.
            asciiHandle = GCHandle.Alloc(asciiCpy, GCHandleType.Pinned);

            try
            {
                IntPtr asciiPtr = asciiHandle.AddrOfPinnedObject();
                asciiPtr = Marshal.UnsafeAddrOfPinnedArrayElement(asciiCpy, 0);
                 
                // call native function
                if (Is64())
                    Ax9Lib64.ax9ASCII_to_EBCDIC(asciiPtr, ascii.Length);
                else
                    Ax9Lib32.ax9ASCII_to_EBCDIC(asciiPtr, ascii.Length);

               
            }
            catch
            {
                throw;
            }
            finally
            {
                // Freed in finally so the pin is released even when the native call throws.
                asciiHandle.Free();
            }

            // The converted characters are returned; the returned array has the same length as the
            // input string.
            return asciiCpy;
        }

        /// <summary>
        /// Prepends a line to an ASCII sequential file in windows.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="destinationFilename"></param>
        /// <param name="lineToPrepend"></param>
        /// <returns></returns>
        public int PrependLine(string fileName, string destinationFilename, string lineToPrepend)
        {
            // local variables
            int rc = Error;

            // Rejects the line before any native call. Null or empty returns Error.
            if (string.IsNullOrEmpty(lineToPrepend))
                return rc;

            // Lines longer than 128 characters return Error without touching either file. For
            // example, a 129-character line gives Error and a 128-character line is passed on.
            if (lineToPrepend.Length > 128)
                return rc;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9PrependLine(fileName, destinationFilename, lineToPrepend);
            else
                rc = Ax9Lib32.ax9PrependLine(fileName, destinationFilename, lineToPrepend);

            // Returns the native code; Error is returned only when a guard above fails.
            return rc;
        }

        /// <summary>
        /// Removes the first line from an ASCII sequential file in windows.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="destinationFilename"></param>
        /// <returns></returns>
        public int RemoveFirstLine(string fileName, string destinationFilename)
        {
            // local variables
            int rc = Error;

            // call native function
            if (Is64())
                rc = Ax9Lib64.ax9RemoveFirstLine(fileName, destinationFilename);
            else
                rc = Ax9Lib32.ax9RemoveFirstLine(fileName, destinationFilename);

            // Returns Error only if neither native call ran. Otherwise it returns the native code
            // unchanged.
            return rc;
        }

    }
}
