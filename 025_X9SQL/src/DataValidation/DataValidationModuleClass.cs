/*
 * Runs one X9 image cash letter file through a chain of x9lib stages and leaves the result files
 * in caller-chosen folders. The caller sets the public fields and then calls processICLFile. That
 * method builds per-file image and results folders under WorkingDirectory, loads the INI settings,
 * and derives every intermediate path. It then runs either the test-and-correct pipeline or a
 * test-only pass, and finally empties WorkingDirectory. Stages pass work along through
 * strWorkingICLFile, which is reassigned after each stage so that the next stage reads the
 * previous stage's output. The pick, report and analysis paths must be set before the test and
 * correction calls read them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using MelsaRia.X9Lib;
using X9SQL.Service;

namespace DataValidation
{
    /// <summary>
    /// Create one instance per run. Set the public fields, then call processICLFile. The
    /// constructor builds the x9lib objects and the INI reader. The nullsdetected and
    /// suspectsdetected fields keep their values between calls, but each test pass overwrites them.
    /// </summary>
    class DataValidationModuleClass
    {
        // Property variables to initalize module
        public string WorkingDirectory;
        /// <summary>
        /// Only the file name of this path is used to name the working folders and derived files;
        /// the full path is read as the first stage's input.
        /// </summary>
        public string inputfile;
        /// <summary>
        /// Embedded in every output file name, for example a pick list named
        /// a.x9.lst.42.TIFFsuspects when FileID is 42.
        /// </summary>
        public string FileID;
        public string outputdirectory;
        /// <summary>
        /// Receives copies of the .log files found at the top level of the image working folder,
        /// with a suffix that depends on the stage.
        /// </summary>
        public string reportdirectory;
        /// <summary>
        /// Path passed to ini.F_LoadSettingsFile; the test thresholds and the Yes/No switches are
        /// read from it.
        /// </summary>
        public string X9QualifierINI;
        /// <summary>
        /// Checked before IQAandMICRTest, so when both are true only the test-and-correct pipeline
        /// runs; when neither is true processICLFile throws.
        /// </summary>
        public bool TIFFTestandCorrect;
        public bool IQAandMICRTest;
        /// <summary>
        /// Read only inside the correction pipeline, and likewise for ConvertCredit25to61 and
        /// GenerateCreditRecords.
        /// </summary>
        public bool convert187;
        public bool GenerateCreditRecords;
        public bool ConvertCredit25to61;
        /// <summary>
        /// Each entry is compared with the On-Us field joined to the Auxiliary On-Us field after
        /// quotes and apostrophes are stripped. For example, fields '123 and '456 match an entry of
        /// 123456.
        /// </summary>
        public string[] CreditRoutingNumbers;
        public string CreditAccountNumberONUS;
        public string CreditRoutingNumber;

        // Output property members for caller;
        public string FinalPickListFile { get; private set; }
        public string Final187File { get; private set; }
        
        // Class Variables
        private string strWorkingICLFile;
        private string strWorkingDir;
        /// <summary>
        /// Holds x9libobj's scratch files and the CSV files of the credit conversion; it sits
        /// inside the image folder and is removed with it.
        /// </summary>
        private string strX9LibWorkingDir;
        /// <summary>
        /// Holds the .lst, .log and .ana files written by x9q; the whole folder is deleted at the
        /// end of processICLFile.
        /// </summary>
        private string strResultsDir;

        // Pick List and Report File Names
        private string strPickFile;
        private string strReportFile;
        private string strAnalysisFile;

        // Corrected File Name
        private string strCorrectedFile;
        private string str187File;
        private string strCorrectedNullFile;
        private string strGenerate61File;
        private string strConvertCredit25to61File;

        // Test Status Variables
        private bool nullsdetected = false;
        /// <summary>
        /// Holds the suspect count, or 1 when the count is zero but a pick file exists after a
        /// positive return code (see the end of TIFFTestGo).
        /// </summary>
        private int suspectsdetected = 0;

        /// <summary>
        /// x9qobj runs the image quality test and the correction pass. x9libobj runs the
        /// bad-character correction and the format conversions. TIFFCorrectGo replaces x9libobj
        /// with a fresh instance.
        /// </summary>
        IX9qLib x9qobj;
        IX9Lib x9libobj;
        INIFileClass ini;

        // TIFF tag test mask values
        private const int TTP_COMPRESSION = 1;
        private const int TTP_RESOLUTION = 2;
        private const int TTP_DIMENSION = 4;
        private const int TTP_IMAGEMISSING = 8;
        private const int TTP_X937FORMAT = 16;
        private const int TTP_DATATYPE = 32;
        private const int TTP_MISSMATCH = 64;
        private const int TTP_SUBFILE = 128;
        private const int TTP_COMPRESSIONG4 = 256;
        private const int TTP_MULTISTRIP = 512;
        private const int TTP_RESOLUTION200 = 1024;
        private const int TTP_FILL = 2048;
        private const int TTP_ENDIAN = 4096;
        private const int TTP_BW = 16384;
        private const int TTP_TAGSMISSING = 32768;
        private const int TTP_ORIENTATION = 65536;
        private const int TTP_COMPRESSEDSIZE = 131072;
        private const int TTP_TIFFOPTIONS = 262144;
        private const int TTP_NOTTIFF = 524288;
        private const int TTP_NOTEOFB = 1048576;
        private const int TTP_PHOTOINTERP = 2097152;
        private const int TTP_DECOMPRESSION = 4194304;
        private const int TTP_DECOMPSUCCESS = 8388608;
        private const int TTP_MICRMISMATCH = 16777216;
        private const int TTP_PRINTREADYTEST = 33554432;
        private const int TTP_EXCHANGENOTBALANCED = 67108864;
        private const int TTP_DARKNESS = 134217728;
        private const int TTP_FILETYPE = 268435456;
        private const int TTP_PRIVATETAGS = 536870912;

        // Image quality manual test mask values
        private const int TTP_IQAIMAGESKEW = 256;
        private const int TTP_IQASPOTNOISE = 512;
        private const int TTP_IQATURNEDCORNERS = 1024;

        // Processing option flags
        private const int AMPLOWSPEEDENABLE = 1;
        private const int AMPTESTREPORTCORRECTENABLE = 2;
        private const int AMPIQATESTREPORTENABLE = 4;
        private const int AMPIQATESTREPORTCORRECTENABLE = 8;
        private const int AMPMICRMATCHENABLE = 16;

        // Output formats
        private const int UCD187 = 1;
        private const int UCDFRB = 2;
        private const int UCDViewPointe = 3;
        private const int UCDEndpoint = 4;
        private const int UCDSVPCO = 5;
        private const int DSTU_X937_2003 = 6;
        private const int Wachovia_DSTU_X937with61 = 7;
        private const int Wachovia_DSTU_X937without61 = 8;
        private const int X9_100_180_2006 = 9;
        private const int Canadian_X9_100_180_2006 = 10;
        
        /// <summary>
        /// Creates the two x9lib objects and the INI reader; nothing is loaded or configured until
        /// processICLFile runs.
        /// </summary>
        public DataValidationModuleClass()
        {
            x9qobj = new MelsaRia.X9Lib.X9qLib();
            x9libobj = new MelsaRia.X9Lib.X9Lib();
            ini = new INIFileClass();
        }

        /// <summary>
        /// Entry point. It prepares folders and paths, loads the INI file, runs one of the two
        /// pipelines, and then deletes everything under WorkingDirectory. Any throw from a pipeline
        /// skips the cleanup, so the working files stay in place after a failure.
        /// </summary>
        public void processICLFile()
        {
            FinalPickListFile = "";
            Final187File = "";
            // Reset to the caller's input because the correction pipeline reassigns this field as
            // it goes.
            strWorkingICLFile = inputfile;

            // If WorkingDirectory is empty, strWorkingDir and strResultsDir are left unassigned
            // (null on the first call), and building the pick and report paths below throws.
            if (WorkingDirectory.Length > 0)
            {
                // Working Directories are passed as argument, view point working directory system
                // (paths here are joined with the system's separator: under Mono, MONO_IOMAP does not
                // map the backslashes for Directory.CreateDirectory, File.Exists, File.Move or
                // Directory.GetFiles)
                strWorkingDir = Path.Combine(WorkingDirectory, Path.GetFileName(strWorkingICLFile), "image");
                strX9LibWorkingDir = Path.Combine(strWorkingDir, "x9libworking");
                strResultsDir = Path.Combine(WorkingDirectory, Path.GetFileName(strWorkingICLFile), "results");
                try
                {
                    // Create Working Directories
                    if (!Directory.Exists(strWorkingDir))
                    {
                        Directory.CreateDirectory(strWorkingDir);
                    }
                    if (!Directory.Exists(strResultsDir))
                    {
                        Directory.CreateDirectory(strResultsDir);
                    }
                    if (!Directory.Exists(strX9LibWorkingDir))
                    {
                        Directory.CreateDirectory(strX9LibWorkingDir);
                    }

                }
                catch (Exception e)
                {
                    // Any I/O failure here is rethrown as a plain Exception, keeping only the
                    // original message.
                    throw new Exception("DataValidation module could not initialze working directorys: " + e.Message);
                }

            }

            // Load INI Configuration Files
            if (!ini.F_LoadSettingsFile(X9QualifierINI))
            {
                throw new Exception("DataValidation module. Could not load INI file: " + X9QualifierINI);
            }

            // Create the Pick List File and Check File Names
            string strICLFileName = Path.GetFileName(strWorkingICLFile);
            strPickFile = Path.Combine(strResultsDir, strICLFileName + ".lst");
            strReportFile = Path.Combine(strResultsDir, strICLFileName + ".log");
            strAnalysisFile = Path.Combine(strResultsDir, strICLFileName + ".ana");

            // Create the destination PDS file names for corrected and convert
            strCorrectedFile = Path.Combine(WorkingDirectory, strICLFileName + ".corrected");
            str187File = Path.Combine(WorkingDirectory, strICLFileName + ".187");
            strCorrectedNullFile = Path.Combine(WorkingDirectory, strICLFileName + ".nullcorrected");
            strGenerate61File = Path.Combine(WorkingDirectory, strICLFileName + ".creditgenerated");
            strConvertCredit25to61File = Path.Combine(WorkingDirectory, strICLFileName + ".creditconverted");

            // Validate Flaggs and do correction process if turned on
            if (TIFFTestandCorrect)
            {
                try
                {
                    TIFFTestandCorrectProcess();
                }
                catch (Exception e)
                {
                    throw e;
                }
            }
            // Only test, do not do correction process
            else if (IQAandMICRTest)
            {
                try
                {
                    TIFFTestGo();
                }
                catch (Exception e)
                {
                    throw e;
                }

                // nullsdetected was just set by TIFFTestGo, so this reflects the current file. The
                // throw happens before the cleanup, which leaves the working folders for
                // inspection.
                if (nullsdetected)
                {
                    throw new Exception("DataValidation Module. Nulls detected in corrected file: " + strWorkingICLFile);
                }

                try
                {
                    // If pick list file was not created, we have no suspect
                    if (suspectsdetected == 0)
                    {
                        // Create an empty pick file
                        StreamWriter sw = File.CreateText(strPickFile);
                        sw.WriteLine("");
                        sw.Close();
                    }
                    // The pick list copy is named FileID plus .allsuspects and overwrites any
                    // existing file of that name.
                    File.Copy(strPickFile, Path.Combine(outputdirectory, FileID + ".allsuspects"), true);
                    // Only top-level .log files in the image folder are copied, with .log replaced
                    // by .alltestlog, for example x.log becoming x.alltestlog.
                    string[] testfiles = Directory.GetFiles(strWorkingDir, "*.log");
                    foreach (string file in testfiles)
                    {
                        File.Copy(file, Path.Combine(reportdirectory, Path.GetFileNameWithoutExtension(file) + ".alltestlog"), true);
                    }
                }
                catch (Exception e)
                {
                    throw new Exception("DataValidation Module. Problem moving Pick List or log file: " + e.Message);
                }

            }
            else
            {
                // Neither mode flag is set. The throw happens before the folders are cleaned up.
                throw new Exception("DataValidation: Argument Exception: ");
            }

            // Cleanup working files and directory structures 
            try
            {
                // The per-file folders are deleted first; the two loops below then clear every
                // remaining file and subfolder of WorkingDirectory, including the intermediate
                // .corrected, .187 and credit files.
                Directory.Delete(strResultsDir, true);
                Directory.Delete(strWorkingDir, true);

                foreach (string file in Directory.GetFiles(WorkingDirectory))
                {
                    File.Delete(file);
                }

                foreach (string subdir in Directory.GetDirectories(WorkingDirectory))
                {
                    Directory.Delete(subdir, true);
                }
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation: End of Processing. Error cleaning up working directory: " + e.Message);
            }

        }

        /// <summary>
        /// Fixed stage order: bad-character check and fix, TIFF test, pick list and log copy,
        /// correction, then optional 187 conversion, 25-to-61 conversion and 61 generation. Finally
        /// the last working file is moved to outputdirectory. Each stage reads the file that the
        /// previous stage left in strWorkingICLFile.
        /// </summary>
        private void TIFFTestandCorrectProcess()
        {
            // Test for invalid characters and then do correction if somthing is wrong
            try
            {
                // testInvalidChars only probes the file. A second BadCharCorrection call with a
                // destination set is made only when the probe reports nulls.
                if (testInvalidChars())
                {
                    correctInvalidChars();
                    strWorkingICLFile = strCorrectedNullFile;   // Set new working file for other processes
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            // Test file with TIFF tests
            try
            {
                // The test writes the pick, report and analysis files and sets suspectsdetected,
                // which the next block relies on.
                TIFFTestGo();
            }
            catch (Exception e)
            {
                throw e;
            }

            try
            {
                // If pick list file was not created, we have no suspect
                if (suspectsdetected == 0)
                {
                    // Create an empty pick file
                    StreamWriter sw = File.CreateText(strPickFile);
                    sw.WriteLine("");
                    sw.Close();
                }
                // Example: a pick file a.x9.lst with FileID 42 becomes a.x9.lst.42.TIFFsuspects in
                // outputdirectory.
                FinalPickListFile = Path.Combine(outputdirectory, String.Format("{0}.{1}.TIFFsuspects", Path.GetFileName(strPickFile), FileID));
                if (File.Exists(FinalPickListFile))
                {
                    File.Delete(FinalPickListFile);
                }
                File.Copy(strPickFile, FinalPickListFile, true);
                // Logs are copied here with a .Tifftestlog suffix and again after correction with
                // .correctlog, so the same log names can appear twice with different content.
                string[] testfiles = Directory.GetFiles(strWorkingDir, "*.log");
                foreach (string file in testfiles)
                {
                    File.Copy(file, Path.Combine(reportdirectory, Path.GetFileNameWithoutExtension(file) + ".Tifftestlog"), true);
                }
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation Module. Problem moving Pick List or logfile: " + e.Message);
            }

            // Do correction process, place in next working dir
            try
            {
                // TIFFCorrectGo deletes and rewrites the pick, report and analysis files, so the
                // test's pick list has to be copied out before this call.
                TIFFCorrectGo();
            }
            catch (Exception e)
            {
                throw e;
            }

            // Set new working master file
            strWorkingICLFile = strCorrectedFile;

            // ******** Begin file conversion ********************
            // We have finished the X9.7 compliance stage of the correction process.
            // At this point, we may convert the file to UCD format for upload into
            // specific Participant gateways.

            // Convert file to 187 format. If turned on, enpoint will get this file
            if (convert187)
            {
                try
                {
                    UCDConvertGo();
                }
                catch (Exception e)
                {
                    throw e;
                }
                strWorkingICLFile = str187File;
            }

            // Convert file to 61 format. If turned on, credit records will be converted to PFD
            if (ConvertCredit25to61)
            {
                try
                {
                    ConvertCreditRecords();
                }
                catch (Exception e)
                {
                    throw e;
                }
                strWorkingICLFile = strConvertCredit25to61File;
            }

            // Runs last, so it sees the output of whichever earlier conversions were enabled.
            if (GenerateCreditRecords)
            {
                try
                {
                    Record61Generate();
                }
                catch (Exception e)
                {
                    throw e;
                }
                strWorkingICLFile = strGenerate61File;
            }

            // Move final corrected file into the output directory
            try
            {
                // 187 or corrected files, same thing
                Final187File = Path.Combine(outputdirectory, String.Format("{0}.{1}.187", Path.GetFileName(strWorkingICLFile), FileID));
                if (File.Exists(Final187File))
                {
                    File.Delete(Final187File);
                }
                // The file is moved rather than copied, so it is already outside WorkingDirectory
                // when the final cleanup clears that folder.
                File.Move(strWorkingICLFile, Final187File);
                string[] testfiles = Directory.GetFiles(strWorkingDir, "*.log");
                foreach (string file in testfiles)
                {
                    File.Copy(file, Path.Combine(reportdirectory, Path.GetFileNameWithoutExtension(file) + ".correctlog"), true);
                }
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation:TIFFTestandCorrect: Problem moving files to output directories: " + e.Message);
            }

        }  //End of TIFFTestandCorrectProcess

        /// <summary>
        /// Runs BadCharCorrection with an empty destination and treats only 156
        /// (x9lib.NULLSCORRECTED) as "nulls found". Every other code, including error codes,
        /// returns false, and the correction step is skipped.
        /// </summary>
        private bool testInvalidChars()
        {
            int iRetValue = 0;

            x9libobj.WorkingDirectory = strX9LibWorkingDir;
            x9libobj.DestinationFile = "";

            try
            {
                iRetValue = (int)x9libobj.BadCharCorrection(strWorkingICLFile);
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation: TestInvalidChars: " + e.Message);
            }

            if (iRetValue == 156)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Repeats BadCharCorrection with strCorrectedNullFile as the destination. Codes 0, 150,
        /// 151, 152, 132, 138 and 156 are accepted; any other code throws with its number.
        /// </summary>
        private void correctInvalidChars()
        {
            int iRetValue = 0;

            x9libobj.WorkingDirectory = strX9LibWorkingDir;
            x9libobj.DestinationFile = strCorrectedNullFile;

            try
            {
                iRetValue = (int)x9libobj.BadCharCorrection(strWorkingICLFile);
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation: CorrectInvalidChars: " + e.Message);
            }

            switch (iRetValue)
            {
                case 0:     // x9lib.OPCOMPLETED
                    break;
                case 150:   // x9lib.MISSINGCR
                    break;
                case 151:   // x9lib.ENDOFINPUT
                    break;
                case 152:   // x9lib.BADHEADER
                    break;
                case 132:   // x9lib.ASSUMEFIELDSKIP
                    break;
                case 138:   // x9lib.CONTINUE_EXECUTION
                    break;
                case 156:   // x9lib.NULLSCORRECTED
                    break;
                default:
                    throw new Exception("DataValidation: CorrectInvalidChars: x9lib Error return:" + iRetValue.ToString());
            }
        }
        
        /// <summary>
        /// Round trip through CSV. The current file is exported to x9libworking/&lt;name&gt;.csv,
        /// rewritten to &lt;name&gt;.converted.csv by convertCSV, and rebuilt into
        /// strConvertCredit25to61File.
        /// </summary>
        private void ConvertCreditRecords()
        {
            int iRetValue = 0;

            x9libobj.WorkingDirectory = strX9LibWorkingDir;
            string strTempCsv = Path.Combine(strX9LibWorkingDir, Path.GetFileName(strWorkingICLFile) + ".csv");
            string strCreditCsv = Path.Combine(strX9LibWorkingDir, Path.GetFileName(strWorkingICLFile) + ".converted.csv");

            // Have x9lib convert to csv format
            x9libobj.DestinationFile = strTempCsv;
            try
            {
                iRetValue = (int)x9libobj.ConvertToCsvBlob(strWorkingICLFile);
                // When the export returns a code outside the accepted set, the CSV step is skipped
                // and the non-zero code reaches the check below, which throws with it.
                bool blnContinue = true;
                switch (iRetValue)
                {
                    case 0:     // x9lib.OPCOMPLETED
                        break;
                    case 150:   // x9lib.MISSINGCR
                        break;
                    case 151:   // x9lib.ENDOFINPUT
                        break;
                    case 152:   // x9lib.BADHEADER
                        break;
                    case 132:   // x9lib.ASSUMEFIELDSKIP
                        break;
                    case 138:   // x9lib.CONTINUE_EXECUTION
                        break;
                    default:
                        blnContinue = false;
                        break;
                }

                if (blnContinue)
                {
                    // Process the csv file, convert credit items
                    convertCSV(strTempCsv, strCreditCsv);

                    x9libobj.DestinationFile = strConvertCredit25to61File;
                    // Only this call's code is checked below, and it must be exactly 0, unlike the
                    // wider set accepted from the export.
                    iRetValue = (int)x9libobj.ConvertFromCsv(strCreditCsv, X9CharType.X9Ascii, X9ByteOrder.NoPreference, X9ByteOrder.Intel);
                }

            }
            catch (Exception e)
            {
                throw new Exception("DataValidation: convertCreditRecords: Problem converting to CSV format: " + e.Message);
            }

            if (iRetValue != 0)
            {
                throw new Exception("DataValidation: ConvertCreditRecords: Problem converting file: Error code: " + iRetValue.ToString());
            }
        }  //End of ConvertCreditRecords

        /// <summary>
        /// Copies the CSV line by line. Type 25 lines whose joined On-Us fields match a
        /// CreditRoutingNumbers entry are replaced with a 61 line built by convert25to61; all other
        /// lines pass through unchanged.
        /// </summary>
        private void convertCSV(string inputCSV, string outputCSV)
        {
            // The preallocated array is replaced by each Split result, so its size does not
            // matter.
            string[] strlineArray = new string[100];
            string strlastline = "";

            try
            {
                // load the specified input CSV file with the extraced data
                FileStream myInputFile = new FileStream(inputCSV, FileMode.Open);
                StreamReader myInputStream = new StreamReader(myInputFile);
                string inputline;

                // create the output CSV files and clear any existing data
                // if the Comma Separator Value is not specificed
                FileStream myOutputFile = new FileStream(outputCSV, FileMode.Create);
                StreamWriter myOutputStream = new StreamWriter(myOutputFile);

                while (myInputStream.Peek() >= 0) //reads to the end of csv file
                {
                    inputline = myInputStream.ReadLine();
                    // Split is not quote-aware, so the element positions used below hold only
                    // while no field value contains a comma.
                    strlineArray = inputline.Split(new char[] { ',' });

                    // Matches only a first field that is exactly the quoted text '25, the form
                    // x9lib uses for text fields. Any other record type is written unchanged.
                    if (strlineArray[0] == "\"\'25\"")
                    {
                        // The original line is the default output; it is replaced only when a
                        // credit routing entry matches.
                        strlastline = inputline;
                        foreach (string creditid in CreditRoutingNumbers)
                        {
                            // Example: fields "'123" and "'456" strip to 123 and 456, giving
                            // 123456, which must equal an entry exactly.
                            if (creditid == strlineArray[3].Replace("\"", "").Replace("\'", "") +
                                            strlineArray[4].Replace("\"", "").Replace("\'", ""))
                            {
                                convert25to61(strlineArray, out strlastline);
                                // Stops at the first matching entry, so duplicate entries have no
                                // further effect.
                                break;
                            }
                        }
                        myOutputStream.WriteLine(strlastline);
                    }
                    else
                    {
                        myOutputStream.WriteLine(inputline);
                    }
                }
                // Closing the writer flushes the converted lines to disk before ConvertFromCsv
                // reads the file.
                myInputFile.Close();
                myOutputStream.Close();

            }
            catch (Exception e)
            {
                throw new Exception("DataValidation: Convert25to61: Error processing CSV files: " + e.Message);
            }

        }

        /* CSV line layout  - x9lib returns CSV in X9.37 double assumud implied order
            Element 0 = record type
            Element 1 = Payor Bank Routing Number
            Element 2 = Payor Bank Check Digit	
            Element 3 = On-US field
            Element 4 = Auxiliary on-US field
            Element 5 = Amount
            Element 6 = Truncated Presenting Bank Routing number
            Element 7 = Truncated Presenting Bank Check Digit
            Element 8 = Sequence number
        Layout 61
            Element 10 = Last date paid
            Element 11 = Number of checks paid
            Element 12 = Total amount paid
        Layout 25
            Element 10 = Image inidicator
            Element 11 = Image creator routing number
            Element 12 = Image creator data

        */
        private void convert25to61(string[] strinput, out string stroutput)
        {
            // ignore strinput[0]
            stroutput = "\"\'61\",";
            // Builds the 61 line in layout order. Text fields are written as a double quote, an
            // apostrophe and the value; numeric fields are copied exactly as exported.
            stroutput = stroutput + "\"\' \","; // Filler always a blank
            // Needs at least nine elements (0 through 8); a shorter line throws
            // IndexOutOfRangeException, which convertCSV wraps. Elements after 8 of the 25 record
            // are dropped.
            stroutput = stroutput + strinput[1] + ","; // Int 9 digit va;dom/not null
            stroutput = stroutput + strinput[2] + ","; // Int 0-9
            // Example: On-Us '123 and Auxiliary '456 give the single field "'123456".
            stroutput = stroutput + "\"\'" + strinput[3].Replace("\"", "").Replace("\'", "") + strinput[4].Replace("\"", "").Replace("\'", "") + "\","; //AOU + OU - num not null
            stroutput = stroutput + strinput[5] + ",";                         // Amount
            // The truncated routing number is prefixed with four zeros; for example '12345 becomes
            // "'000012345".
            stroutput = stroutput + "\"\'0000" + strinput[6].Replace("\"", "").Replace("\'", "") + "\",";    // Truncated Routing Number
            stroutput = stroutput + strinput[7] + ",";                         // Truncated Check Digit
            stroutput = stroutput + strinput[8] + ",";                         //Sequence number
            stroutput = stroutput + "\"\' \","; // Blank
            stroutput = stroutput + "\"\'  \","; // Blank
            // The last three fields are blanks of one, two and three spaces, and the line ends
            // without a trailing comma.
            stroutput = stroutput + "\"\'   \""; // Blank

        }  //End of convert25to61;

        /// <summary>
        /// Sets the destination, sequence number and record 61 version on x9libobj, then runs
        /// ConvertFrom937Ex on the current file. The CSV string and count outputs are discarded.
        /// </summary>
        private void Record61Generate()
        {
            int iRetValue = 0;

            x9libobj.WorkingDirectory = strX9LibWorkingDir;
            x9libobj.DestinationFile = strGenerate61File;
            x9libobj.SequenceNumber = "111111111";
            x9libobj.VersionDestRecord61 = 15;

            // Convert the X9.37 to an DSTU CSV file
            try
            {
                string csvStr;
                int csvCount;
                iRetValue = (int)x9libobj.ConvertFrom937Ex(strWorkingICLFile,
                                     X9CharType.X9Ascii,
                                     X9ByteOrder.NoPreference,
                                     X9ByteOrder.Intel,
                                     false,          
                                     false, "", out csvStr, out csvCount);
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation:Record61Generation: Failure : " +
                    e.Message);
            }

            // Same accepted code set as UCDConvertGo; 156 is not in it here, so that code throws.
            switch (iRetValue)
            {
                case 0:     // x9lib.OPCOMPLETED
                    break;
                case 150:   // x9lib.MISSINGCR
                    break;
                case 151:   // x9lib.ENDOFINPUT
                    break;
                case 152:   // x9lib.BADHEADER
                    break;
                case 132:   // x9lib.ASSUMEFIELDSKIP
                    break;
                case 138:   // x9lib.CONTINUE_EXECUTION
                    break;
                default:
                    throw new Exception("DataValidation:Record61Generation: Failure : " +
                        iRetValue.ToString());
            }
        }

        /// <summary>
        /// Converts the current file to str187File; codes outside the accepted set throw with their
        /// number.
        /// </summary>
        private void UCDConvertGo()
        {
            int iRetValue = 0;

            x9libobj.WorkingDirectory = strX9LibWorkingDir;
            x9libobj.DestinationFile = str187File;

            // Convert the X9.37 to an UCD file
            try
            {
                    iRetValue = (int)x9libobj.ConvertToUCD(strWorkingICLFile);
            }
            catch (Exception e)
            {
                throw new Exception("DataValidation:UCDConvert: Conversion Failure : " +
                    e.Message);
            }
            
            switch (iRetValue)
            {
                case 0:     // x9lib.OPCOMPLETED
                    break;
                case 150:   // x9lib.MISSINGCR
                    break;
                case 151:   // x9lib.ENDOFINPUT
                    break;
                case 152:   // x9lib.BADHEADER
                    break;
                case 132:   // x9lib.ASSUMEFIELDSKIP
                    break;
                case 138:   // x9lib.CONTINUE_EXECUTION
                    break;
                default:
                    throw new Exception("DataValidation:UCDConvert: Conversion Failure : " +
                        iRetValue.ToString());
            }
        }


        /// <summary>
        /// Configures x9qobj for a correction pass that writes strCorrectedFile and rewrites the
        /// pick, report and analysis files. It also replaces x9libobj, and the later conversion
        /// stages reset that object's working directory and destination before use.
        /// </summary>
        private void TIFFCorrectGo()
        {
            x9libobj = new MelsaRia.X9Lib.X9Lib();
            int intSuspectCount = 0;
            int iRetValue = 0;
            string updatedCsvHeaders = "";

            // Initalize all params for correct window
            if (File.Exists(strCorrectedFile))
            {
                try
                {
                    File.Delete(strCorrectedFile);
                }
                catch (Exception e)
                {
                    throw new Exception("DataValidation:TIFFCorrectGo: Unable to delete destination filename: " + strCorrectedFile + "Error: " + e.Message);
                }
            }
            x9qobj.WorkingDirectory = strWorkingDir;
            x9qobj.DestinationFile = "";

            x9qobj.RepairImages = false;

            try
            {
                // Falls back to 6 only when the INI text is not numeric (FormatException); other
                // conversion exceptions propagate.
                x9qobj.RepairThreshold = Convert.ToInt32(ini.T_RepairThreshold);
            }
            catch (FormatException e)
            {
                x9qobj.RepairThreshold = 6;
            }

            try
            {
                // Uses the same INI key as the test's maximum front compressed size, with a
                // fallback of 140000 for non-numeric text.
                x9qobj.MaxImageSize = Convert.ToInt32(ini.T_CompMaxFrontSize);
            }
            catch (FormatException e)
            {
                x9qobj.MaxImageSize = 140000;
            }
            
            // Set working directory for the repair process
            x9qobj.WorkingDirectory = strWorkingDir;        // Set the working directory
            x9qobj.DestinationFile = strCorrectedFile;      // Set the destination file name

            // Delete the existing files from any previous processes.
            try
            {
                // The previous pick, report and analysis files are deleted so that the correction
                // run writes fresh ones, which is why the test's pick list was copied out earlier.
                if (File.Exists(strCorrectedFile))
                {
                    File.Delete(strCorrectedFile);
                }
                if (File.Exists(strPickFile))
                {
                    File.Delete(strPickFile);
                }
                if (File.Exists(strReportFile))
                {
                    File.Delete(strReportFile);
                }
                if (File.Exists(strAnalysisFile))
                {
                    File.Delete(strAnalysisFile);
                }
                
                x9qobj.PickFile = strPickFile;
                x9qobj.ReportFile = strReportFile;
                x9qobj.AnalysisFile = strAnalysisFile;

                // Do the Correction Process
                iRetValue = (int)x9qobj.ConvertFrom937Ex(strWorkingICLFile,
                                         X9CharType.X9Ascii,
                                         X9ByteOrder.NoPreference,
                                         X9ByteOrder.Intel,
                                         true,    // correct with confrense correction process
                                         false,                    // Do not create Credit Records, not using conversion class
                                         "",
                                         out updatedCsvHeaders,
                                         out intSuspectCount);

            }
            catch (Exception e)
            {
                throw new Exception("DataValidation:TIFFCorrect: Operation failed with  error : " +
                    e.Message);
            }
            
            // Unlike TIFFTestGo, this switch has no case for 156, so that code from the correction
            // run throws.
            switch (iRetValue)
            {
                case 0:     // x9lib.OPCOMPLETED
                    break;
                case 150:   // x9lib.MISSINGCR
                    break;
                case 151:   // x9lib.ENDOFINPUT
                    break;
                case 152:   // x9lib.BADHEADER
                    break;
                case 132:   // x9lib.ASSUMEFIELDSKIP
                    break;
                case 138:   // x9lib.CONTINUE_EXECUTION
                    break;
                default:
                    throw new Exception("DataValidation:TIFFCorrect: Operation failled with x9lib error code: " + iRetValue.ToString());
            }

        } //End of TIFFCorrect

        /// <summary>
        /// Reads every threshold from the INI file, pushes the values into x9qobj, then runs
        /// TestExchangeReadyEx on the current file without a destination. The return code and
        /// suspect count become nullsdetected and suspectsdetected.
        /// </summary>
        private void TIFFTestGo()
        {
            int intTestMask;
            int intManualTestMask = 0;
            // Stays 0, so TestExchangeReadyEx receives no correction bits and only tests.
            int intCorrectMask = 0;
            int intSuspectCount = 0;
            int intMicrPresent;
            int iRetValue;
            string updatedCsvHeaders = "";
            double DimMinWidth, DimMaxWidth, DimMinHeight, DimMaxHeight;
            double PCDimMinWidth, PCDimMaxWidth, PCDimMinHeight, PCDimMaxHeight;
            double DimMaxHeightDelta, DimMaxWidthDelta;
            int CompMinFrontSize, CompMaxFrontSize, CompMinBackSize, CompMaxBackSize;
            double DarkMinFront, DarkMaxFront, DarkMinBack, DarkMaxBack;
            double ConfMinAuxOnUs, ConfMinRoute, ConfMinOnUs, ConfMinAmount;
            double MinMicrConfidence;
            double FrontSkewMax = 10;
            double BackSkewMax = 10;
            double FTCUpperLeftMin = 1;
            double FTCUpperRightMin = 1;
            double FTCLowerRightMin = 1;
            double FTCLowerLeftMin = 1;
            double BTCUpperLeftMin = 1;
            double BTCUpperRightMin = 1;
            double BTCLowerRightMin = 1;
            double BTCLowerLeftMin = 1;
            int FrontSpotWidth = 3;
            int FrontSpotHeight = 3;
            int FrontSpotDensity = 500;
            int BackSpotWidth = 3;
            int BackSpotHeight = 3;
            int BackSpotDensity = 500;

            x9qobj.ProgressStatus = X9ProgressStatus.StatusPending;

            // Load up common parameters
            int tmpDepositSlip, intByteOrder, intEncoding;

            // All switches here compare with exactly "Yes", so values such as "yes" or "YES" turn
            // the option off.
            if (ini.T_DepositSlipAsPCSize == "Yes")
            {
                tmpDepositSlip = 1;
            }
            else
            {
                tmpDepositSlip = 0;
            }
            // override all other tests and test all items
            if (ini.T_TestAllItems == "Yes")
            {
                x9qobj.EnableTestAllItems = true;
            }
            else
            {
                x9qobj.EnableTestAllItems = false;
            }

            if (ini.T_TestMicrUpsideDown == "Yes")
            {
                x9qobj.EnableTestMicrUpsideDown = true;
            }
            else
            {
                x9qobj.EnableTestMicrUpsideDown = false;
            }
            // Set TIFF tag Test Mask values
            intTestMask = SetTIFFTagTests();

            // Set Image Qualifaction Static options for Manual parameters
            if (ini.T_OpSpotNoise == "Yes")
            {
                // Adds TTP_IQASPOTNOISE (512), TTP_IQAIMAGESKEW (256) and TTP_IQATURNEDCORNERS
                // (1024). With all three enabled the manual mask is 1792.
                intManualTestMask = intManualTestMask + TTP_IQASPOTNOISE;
            }
            if (ini.T_OpImageSkew == "Yes")
            {
                intManualTestMask = intManualTestMask + TTP_IQAIMAGESKEW;
            }

            if (ini.T_OpCorners == "Yes")
            {
                intManualTestMask = intManualTestMask + TTP_IQATURNEDCORNERS;
            }
            if (ini.T_OpIRDMicrMismatch == "Yes")
            {
                x9qobj.EnableIRDMicrMatch = true;
            }
            else
            {
                x9qobj.EnableIRDMicrMatch = false;
            }
            // Dimension params
            try
            {
                DimMinWidth = Convert.ToDouble(ini.T_DimMinWidth);
                DimMaxWidth = Convert.ToDouble(ini.T_DimMaxWidth);
                DimMinHeight = Convert.ToDouble(ini.T_DimMinHeight);
                DimMaxHeight = Convert.ToDouble(ini.T_DimMaxHeight);
                PCDimMinWidth = Convert.ToDouble(ini.T_PCDimMinWidth);
                PCDimMaxWidth = Convert.ToDouble(ini.T_PCDimMaxWidth);
                PCDimMinHeight = Convert.ToDouble(ini.T_PCDimMinHeight);
                PCDimMaxHeight = Convert.ToDouble(ini.T_PCDimMaxHeight);
                DimMaxHeightDelta = Convert.ToDouble(ini.T_DimMaxHeightDelta);
                DimMaxWidthDelta = Convert.ToDouble(ini.T_DimMaxWidthDelta);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric dimension value in INI file: " + X9QualifierINI);
            }
            // Compression size params
            try
            {
                CompMinFrontSize = Convert.ToInt32(ini.T_CompMinFrontSize);
                CompMaxFrontSize = Convert.ToInt32(ini.T_CompMaxFrontSize);
                CompMinBackSize = Convert.ToInt32(ini.T_CompMinBackSize);
                CompMaxBackSize = Convert.ToInt32(ini.T_CompMaxBackSize);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric compression size value in INI file: " + X9QualifierINI);
            }
            // Darkness params
            try
            {
                DarkMinFront = Convert.ToDouble(ini.T_DarkMinFront);
                DarkMaxFront = Convert.ToDouble(ini.T_DarkMaxFront);
                DarkMinBack = Convert.ToDouble(ini.T_DarkMinBack);
                DarkMaxBack = Convert.ToDouble(ini.T_DarkMaxBack);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric darkness value in INI file: " + X9QualifierINI);
            }
            // Confidence params
            try
            {
                ConfMinAuxOnUs = Convert.ToDouble(ini.T_ConfMinAuxOnUs);
                ConfMinRoute = Convert.ToDouble(ini.T_ConfMinRoute);
                ConfMinOnUs = Convert.ToDouble(ini.T_ConfMinOnUs);
                ConfMinAmount = Convert.ToDouble(ini.T_ConfMinAmount);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric confidence value in INI file: " + X9QualifierINI);
            }
            try
            {
                MinMicrConfidence = Convert.ToDouble(ini.T_MinMicrConfidence);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric MICR confidence value in INI file: " + X9QualifierINI);
            }

            // Manual params section
            try
            {
                FrontSkewMax = Convert.ToDouble(ini.T_FrontSkew);
                BackSkewMax = Convert.ToDouble(ini.T_BackSkew);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric skew value in INI file: " + X9QualifierINI);
            }
            // Front Corner Params
            try
            {
                FTCUpperLeftMin = Convert.ToDouble(ini.T_FTCUpperLeft);
                FTCLowerLeftMin = Convert.ToDouble(ini.T_FTCLowerLeft);
                FTCUpperRightMin = Convert.ToDouble(ini.T_FTCUpperRight);
                FTCLowerRightMin = Convert.ToDouble(ini.T_FTCLowerRight);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric front corner value in INI file: " + X9QualifierINI);
            }
            // Back Corner Params
            try
            {
                BTCUpperLeftMin = Convert.ToDouble(ini.T_BTCUpperLeft);
                BTCLowerLeftMin = Convert.ToDouble(ini.T_BTCLowerLeft);
                BTCUpperRightMin = Convert.ToDouble(ini.T_BTCUpperRight);
                BTCLowerRightMin = Convert.ToDouble(ini.T_BTCLowerRight);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric back corner value in INI file: " + X9QualifierINI);
            }
            // Spot noise params
            try
            {
                FrontSpotWidth = Convert.ToInt32(ini.T_FrontSpotWidth);
                FrontSpotHeight = Convert.ToInt32(ini.T_FrontSpotHeight);
                FrontSpotDensity = Convert.ToInt32(ini.T_FrontSpotDensity);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric front spot value in INI file: " + X9QualifierINI);
            }
            try
            {
                BackSpotWidth = Convert.ToInt32(ini.T_BackSpotWidth);
                BackSpotHeight = Convert.ToInt32(ini.T_BackSpotHeight);
                BackSpotDensity = Convert.ToInt32(ini.T_BackSpotDensity);
            }
            catch (FormatException)
            {
                throw new Exception("DataValidation TIFFTest: Non-numeric back spot value in INI file: " + X9QualifierINI);
            }

            // The cast truncates, so a configured 97.8 becomes 97.
            x9qobj.MinMicrConfidence = (int)MinMicrConfidence;
            x9qobj.WorkingDirectory = strWorkingDir;
            x9qobj.SetQACompressionSizeParams(CompMinFrontSize, CompMaxFrontSize, CompMinBackSize, CompMaxBackSize);
            x9qobj.SetQAConfidenceParams(ConfMinAuxOnUs, ConfMinRoute, ConfMinOnUs, ConfMinAmount);

            // Set Darkness test parameters
            x9qobj.SetQADarknessParams(DarkMinFront, DarkMaxFront, DarkMinBack, DarkMaxBack);
            // Argument order is min width, min height, max width, max height, then height delta
            // before width delta; it differs from the order in which the values were read.
            x9qobj.SetQADimensionParams(DimMinWidth, DimMinHeight, DimMaxWidth, DimMaxHeight,
                            DimMaxHeightDelta, DimMaxWidthDelta);
            x9qobj.SetQAPCDimensionParams(PCDimMinWidth, PCDimMinHeight, PCDimMaxWidth, PCDimMaxHeight);
            x9qobj.DepositSlipAsPCSize = (tmpDepositSlip == 1);
            // Corner order is upper-left, lower-left, upper-right, lower-right, first for the
            // front and then for the back.
            x9qobj.SetQACornerParams(FTCUpperLeftMin, FTCLowerLeftMin, FTCUpperRightMin, FTCLowerRightMin, BTCUpperLeftMin,
                                     BTCLowerLeftMin, BTCUpperRightMin, BTCLowerRightMin);
            x9qobj.SetQASkewParams(FrontSkewMax, BackSkewMax);
            x9qobj.SetQASpotParams(FrontSpotWidth, FrontSpotHeight, FrontSpotDensity, BackSpotWidth, BackSpotHeight,
                                   BackSpotDensity);

            // Only "Intel" gives byte order 1 and only "EBCDIC" gives encoding 1; any other text,
            // including an empty value, gives 2.
            if (ini.T_ByteOrder == "Intel")
            {
                intByteOrder = 1;
            }
            else
            {
                intByteOrder = 2;
            }
            if (ini.T_Encoding == "EBCDIC")
            {
                intEncoding = 1;
            }
            else
            {
                intEncoding = 2;
            }
            x9qobj.SetQATypeParams(intByteOrder, intEncoding);

            // With an empty destination the test writes no corrected file; its results go only to
            // the pick, report and analysis paths.
            x9qobj.DestinationFile = "";
            x9qobj.PickFile = strPickFile;
            x9qobj.ReportFile = strReportFile;
            x9qobj.AnalysisFile = strAnalysisFile;

            // Do the TestExchangeReady
            iRetValue = (int)x9qobj.TestExchangeReadyEx(strWorkingICLFile,
                                        intCorrectMask,
                                        intTestMask,
                                        intManualTestMask,
                                        out intSuspectCount,
                                        out updatedCsvHeaders,
                                        out intMicrPresent);

            // Accepts 156 (x9lib.NULLSCORRECTED) as well, so a file with nulls is not treated as a
            // failure here; it is recorded in nullsdetected below.
            switch (iRetValue)
            {
                case 0:     // x9lib.OPCOMPLETED
                    break;
                case 150:   // x9lib.MISSINGCR
                    break;
                case 151:   // x9lib.ENDOFINPUT
                    break;
                case 152:   // x9lib.BADHEADER
                    break;
                case 132:   // x9lib.ASSUMEFIELDSKIP
                    break;
                case 138:   // x9lib.CONTINUE_EXECUTION
                    break;
                case 156:   // x9lib.NULLSCORRECTED
                    break;
                default:
                    throw new Exception("DataValidation TIFFTest: I/O error or file format problem: Error: " +
                        iRetValue.ToString() + " File: " + strWorkingICLFile + " FileID: " + this.FileID);
            }

            if (iRetValue == 156) // x9lib.NULLSCORRECTED
            {
                nullsdetected = true;
            }

            else
            {
                nullsdetected = false;
            }

            // Set the suspect detected flag.  We may have detected suspects but the Pick file not created
            // because we are NOT in manula corections mode.  In this case, we are in conforming mode
            // and we need distinguish between Pick list not made in conforming mode, and NO PickList
            // because also no suspects made.

            // If: (Suspects and no pick file created, and a numeric return code > 0
            if ((intSuspectCount == 0) && (iRetValue > 0) && File.Exists(strPickFile))
            {
                suspectsdetected = 1;   // Track sutuff to pick file only, suspiect
            }

            // If no suspcts, and no return code other than 0, no output files
            else if ((intSuspectCount == 0) && (iRetValue == 0))
            {
                suspectsdetected = 0;   // Track sutuff to pick file only, suspiect
            }

            // We have suspects an return code from the process
            else
            {
                suspectsdetected = intSuspectCount;
            }

        }
        
        /// <summary>
        /// Adds one bit for each tag test whose INI switch is exactly "Yes". Example: ValidEOFB and
        /// CompG4 on give 1048576 + 256 = 1048832.
        /// </summary>
        private int SetTIFFTagTests()
        {
            int intTestMask = 0;
            if (ini.T_OpValidEOFB == "Yes")
            {
                intTestMask = intTestMask + TTP_NOTEOFB;
            }
            if (ini.T_OpCompG4 == "Yes")
            {
                intTestMask = intTestMask + TTP_COMPRESSIONG4;
            }
            if (ini.T_OpCompSize == "Yes")
            {
                intTestMask = intTestMask + TTP_COMPRESSEDSIZE;
            }
            if (ini.T_OpDimensions == "Yes")
            {
                intTestMask = intTestMask + TTP_DIMENSION;
            }
            if (ini.T_OpDecompression == "Yes")
            {
                intTestMask = intTestMask + TTP_DECOMPRESSION;
            }
            if (ini.T_OpDarkness == "Yes")
            {
                intTestMask = intTestMask + TTP_DARKNESS;
            }
            if (ini.T_OpMICRMismatch == "Yes")
            {
                intTestMask = intTestMask + TTP_MICRMISMATCH;
            }
            if (ini.T_OpResolution == "Yes")
            {
                intTestMask = intTestMask + TTP_RESOLUTION;
            }
            if (ini.T_OpMissingImage == "Yes")
            {
                intTestMask = intTestMask + TTP_IMAGEMISSING;
            }
            if (ini.T_OpNotTIFF == "Yes")
            {
                intTestMask = intTestMask + TTP_NOTTIFF;
            }
            if (ini.T_OpWrongDataType == "Yes")
            {
                intTestMask = intTestMask + TTP_DATATYPE;
            }
            if (ini.T_OpDataMismatch == "Yes")
            {
                intTestMask = intTestMask + TTP_MISSMATCH;
            }
            if (ini.T_OpOrientation == "Yes")
            {
                intTestMask = intTestMask + TTP_ORIENTATION;
            }
            if (ini.T_OpMultipleStrips == "Yes")
            {
                intTestMask = intTestMask + TTP_MULTISTRIP;
            }
            if (ini.T_OpX937Format == "Yes")
            {
                intTestMask = intTestMask + TTP_X937FORMAT;
            }
            if (ini.T_OpRes200dpi == "Yes")
            {
                intTestMask = intTestMask + TTP_RESOLUTION200;
            }
            if (ini.T_OpFillOrder == "Yes")
            {
                intTestMask = intTestMask + TTP_FILL;
            }
            if (ini.T_OpPhotoInterp == "Yes")
            {
                intTestMask = intTestMask + TTP_PHOTOINTERP;
            }
            if (ini.T_OpEndianDir == "Yes")
            {
                intTestMask = intTestMask + TTP_ENDIAN;
            }
            if (ini.T_OpBW == "Yes")
            {
                intTestMask = intTestMask + TTP_BW;
            }
            if (ini.T_OpMissingTags == "Yes")
            {
                intTestMask = intTestMask + TTP_TAGSMISSING;
            }
            if (ini.T_OPTIFFOptions == "Yes")
            {
                intTestMask = intTestMask + TTP_TIFFOPTIONS;
            }
            if (ini.T_OpSubFile == "Yes")
            {
                intTestMask = intTestMask + TTP_SUBFILE;
            }
            if (ini.T_OpPrivateTags == "Yes")
            {
                intTestMask = intTestMask + TTP_PRIVATETAGS;
            }
            if (ini.T_OpPrintReady == "Yes")
            {
                intTestMask = intTestMask + TTP_PRINTREADYTEST;
            }
            if (ini.T_OpBalance == "Yes")
            {
                intTestMask = intTestMask + TTP_EXCHANGENOTBALANCED;
            }
            if (ini.T_OpType == "Yes")
            {
                intTestMask = intTestMask + TTP_FILETYPE;
            }
            return intTestMask;
        }
        
    }
}
