using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Web.Services;
using System.Xml.Linq;
using ElroRia.Data;
using MelsaRia.IRDPrint;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Reports;
using MelsaRia.X9SQL.Settings;
using MelsaRia.X9SQL.Tasks;
using MelsaRia.X9SQL.Utils;
using MelsaRia.X9Lib;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// Exports an iCL file from the database using information supplied in the options (ExportOptions).
    /// </summary>
    public class X9Export
    {
        /********************************************
         * Fields (Private/Protected)
         ********************************************/
        private const int BUFFER_SIZE = 256 * 4096;

        /********************************************
         * Properties (Public)
         ********************************************/
        // data connection
        public ConnectionInfo Conn { get; set; }

        // set up logger
        private static void SetupLog(ref DBLogger log, long _FileID, string _Subject)
        {
            log.FileID = _FileID;
            log.Subject = _Subject;
            log.AuditType = EAuditType.Export;
        }

        /********************************************
         * Fields (for Properties)
         ********************************************/
        private string m_strErrorMessage = "";

        /********************************************
         * Properties (Public Read-Only) 
         ********************************************/
        public string ErrorMessage
        {
            get { return m_strErrorMessage; }
        }
        /********************************************
         * Constructor(s)
         ********************************************/
        private void Init()
        {

        }
        public X9Export()
        {
            Conn = new ConnectionInfo();
            Init();

        }
        public X9Export(string strConnection)
        {
            Conn = new ConnectionInfo(strConnection);
            Init();

        }

        #region API-Exposed members

        /// <summary>
        /// Generates an ICL file containing the return data requested as specified in the
        /// provided ExportOptions ref.  In addition this method tracks the generation in the
        /// database with eligible records returned to file and stores a copy of the ICL file.
        /// </summary>
        /// <param name="o"></param>
        public void GenerateReturnICLFile(ExportOptions o)
        {
            // The vendor path is taken before the null check below, so a null o throws
            // NullReferenceException here instead of the logged "Export options is null." message.
            if (o.ProcessVendors)
            {
                GenerateReturnICLFileByVendor(o);
                return;
            }

            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Return ICL File");
            log.AuditType = EAuditType.Export;
            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");

                // A DaysAgo of -1 keeps the StartDate/EndDate the caller supplied. Any other value
                // replaces them with the calendar window.
                if (o.DaysAgo != -1)
                {
                    o.StartDate = o.BusinessDaysAgoStartDateWithPartial;
                    o.EndDate = o.DaysAgoEndDate;
                }
                log.FileID = o.FileID;

                Benchmark bench = new Benchmark();

                o.CreateDateTime = DateTime.Now;
                o.GeneratingReturn = true;
                string dir;
                o.LoadIclFormat(log);
                dir = o.ReturnICLDestinationFolder;


                string fullname = Path.Combine(dir, o.FileNameRoot);


                string strSubject = string.Format("Generate Return {0}", o.FileNameRoot);
                // SetupLog resets FileID to -1, which overwrites the FileID assigned just above.
                // The real file id is only set in the options once the return file exists.
                SetupLog(ref log, -1, strSubject);
                log.TechyInfo = string.Format("StartDate:{0} EndDate:{1} FullName:{2} IclFormat:{3}", o.StartDate, o.EndDate, fullname, o.IclFormatName);
                log.ForceTechyInfo = true;

                List<int> nItemIDs;

                // generate the return file and save it in the import folder for traceability
                long nReturnFileID = X9Return.GenerateReturnICLFileInDB(Conn, o, log, true, out nItemIDs);

                // if we have a return file, export it
                if (nReturnFileID != -1)
                {
                    // remove duplicates
                    o.RemoveDuplicates = false;
                    // GenerateICLFile reads FileID to find the stored return file, so it has to be
                    // set before that call.
                    o.FileID = nReturnFileID;
                    
                    // create icl file
                    log.LogInformationMessage("Generating ICL File...");
                    GenerateICLFile(o);

                    // set off status
                    log.Benchmark = bench.Duration;
                    log.LogInformationMessage(string.Format("Successfully generated return ICL File. {0}", o.FileNameRoot));

                    Notification.ReturnCreated(nReturnFileID, "");
                }
                else
                {
                    log.LogInformationMessage("No items to return");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error generating return file");
            }
        }

        /// <summary>
        /// Generates an ICL file containing the return data requested as specified in the
        /// provided ExportOptions ref.  In addition this method tracks the generation in the
        /// database with eligible records returned to file and stores a copy of the ICL file.
        /// </summary>
        /// <param name="o"></param>
        public void GenerateReturnICLFileByVendor(ExportOptions o)
        {
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Return ICL File");
            log.AuditType = EAuditType.Export;

            List<int> nItemIDs = new List<int>();
            long nReturnFileID = -1;

            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");

                Benchmark bench = new Benchmark();

                o.CreateDateTime = DateTime.Now;
                o.GeneratingReturn = true;

                o.ConvertToECP = false;
                // Changes here are made directly to the caller's options object, and they stay in
                // place after the call.
                o.UseCLBusDateForFileCreationDate = false; // use the full system date..don't roll back since we'll create the file for the immediately next day

                X9Settings.ConnectionString = this.Conn.ConnectionString;

                var defaultFolder = o.ReturnICLDestinationFolder;

                foreach (var vendor in X9Settings.Vendors)
                {
                    // Per-vendor state is reset so ids from the previous vendor are never marked
                    // Returned or deleted.
                    nItemIDs.Clear();
                    nReturnFileID = -1;

                    // A vendor with no folder uses the caller's folder.
                    o.ReturnICLDestinationFolder = string.IsNullOrEmpty(vendor.Folder) ? defaultFolder : vendor.Folder;

                    o.FileNameRoot = string.Format("{0}_Return_{1}_{2}.x937", vendor.ID, o.CreateDateString, o.CreateTimeString);

                    string fullname = Path.Combine(o.ReturnICLDestinationFolder, o.FileNameRoot);

                    // set up logger ..BEFORE try block so we can log a message on error
                    string strSubject = string.Format("Generate Return {0}", fullname);
                    SetupLog(ref log, -1, strSubject);

                    o.VendorIdentifier = vendor.ID;

                    try
                    {
                        // generate the return file and save it in the import folder for traceability
                        nReturnFileID = X9Return.GenerateReturnICLFileInDB(Conn, o, log, false, out nItemIDs);

                        // if we have a return file, export it
                        if (nReturnFileID != -1)
                        {
                            // remove duplicates
                            o.RemoveDuplicates = false;
                            o.FileID = nReturnFileID;
                            log.FileID = o.FileID;

                            // The record 31 count in the generated file is checked against the
                            // number of items selected for this vendor.
                            o.CompareRecord31Counts = true;
                            o.Expected31Count = nItemIDs.Count;

                            // create icl file
                            log.LogInformationMessage(string.Format("Generating return ICL file for vendor {0}...", vendor.ID));
                            // The log is kept short and no submit notifications are sent for
                            // vendor returns.
                            GenerateICLFile(o, true, false);

                            // Items are marked Returned only after GenerateICLFile succeeds. If it
                            // throws, they keep their status and the DB file is deleted in the
                            // catch below.
                            foreach (var itemid in nItemIDs)
                            {
                                var i = new ItemUpdateInfo();
                                i.ItemIdentifier.ReturnItemID = itemid;
                                i.ItemStatus = EItemStatus.Returned;
                                X9Update.UpdateItem(Conn, i);
                            }

                            // set off status
                            log.Benchmark = bench.Duration;
                            log.LogInformationMessage(string.Format("Successfully generated return ICL File. {0}", fullname));

                            Notification.ReturnCreated(nReturnFileID, vendor.ID);
                        }
                        else
                        {
                            log.LogInformationMessage("No items to return");
                        }

                    }
                    catch (Exception ex)
                    {

                        // A "no items" message is taken as an empty run, not an error. The match
                        // is on the text and ignores case.
                        if (ex.Message.ToLower().Contains("no items"))
                        {
                            log.LogInformationMessage(string.Format("There are no items to return for vendor, {0}.", vendor.ID ));
                        }
                        else
                        { 
                            Notification.ReturnCreateError(fullname, ex);

                            try
                            {
                                log.LogErrorMessage(ex);

                                // now we need to delete the tmp file we just created since we're done
                                if (nReturnFileID > 0)
                                    X9Maintain.DeleteFile(Conn, nReturnFileID, false);

                                log.LogInformationMessage("Deleted temporary return file.");
                            }
                            catch (Exception ex3)
                            {
                                log.LogErrorMessage(ex3);;
                            }
                        }

                    }
                }

                log.LogInformationMessage("Completed return file processing.");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(string.Format("Error generating return file. {0}", ex.Message), ex.StackTrace);               
            }

        }

        /// <summary>
        /// Generates an iCL file using the info in the options.  All pertinent info should be set in the iCL file
        /// so the application on this end to call ConvertFrom937 does not need to know about any of the properties.
        /// </summary>
        /// <param name="o"></param>
        public void GenerateICLFile(ExportOptions o)
        {
            GenerateICLFile(o, false, false);
        }

        // this was to have different messages in the output log based on if this is a returns file or not
        public void GenerateICLFile(ExportOptions o, bool bLimitLog, bool submitNotifications)
        {
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate ICL File");
            log.AuditType = EAuditType.Export;


            string dbFullpath = "";
            string x937File = "";


            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");

                log.FileID = o.FileID;

                // The file is flagged as in progress here, and the finally block below always
                // clears the flag, even on failure.
                X9Update.UpdateFile(Conn, o.FileID, null, null, null, null, true);

                Benchmark bench = new Benchmark();

                string fName, fPath;
                FileHelper.GetFileInfo(o.FileID, Conn, ref log, out fName, out fPath);
                o.FileNameRoot = fName;

                // only log important stuff...for anything that is lost in translation...log it
                SetupLog(ref log, o.FileID, "Generate ICL File");
                log.TechyInfo = string.Format("FileURL:{0}", fPath);
                log.ForceTechyInfo = true;

                // check if file is fully loaded

                if (!DbFile.IsLoaded(new SqlOptions(Conn){Log = log}, o.FileID))
                {
                    throw new Exception("Cannot process because file is not completely loaded");
                }

                // An empty root is replaced with a fixed name so the export can never share a path
                // with an empty-named original.
                if (string.IsNullOrEmpty(o.FileNameRoot)) // don't write on top of original file
                    o.FileNameRoot = "GenICL";

                string exportFileName;

                if (o.RemoveDuplicates)
                    exportFileName = string.Format("DupesRemoved.{0}", o.FileNameRoot);
                else
                    exportFileName = o.FileNameRoot;

                string outputFileFolder; 

                if (o.GeneratingReturn)
                {
                    outputFileFolder = o.ReturnICLDestinationFolder;
                }
                else
                {
                    outputFileFolder = o.ExportDestinationFolder;
                }

                // ECP output overrides three formatting options on the caller's object before the
                // file is written.
                if (o.ConvertToECP)
                {
                    o.UseCLBusDateForFileCreationDate = true;
                    o.Last28sLeadSeqNumWithSpaces = true;
                    o.NBConfigLeftJustify = false;
                }


                // make sure destination folder exists
                if (!Directory.Exists(outputFileFolder))
                    throw new Exception("Folder does not exist. " + outputFileFolder);

                // make sure work folder exists
                if (!Directory.Exists(o.WorkFolder))
                    throw new Exception("Work folder does not exist. " + o.WorkFolder);

                dbFullpath = Path.Combine(outputFileFolder, exportFileName);
                // The file is built in the work folder first and moved to the destination only
                // after it succeeds, so a failed run leaves no partial file in the destination.
                x937File = Path.Combine(o.WorkFolder, exportFileName);

                log.Subject = string.Format("Generate ICL File for {0}", exportFileName);


                // generate ICL file using the requested values in the options structure
                X9File f = GenerateX937FileFromDB(o, x937File);

                log.Benchmark = bench.Duration;
                // On failure the error is logged here and then logged again by the catch below,
                // and the exception is rethrown.
                if (f.LastOperationResult == ResultCode.Success)
                {
                    // copy the file to the export or return folder if it was created                  
                    axFile.MoveFileUsingTemp(x937File, outputFileFolder, true);

                    if (!bLimitLog)
                        log.LogInformationMessage("Successfully generated ICL File");

                }
                else
                {
                    string strMsg = string.Format("Error generating ICL file. {0} {1}", f.LastOperationResult, f.ErrorMessage);
                    log.LogErrorMessage(strMsg);
                    throw new Exception(strMsg);
                }

                // Dispose is skipped on the failure path, because the throw above comes first.
                f.Dispose();


                // if convert to ECP, call ECP conversion here...
                if (o.ConvertToECP)
                {
                    ECP ecp = new ECP();
                    // The ECP and posting conversions run against the file after it has been moved
                    // into the destination folder.
                    ecp.ConvertToECP(dbFullpath, o);
                }

                if (o.ConvertToPostingFile)
                {
                    CreatePostingFile(o.FileID, o.InclearingPostingFileType, dbFullpath);
                }

                // update the ICL pipeline detail for this file with the location of this completed ICL file
                X9Update.UpdateFile(Conn, o.FileID, null, true, dbFullpath, false, null);

                if (submitNotifications)
                    Notification.ForwardSubmitted(o.FileID);
            }
            catch (Exception ex)
            {

                if (submitNotifications)
                    Notification.SubmitError(dbFullpath, ex.Message);

                log.LogErrorMessage(ex);
                // The exception is rethrown after logging, so the return, redeposit and deposit
                // callers each handle it in their own catch.
                throw;
            }
            finally
            {
                // If o is null, this line throws NullReferenceException from the finally block,
                // and that exception replaces the one from the null check.
                X9Update.UpdateFile(Conn, o.FileID, null, null, null, null, false);
            }
        }

        #region ICL file gen in detail

        #region MELSARIA v5.1.12.344: Overridden for ExportImagesTask Alterations
        /// <summary>
        /// Allow overriding in case you need information from the export task.
        /// </summary>
        /// <param name="_xTask"></param>
        /// <param name="o"></param>
        /// <returns></returns>
        public void ExtractImages(XElement _xTask, ExportOptions o)
        {
            ExportImagesTask _xExportImagesTask = new ExportImagesTask();
            _xExportImagesTask.XmlTask = _xTask;
            if (!_xExportImagesTask.IsThisTask())
                return;
            o.ExtractCashLetterDate = _xExportImagesTask.CashLetterDate;
            ExportImages objExport = new ExportImages();
            // allowing load of the base type here, because if there is nothing to extract it should just not
            // extract anything.
            objExport.ExtractImages(o);
        }
        #endregion

        #region MELSARIA v5.1.12.280: Overridden for ExportImagesTask Alterations
        /// <summary>
        /// Allow overriding in case you need information from the export task.
        /// </summary>
        /// <param name="_xTask"></param>
        /// <param name="o"></param>
        /// <returns></returns>
        public void GenerateICLFile(XElement _xTask, ExportOptions o)
        {
            DBLogger _log = new DBLogger();
            try
            {
                if (!ExportICLTask.IsThisTask(_xTask))
                    return;
                #region MELSARIA v5.1.12.344: Moved base functionality for code re-usability
                ExportICLTask _xExportICLTask = new ExportICLTask();
                _xExportICLTask.Task = _xTask;
                o.FileID = _xExportICLTask.FileID;
                // Return files skip ECP. Files that are not returns take their posting-file
                // settings from X9Settings.
                if (DbFile.IsReturnFile(DbCommon.GetOptions(), _xExportICLTask.FileID))
                {
                    o.GeneratingReturn = true;
                    o.ConvertToECP = false;
                }
                else
                {
                    o.GeneratingReturn = false;
                    o.ConvertToPostingFile = X9Settings.ExportInclearingPostingFile;
                    o.InclearingPostingFileType = X9Settings.InclearingPostingFileType;
                }
                GenerateICLFile(o);
                #endregion
            }
            catch (Exception ex)
            {
                _log.LogErrorMessage(ex);
            }
        }

        #endregion
        #endregion

        internal static ResultCode GenerateCSVFile(ExportOptions o, string xFile, List<BaseRecord> arRecords)
        {
            ResultCode rc = ResultCode.UnknownError;

            try
            {
                if (o.ConvertToCsv)
                {
                    // make sure destination folder exists
                    if (!Directory.Exists(o.CsvDestinationFolder))
                        Directory.CreateDirectory(o.CsvDestinationFolder);

                    // The CSV name is the ICL base name with a .csv extension, written into
                    // CsvDestinationFolder.
                    string strCsvFile = Path.Combine(o.CsvDestinationFolder, Path.GetFileNameWithoutExtension(xFile) + ".csv");

                    // delete a prior file left over
                    if (File.Exists(strCsvFile))
                        File.Delete(strCsvFile);

                    // create a new CSV file out of the current collection
                    FileStream osFile = new FileStream(strCsvFile, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.None, BUFFER_SIZE);
                    TextWriter txtWriter = new StreamWriter(osFile);

                    // write the records to the output file
                    foreach (BaseRecord i in arRecords)
                    {
                        bool bFirstField = true;
                        StringBuilder strLine = new StringBuilder();

                        for (int nCurrField = 0; nCurrField < i.FieldCount; nCurrField++)
                        {
                            X9SQLField fldCurrent = i.InternalFields[nCurrField];
                            string strData = i.FieldData[nCurrField];

                            // skip all of the fields that are not X9.37 fields
                            if (!fldCurrent.IsX937Field)
                                continue;

                            // write a field seperator except for the first field
                            if (!bFirstField)
                                strLine.Append(",");

                            // write out the data                            
                            strLine.Append("\"" + fldCurrent.ToString(o, strData) + "\"");

                            bFirstField = false;
                        }

                        // write to file
                        txtWriter.WriteLine(strLine.ToString());

                    }

                    // close the file
                    txtWriter.Close();
                    osFile.Close();

                }

                // When ConvertToCsv is false, nothing is written and Success is still returned.
                rc = ResultCode.Success;
            }
            catch (Exception)
            {
            }

            return rc;
        }

        internal static ResultCode GenerateX937File(ExportOptions o, string strOutputFile, List<BaseRecord> arRecords)
        {
            Encoding codec;
            MyBinaryWriter oWriter = null;

            // open ICL file for writing...open as a filestream first to preallocate disk space
            FileStream osx937File = new FileStream(strOutputFile, FileMode.Create, FileAccess.Write, FileShare.None, BUFFER_SIZE);

            if (o.FileEncodingType == FileEncodingType.EBCDIC)
                codec = new EBCDICEncoding();
            else
                codec = new ASCIIEncoding();


            // initialize the writer based on the byte writing options
            if (o.ByteOrderType == default(ByteOrderType))
                oWriter = new BigEndianWriter(osx937File, codec);
            else
                oWriter = new LittleEndianWriter(osx937File, codec);


            // write the records to the output file
            foreach (BaseRecord ir in arRecords)
            {
                // variable length records need to be handled differently
                if (ir.IsVariableLengthRecord())
                {
                    // output variable length records differently based on type
                    switch (ir.Type)
                    {
                        case X937RecordType.X937Record27:
                            X937Record27 r27 = (X937Record27)ir;
                            r27.Write(oWriter, o);
                            break;
                        case X937RecordType.X937Record34:
                            X937Record34 r34 = (X937Record34)ir;
                            r34.Write(oWriter, o);
                            break;
                        case X937RecordType.X937Record52:
                            X937Record52 r52 = (X937Record52)ir;
                            r52.Write(oWriter, o);
                            break;
                    }
                    // skip to the next record since writing is done above
                    continue;
                }

                // write everything else otherwise
                ir.Write(oWriter, o);
            }

            // flush and close both file streams before exit
            if (oWriter != null)
            {
                // Closing the writer flushes its data. The FileStream is then closed separately.
                oWriter.Close(); // underlying stream will also flush
                oWriter = null;
            }

            // close filestream if it didn't get closed above
            if (osx937File != null)
            {
                osx937File.Close();
                osx937File = null;
            }

            return ResultCode.Success;
        }

        /// <summary>
        /// This function allows the retrieval of an X937 file from the database and returns the open structure for
        /// processing by calling code.  If this routine is called, it is the responsibility of the calling code to
        /// dispose of all records in the collection by calling X9File.Dispose() to prevent resources from getting
        /// underutilized.
        /// </summary>
        /// <param name="o"></param>
        /// <param name="nFileID"></param>
        /// <param name="bRetrieveVariableLengthData"></param>
        /// <param name="bRemoveDuplicates"></param>
        /// <returns></returns>
        public X9File RetrieveX937FileFromDB(ExportOptions o, long nFileID, bool bRetrieveVariableLengthData, bool bRemoveDuplicates)
        {
            X9Settings.CheckAuthorization();
            X9File xNewFile = new X9File(this.Conn);
            // The caller owns the returned X9File and must Dispose it. The nulls leave the extra
            // retrieval filters unset.
            xNewFile.LastOperationResult = xNewFile.RetrieveX937FileFromDB(o, nFileID, null, null, null, bRetrieveVariableLengthData, bRemoveDuplicates);
            return xNewFile;
        }

        /// <summary>
        /// This function takes the records in the database based on the specified options
        /// EPredicateType.Other and WorkType.Export, encode as an X9.37(2.5) file, and
        /// export to a file.  It also makes updates for records that have exported.  Strict
        /// mode is used on all ResultCode checks.  All exceptions are caught and the most current
        /// ResultCode is returned if one of the lower-level functions has a bad ResultCode.
        /// </summary>
        /// <param name="o"></param>
        /// <param name="strOutputFileName"></param>
        /// <returns></returns>
        public X9File GenerateX937FileFromDB(ExportOptions o, string strOutputFileName)
        {
            X9Settings.CheckAuthorization();
            X9File xNewFile = new X9File();

            // convert the export options into an X9File object with all of the attributes for formatting set
            xNewFile = new X9File(this.Conn);
            xNewFile.FileID = o.FileID;
            xNewFile.LastOperationResult = xNewFile.GenerateX937FileFromDB(o, strOutputFileName);

            return xNewFile;
        }

        /// <summary>
        /// Exports item payment duplicates to the filename specified.
        /// </summary>
        /// <param name="strFullPath"></param>
        /// <param name="nFileID"></param>
        public void ExportItemDuplicates(string strFullPath, long nFileID)
        {
            ExportDuplicates eod = new ExportDuplicates();
            eod.DBConnection = Conn.ConnectionString;
            eod.Export(strFullPath, nFileID);
        }

        /// <summary>
        /// Generates a redeposit ICL file containing the data requested as specified in the
        /// provided ExportOptions ref based on the system settings. In addition this method 
        /// tracks the generation in the database with eligible records returned to file and stores 
        /// a copy of the ICL file.  The options object should contain the values for the business
        /// days ago start date and the days ago today date.
        /// </summary>
        /// <param name="oIn">the parameter values for ExportOptions must contain the values specified via the business calendar</param>
        public void GenerateRedepositFile(ExportOptions oIn)
        {
            // we only want to generate a redeposit file if there are any REDEPOSIT pipelines affected
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Redeposit File");
            log.AuditType = EAuditType.Export;

            try
            {
                if (oIn == null)
                    throw new Exception("Export options is null.");

                var conn = new ConnectionInfo(X9Settings.ConnectionString);

                Benchmark bench = new Benchmark();

                // Changes are made on a copy, and the caller's oIn is only read for the
                // business-day check below.
                ExportOptions o = new ExportOptions(oIn);

                o.CreateDateTime = DateTime.Now;
                // GeneratingReturn is set to true so that GenerateICLFile writes the redeposit
                // file to ReturnICLDestinationFolder.
                o.GeneratingReturn = true;

                o.ConvertToECP = false;
                o.UseCLBusDateForFileCreationDate = false; // use the full system date..don't roll back since we'll create the file for the immediately next day


                // The file name has a time part down to the second, so two runs within the same
                // second produce the same name.
                o.FileNameRoot = string.Format("DALSANO_REDEPOSIT_{0}.{1}.DAT", o.CreateDateString, o.CreateDateTime.ToString("HH.mm.ss"));
                o.CompletedFolder = "";

                string fullname = Path.Combine(o.WorkFolder, o.FileNameRoot);

                string strSubject = string.Format("Generate Redeposit {0}", o.FileNameRoot);
                SetupLog(ref log, -1, strSubject);
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("For waiting items added to the redeposit queue from {0} and {1}.", o.BusinessDaysAgoStartDateWithPartial, o.DaysAgoEndDate);

                int itemCount;
                decimal amount;

                // generate the redeposit file and save it in the import folder for traceability
                long nRedepositFileID = X9Redeposits.GenerateRedepositICLFileInDB(conn, o, log, true, out itemCount, out amount);

                // if we have a redeposit file, export it
                if (nRedepositFileID != -1)
                {
                    // remove duplicates
                    o.RemoveDuplicates = false;
                    o.FileID = nRedepositFileID;
                    o.ConvertToCsv = false;
                    o.ConvertToECP = false;

                    // create icl file
                    log.LogInformationMessage("Generating Redeposit ICL File...");
                    GenerateICLFile(o);

                    // set off status
                    log.Benchmark = bench.Duration;
                    log.LogInformationMessage(string.Format("Successfully generated redeposit ICL File with {0} item(s) for the amount of {1:C}.",
                        itemCount, amount));

                    Notification.Success(nRedepositFileID, "Redeposit File Created", log.LastMessage);
                }
                else if (X9Calendar.IsBusinessDay(oIn.DaysAgoEndDate))
                {
                    log.LogInformationMessage("There were no items waiting for redeposit. The redeposit file was not created.");
                    Notification.Success("No Items for Redeposit File", log.LastMessage, null);
                }
                else
                {
                    log.LogInformationMessage("There were no items waiting for redeposit. The redeposit file was not created. Not a business day so no need for an email notification.");
                }

            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error generating redposit file.");
                Notification.Error(ex, log.Subject, log.LastMessage);
            }
        }

        public void GenerateCanadianDepositFiles(ExportOptions options)
        {
            options.ItemCategory = X9Categories.USDollar;
            GenerateDepositFile(options);
                        

            // USD is generated first and then CAD on the same options object, so ItemCategory is
            // left as CanadianDollar afterward. A failure in one run is caught inside
            // GenerateDepositFile and does not stop the other.
            options.ItemCategory = X9Categories.CanadianDollar;
            GenerateDepositFile(options);                   
        }


        /// <summary>
        /// Generates a deposit ICL file containing the data requested as specified in the
        /// provided ExportOptions ref based on the system settings. In addition this method 
        /// tracks the generation in the database with eligible records returned to file and stores 
        /// a copy of the ICL file.  The options object should contain the values for the business
        /// days ago start date and the days ago today date.
        /// </summary>
        /// <param name="exportOptions">the parameter values for ExportOptions must contain the values specified via the business calendar</param>
        public void GenerateDepositFile(ExportOptions exportOptions)
        {
            // we only want to generate a deposit file if there are any DEPOSIT pipelines affected
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Deposit Files");
            log.AuditType = EAuditType.Export;

            try
            {
                if (exportOptions == null)
                    throw new Exception("Export options is null.");

                var conn = new ConnectionInfo(X9Settings.ConnectionString);

                Benchmark bench = new Benchmark();

                // All changes below go to a copy, so GenerateCanadianDepositFiles can call this
                // method twice with the same options object and only a different ItemCategory.
                ExportOptions o = new ExportOptions(exportOptions);

                o.CreateDateTime = DateTime.Now;
                o.GeneratingReturn = false;

                o.ConvertToECP = false;
                o.UseCLBusDateForFileCreationDate = false; // use the full system date..don't roll back since we'll create the file for the immediately next day


                o.FileNameRoot = string.Format("RPC_DEPOSIT_{0}_{1}.DAT", o.CreateDateString, o.CreateDateTime.ToString("HH.mm.ss"));
                o.CompletedFolder = "";

                string log_subject = Path.GetFileNameWithoutExtension(o.FileNameRoot);

                SetupLog(ref log, -1, log_subject);
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("For waiting items added to the deposit queue from {0} and {1}.", o.BusinessDaysAgoStartDateWithPartial, o.DaysAgoEndDate);

                int itemCount;
                decimal amount;

                // generate the deposit file and save it in the import folder for traceability
                long file_id = X9Deposits.GenerateDepositICLFileInDB(conn, o, log, out itemCount, out amount);

                // if we have a deposit file, export it
                if (file_id != -1)
                {
                    // remove duplicates
                    o.RemoveDuplicates = false;
                    o.FileID = file_id;
                    o.ConvertToCsv = false;
                    o.ConvertToECP = false;
                    o.ConvertToPostingFile = false;

                    // create icl file
                    log.LogInformationMessage("Generating Deposit ICL File...");
                    GenerateICLFile(o);

                    // move icl file to the work stage to do any other processing necessary to it before finally moving it 
                    // to the destination folder
                    var dest_file = Path.Combine(o.ExportDestinationFolder, o.FileNameRoot);
                    var work_file = Path.Combine(o.WorkFolder, o.FileNameRoot);
                    // GenerateICLFile always writes its result to ExportDestinationFolder when
                    // GeneratingReturn is false. The file is moved back into the work folder so
                    // the Wells conversion can edit it in place. If the format is not Wells, the
                    // file stays in the destination folder.

                    // Wells Fargo deposit file
                    if (X9Settings.DepositFileFormat == EFileFormatType.Wells)
                    {
                        File.Move(dest_file, work_file);
                        var result = CreateWellsFileFromIcl(work_file, o);
                        if (result != X9Lib.X9Result.Success)
                            throw new Exception(string.Format("Error {0} creating Wells file", result));
                    }

                    // set off status
                    log.Benchmark = bench.Duration;
                    log.LogInformationMessage(string.Format("Successfully generated deposit ICL File with {0} item(s) for the amount of {1:C}.",
                        itemCount, amount));

                    Notification.Success(file_id, "Deposit File Created", log.LastMessage);
                }
                else if (X9Calendar.IsBusinessDay(exportOptions.DaysAgoEndDate))
                {
                    log.LogInformationMessage("There were no items waiting for deposit. The deposit file was not created.");
                    Notification.Success("No Items for Deposit File", log.LastMessage, null);
                }
                else
                {
                    log.LogInformationMessage("There were no items waiting for deposit. The deposit file was not created. Not a business day so no need for an email notification.");
                }

            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error generating deposit file.");
                Notification.Error(ex, log.Subject, log.LastMessage);
            }
        }


        /// <summary>
        /// Converts the icl into a canadian version of an icl file which contains
        /// reversed records for rejections.  The aptly named "credit images" are added
        /// so that payees are not charged when debits are reversed.
        /// </summary>
        private void GenerateCanadianFormatIcl(string fromFile, ExportOptions exportOptions)
        {
            if (!File.Exists(fromFile))
                throw new ArgumentException(string.Format("File {0} does not exist.  Cannot convert deposit file to canadian format Icl.", fromFile), "fromFile");


            DBLogger log = new DBLogger(string.Format("Generate Canadian Format Icl for file {0}", fromFile));
            log.AuditType = EAuditType.Export;

            try
            {
                string timestamp = DateTime.Now.ToString("yyyyMMddHHmmss");
                string creatorDate = DateTime.Now.ToString("yyyyMMdd");
                string creatorTime = DateTime.Now.ToString("HHmm");

                // create X9Lib
                X9Lib.X9Lib x9Lib = new X9Lib.X9Lib();
                x9Lib.WorkingDirectory = string.Format(@"{0}\{1}", exportOptions.WorkFolder, "x9LibWork1");
                x9Lib.DestinationFile = string.Format(@"{0}\{1}.937", x9Lib.WorkingDirectory, Path.GetFileNameWithoutExtension(fromFile));
                x9Lib.CreatorDate = creatorDate;


                // set other values in the 01 record
                x9Lib.SetField(fromFile, 0, 0, 0, 1, 7, 1, creatorTime);

                // The bank-specific 01 record edits depend on CanadianVersion; any value other
                // than "BMO" or "RBC" leaves these fields unchanged.
                if (exportOptions.CanadianVersion == "BMO")
                {
                    x9Lib.SetField(fromFile, 0, 0, 0, 1, 9, 1, exportOptions.DestinationName);
                    x9Lib.SetField(fromFile, 0, 0, 0, 1, 10, 1, exportOptions.OriginName);
                    x9Lib.SetField(fromFile, 0, 0, 0, 1, 14, 1, string.Empty);
                }
                else if (exportOptions.CanadianVersion == "RBC")
                {
                    x9Lib.SetField(fromFile, 0, 0, 0, 1, 9, 1, string.Empty);
                    x9Lib.SetField(fromFile, 0, 0, 0, 1, 10, 1, string.Empty);
                }

                // set some values in the 10 record
                x9Lib.SetAllFields(fromFile, 10, 7, creatorTime);

                // convert the file from ebcdic to ascii and perform the front/back 54 substitution
                string badSeq;
                int badRecNum;
                // The first pass converts to ASCII and removes the records listed in
                // DepositFileRemoveRecords. It writes to the x9LibWork1 destination, which is then
                // moved up into the work folder as modifiedFile.
                X9Lib.X9Result result = x9Lib.ConvertFrom937Ex(fromFile, X9Lib.X9CharType.Ascii, X9Lib.X9ByteOrder.LittleEndian, X9Lib.X9ByteOrder.BigEndian, false, false, exportOptions.DepositFileRemoveRecords, out badSeq, out badRecNum);
                if (IsX9LibError(result, false))
                {
                    string errorMsg = string.Format("X9Lib ConvertFrom937Ex for file {0} deleting 54 records failed with error code: {1}", fromFile, result);
                    log.LogErrorMessage(errorMsg);
                    throw new Exception(errorMsg);
                }

                // move the temp working file to the modified output file
                var modifiedFile = string.Format(@"{0}\{1}.937", exportOptions.WorkFolder, Path.GetFileNameWithoutExtension(x9Lib.DestinationFile));

                // Any leftover file from an earlier run is deleted first, because File.Move throws
                // when the target already exists.
                if (File.Exists(modifiedFile))
                    File.Delete(modifiedFile);

                File.Move(x9Lib.DestinationFile, modifiedFile);

                // create the return file
                x9Lib.WorkingDirectory = string.Format(@"{0}\{1}", exportOptions.WorkFolder, "x9LibWork2");
                string returnedFile = string.Format(@"{0}\{1}.937", x9Lib.WorkingDirectory, Path.GetFileNameWithoutExtension(fromFile));
                x9Lib.DestinationFile = returnedFile;                

                // copy the needed tif images to the work directory to update the record 61s
                try
                {
                    // CodeBase is a file URI, and Substring(6) drops its leading "file:/" to leave
                    // a local path. The credit images front61.tif and back61.tif are expected to
                    // sit next to the executing assembly.
                    var currentDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase).Substring(6);
                    File.Copy(Path.Combine(currentDir, "front61.tif"), string.Format(@"{0}\{1}", x9Lib.WorkingDirectory, "front61.tif"), true);
                    File.Copy(Path.Combine(currentDir, "back61.tif"), string.Format(@"{0}\{1}", x9Lib.WorkingDirectory, "back61.tif"), true);
                }
                catch (Exception fileEx)
                {
                    // A failed copy is only a warning and processing continues, so the later
                    // conversion runs with UpdateCreditImage set even when the images are not in
                    // the working folder.
                    log.LogWarningMessage(string.Format("Cannot copy the front61.tif and back61.tif credit images from the executing assembly folder to the working folder.  Error: {0}", fileEx.Message));
                }

                // set routing/account numbers
                x9Lib.DepositorRouting = exportOptions.CreditRouting;
                x9Lib.DepositorName = exportOptions.CreditCustomer;
                if (exportOptions.ItemCategory == X9Categories.CanadianDollar)
                {
                    x9Lib.AccountNumber = exportOptions.CreditAccountCad;
                }
                else
                {
                    x9Lib.AccountNumber = exportOptions.CreditAccount;
                }
                x9Lib.Add28ForCredit = true;
                x9Lib.Add26ForCredit = true;
                x9Lib.UpdateCreditImage = true; // front61.tif will contain routing and back61.tif will contain front item brief image

                // set the standard level and clear item fields since we're creating credit records for them
                x9Lib.SetField(modifiedFile, 0, 0, 0, 1, 2, 1, "30");
                x9Lib.SetAllFields(modifiedFile, 25, 10, string.Empty);
                x9Lib.SetAllFields(modifiedFile, 25, 11, string.Empty);
                x9Lib.SetAllFields(modifiedFile, 25, 12, "U");
                
                if (exportOptions.CanadianVersion == "RBC")
                {
                    x9Lib.SetField(modifiedFile, 0, 0, 0, 1, 11, 1, string.Empty);
                    x9Lib.SetField(modifiedFile, 0, 0, 0, 1, 14, 1, string.Empty);
                    x9Lib.SetAllFields(modifiedFile, 20, 10, string.Empty);
                    x9Lib.SetAllFields(modifiedFile, 25, 9, string.Empty);
                }
                else if (exportOptions.CanadianVersion == "BMO")
                {
                    x9Lib.SetAllFields(modifiedFile, 25, 9, "G"); //hardcoded to 'G' to match source from BMO
                    x9Lib.SetAllFields(modifiedFile, 26, 10, "2"); //hardcoded to '2' to match source from BMO
                    x9Lib.IncludeMicrOnCreditImage = true;
                    x9Lib.CreditImageTotalScheme = X9Lib.X9TotalingScheme.Man_Auto; //hardcoded to 'Man_Auto' to match source from BMO
                    x9Lib.CreditAmountTotalScheme = X9Lib.X9TotalingScheme.Auto_Man; //hardcoded to 'Auto_Man' to match source from BMO
                    x9Lib.CreditItemTotalScheme = X9Lib.X9TotalingScheme.Man_Auto; //hardcoded to 'Man_Auto' to match source from BMO
                }
                // Field 4 of every record 70 is cleared for both Canadian versions.
                x9Lib.SetAllFields(modifiedFile, 70, 4, string.Empty);

                // set s the File Mode so we know if it is production or test data
                x9Lib.SetField(modifiedFile, 0, 0, 0, 1, 3, 1, exportOptions.IsTestFile ? "T" : "P");

                // clear the checksum (we don't export one currently and the plan is to use the value exported for the returning bank so clear it here
                x9Lib.SetAllFields(modifiedFile, 10, 13, string.Empty);

                // create a sequence number
                int sequence = new Random().Next(1, 9999);
                // Slashes and dashes are removed so that only the account digits go into the
                // sequence number.
                var account = x9Lib.AccountNumber.Replace("/", "").Replace("-", ""); // remove any separators (canada)

                // The sequence is the account digits, then "00", then a four digit random number
                // padded with zeros. For example, account "12-345/6" and sequence 42 give
                // "123456000042".
                string sequenceNum = string.Format("{0}00{1}", account, sequence.ToString().PadLeft(4, '0'));

                // trim the leading values if they are above the max length
                if (sequenceNum.Length > 15)
                    sequenceNum = sequenceNum.Substring(sequenceNum.Length - 15);


                x9Lib.SequenceNumber = sequenceNum;

                x9Lib.VersionDestRecord61 = exportOptions.DepositFileDestinationFormat;

                // This second conversion runs after every SetField/SetAllFields call on
                // modifiedFile, so the credit records and destination format are built from the
                // already edited file; the inline note says the date has to be converted last.
                result = x9Lib.ConvertFrom937Ex(modifiedFile, X9Lib.X9CharType.Ascii, X9Lib.X9ByteOrder.LittleEndian, X9Lib.X9ByteOrder.BigEndian, false, false, "", out badSeq, out badRecNum);  // need to convert date last, following fields get mangled
                if (IsX9LibError(result, false))
                {
                    string errorMsg = string.Format("Format Icl for file {0} to destination format {1} failed with error code: {2}", fromFile, exportOptions.DepositFileDestinationFormat, result);
                    log.LogErrorMessage(errorMsg);
                    throw new Exception(errorMsg);
                }


                // finish the 28 and 26 records
                x9Lib.SetAllFields(returnedFile, 26, 6, String.Empty); // ConsolidationKey is a blank for the 26
                x9Lib.SetAllFields(returnedFile, 28, 6, "N"); // ReturnLocationInd is an "N" for the 28 for "New"
                x9Lib.SetAllFields(returnedFile, 28, 3, exportOptions.CreditRouting); // RoutingNumber
                x9Lib.SetAllFields(returnedFile, 52, 14, "0000"); // IdRecVendorAddDataLength
                x9Lib.SetAllFields(returnedFile, 52, 4, ""); // VendorDateOfDeposit 
                x9Lib.SetAllFields(returnedFile, 52, 3, creatorDate); // GmtCreateDate and is a date in "today" format
                x9Lib.SetAllFields(returnedFile, 28, 4, creatorDate); // PayMaintenanceDate
                // Balancing comes after all the 26/28/52 field edits so that the control totals
                // match the final record contents.
                x9Lib.Balance(returnedFile);

                // get record counts
                int itemsInFile;
                int cashLettersInFile;
                int records;
                long totalAmount;
                result = x9Lib.GetItemsInFile(returnedFile, out itemsInFile, out cashLettersInFile, out records, out totalAmount);
                // Passing true lets a record 61 traits mismatch through when counting items.
                if (IsX9LibError(result, true))
                {
                    string errorMsg = string.Format("Format Icl GetItemsInFile for file {0} failed with error code: {1}", fromFile, result);
                    log.LogErrorMessage(errorMsg);
                    throw new Exception(errorMsg);
                }

                // move the working result to the destination folder
                File.Move(returnedFile, Path.Combine(exportOptions.ExportDestinationFolder, Path.GetFileName(returnedFile)));

                // The total amount comes back in cents, so it is divided by 100 for display. For
                // example, 123456 is shown as $1,234.56.
                string msg = string.Format("Format ICL file result: Items: {0}, Cash letters: {1}, Records: {2}, Amount: {3:C2} ", itemsInFile, cashLettersInFile, records, totalAmount / 100m);
                log.LogInformationMessage(msg);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
                throw;
            }
        }


        /// <summary>
        /// Handles the X9Lib result by throwing an exception if the result
        /// is not a success.
        /// </summary>
        private void HandleResult(X9Lib.X9Result result, string errorMsg, string successMsg = "", string techy = "")
        {
            var log = new DBLogger();
            log.Subject = "ICL";
            log.TechyInfo = techy;

            if (result != X9Lib.X9Result.Success)
            {
                var msg = string.Format("{0} ({1})", errorMsg, result);
                log.LogTechyMessage(msg);
                throw new Exception(msg);

            }

            if (!string.IsNullOrEmpty(successMsg))
                log.LogTechyMessage(successMsg);
        }

        /// <summary>
        /// Creates a Wells file from the icl
        /// </summary>
        private X9Lib.X9Result CreateWellsFileFromIcl(string fromFile, ExportOptions exportOptions)
        {
            var log = new DBLogger("Deposit File");
            var result = X9Lib.X9Result.Success;

            try
            {
                var folder = exportOptions.ExportDestinationFolder;
                var work = exportOptions.WorkFolder;
                var routing = "100100009";
                var client = "MelsaRia";
                // The bundle id is "2", then month and day, then "001". For example, on March 7 it
                // is "20307001".
                string bundle = string.Format("2{0}001", DateTime.Now.ToString("MMdd")); // 0101 on 1st of the year
                var unique = Guid.NewGuid().ToString();

                // can directly convert the icl to an ansi file
                var x937Work = work;

                // create a temp folder for the intermediate icl file
                var work2 = Path.Combine(work, unique + "_2");
                // The folder name uses a fresh GUID so runs running at the same time cannot share
                // intermediate files.
                Directory.CreateDirectory(work2);

                // update the icl to make it conform
                X9Lib.IX9Lib x9 = new X9Lib.X9Lib();
                x9.WorkingDirectory = x937Work;

                var icl = fromFile;
                // The ICL at fromFile is edited in place, so these field changes remain in the
                // work file even if a later step fails.
                result = x9.SetField(icl, 0, 0, 0, 1, 4, 0, "121000248"); // routing
                // HandleResult throws on any non-success result. That skips the remaining edits,
                // and the outer catch turns it into DataProcessingError.
                HandleResult(result, string.Format("Unable to set R01F4 with {0}", "121000248")); // routing

                result = x9.SetField(icl, 0, 0, 0, 1, 9, 0, "Wells Fargo Bank"); // financial inst name
                HandleResult(result, string.Format("Unable to set R01F9 with {0}", "Wells Fargo Bank"));

                result = x9.SetField(icl, 0, 0, 0, 1, 14, 0, " "); // clear out physical reference code
                HandleResult(result, "Unable to blank R01F14");


                result = x9.SetField(icl, 0, 0, 0, 1, 10, 0, client); // recipient name
                HandleResult(result, string.Format("Unable to set R01F10 with {0}", client));

                result = x9.SetField(icl, 1, 0, 0, 10, 3, 0, "121000248"); // change id of R10F3 to Wells routing
                HandleResult(result, string.Format("Unable to set R10F3 with {0}", "121000248")); // routing

                result = x9.SetField(icl, 1, 0, 0, 10, 10, 1, bundle); // change id of R10F10 to Wells bundle
                HandleResult(result, string.Format("Unable to set R10F10 with {0}", bundle));

                result = x9.SetAllFields(icl, 20, 3, "121000248"); // change R20F03 routing
                HandleResult(result, string.Format("Unable to set R20F3 with {0}", "121000248")); // routing

                result = x9.SetAllFields(icl, 25, 10, " "); // blank out and set to 'blank' for below
                HandleResult(result, "Unable to blank out R25F10");

                result = x9.SetAllFields(icl, 25, 11, " "); // blank out and set to 'blank' for below
                HandleResult(result, "Unable to blank out R25F11");

                result = x9.SetAllFields(icl, 50, 2, "1"); // debit/credit instrument
                HandleResult(result, "Unable to set R50F02 to 1");

                // The 16 spaces blank the whole routing and check digit field of every record 52.
                result = x9.SetAllFields(icl, 52, 8, new string(' ', 16)); // remove routing+checkdigit
                HandleResult(result, "Unable to blank out R52F08");

                // The twelve spaces blank field 4 of every record 70.
                result = x9.SetAllFields(icl, 70, 4, "            "); // put 12 spaces
                HandleResult(result, "Unable to blank out R70F04");

                // create the wells file
                X9Lib.IX9Lib x9Wells = new X9Lib.X9Lib();
                x9Wells.WorkingDirectory = work2;
                x9Wells.VersionDestRecord61 = 25;
                x9Wells.AccountNumber = routing;

                // Default char type and byte orders are passed here, and the output lands in work2
                // with a .936 extension that fileAdjust below relies on.
                result = x9Wells.ConvertFrom937(icl, default(X9Lib.X9CharType), default(X9Lib.X9ByteOrder), default(X9Lib.X9ByteOrder), false, false); // wells file
                HandleResult(result, "Error converting to to wells 936 file");

                var fileAdjust = Path.Combine(work2, Path.GetFileNameWithoutExtension(fromFile) + ".936");


                try
                {
                    log.TechyInfo = folder;

                    // This result was already checked by HandleResult above, so only the success
                    // branch can run here.
                    if (result == X9Lib.X9Result.Success)
                    {
                        axFile.CopyFile(fileAdjust, folder);
                        log.LogInformationMessage("Successfully created " + Path.GetFileName(fileAdjust));
                    }
                    else
                    {
                        log.LogErrorMessage("Error creating deposit file " + Path.GetFileName(fileAdjust));
                    }
                }
                catch (Exception ex)
                {
                    result = X9Lib.X9Result.DataProcessingError;
                    // HandleResult always throws for DataProcessingError. The exception reaches
                    // the outer catch, which logs it and returns the error.
                    HandleResult(result, string.Format("Error copying {0} to {1}. {2}", fileAdjust, folder, ex.Message));
                }


            }
            catch (Exception ex)
            {
                result = X9Lib.X9Result.DataProcessingError;
                log.LogErrorMessage(ex, "Error in deposit file.");
            }

            // Errors are never thrown out of this method. The caller has to check the returned
            // result.
            return result;
        }


        /// <summary>
        /// Generates a LettersGeneratedReport file based on various parameters.
        /// The options object should contain the values for the business
        /// days ago start date and the days ago end date.
        /// </summary>
        /// <param name="o">the parameters specified via the business calendar</param>
        public void GenerateLetterGenReport(ExportOptions o)
        {
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Letter Gen Report");
            log.AuditType = EAuditType.Export;

            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");


                // This value is not used later in the method.
                DateTime dtNowAdjustToLast = o.NowDaysAgo;
                // get the specified start, end date and generate the report

                o.StartDate = o.CalendarDaysAgoStartDate;
                o.EndDate = o.DaysAgoEndDate;

                LettersGeneratedReport g = new LettersGeneratedReport();

                g.GenerateReportWithLogging(o);


            }
            catch (Exception ex)
            {
                log.LogErrorMessage(string.Format("Error generating letters generated report. {0}", ex.Message), ex.StackTrace);
                Notification.Error(ex);
            }
        }


        /// <summary>
        /// Generates the reports based on various parameters.
        /// The options object should contain the values for the business
        /// days ago start date and the days ago end date.
        /// </summary>
        /// <param name="o">must contain startDateDaysAgo and endDate for specificity</param>
        /// <param name="bLetterGenReport">setting to generate letter generation report</param>
        public void GenerateReports(ExportOptions o, bool bLetterGenReport)
        {
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Reports");
            log.AuditType = EAuditType.Export;

            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");

                // NowDaysAgo is taken once up front, before StartDate/EndDate are reassigned, and
                // it decides the month-end test.
                DateTime dtNowAdjustToLast = o.NowDaysAgo; // if var DaysAgo=1 and was run on a saturday, sunday, or holiday dtNow goes back to Friday. 12:59:59.9

                // get the specified start, end date and generate the report

                o.StartDate = o.CalendarDaysAgoStartDate;
                o.EndDate = o.DaysAgoEndDate;



                DalsanoSystemLogReport rs = new DalsanoSystemLogReport();
                rs.GenerateReportWithLogging(o);

                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                {
                    // Month-end reports run only when the adjusted "now" falls on the last
                    // calendar day of its month. In that case the range covers the whole month,
                    // from the 1st to 23:59:59 on the last day.
                    DateTime dtLastDayOfMonth = new DateTime(dtNowAdjustToLast.Year, dtNowAdjustToLast.Month, DateTime.DaysInMonth(dtNowAdjustToLast.Year, dtNowAdjustToLast.Month), 23, 59, 59);

                    if (dtLastDayOfMonth.AtMidnight() == dtNowAdjustToLast.AtMidnight())
                    {
                        o.StartDate = new DateTime(dtNowAdjustToLast.Year, dtNowAdjustToLast.Month, 1);
                        o.EndDate = dtLastDayOfMonth;

                        log.LogInformationMessage("Generating monthly reports for " + dtLastDayOfMonth.AtMidnight().ToString("MMMM yyyy"));

                        new ItemsWorkedByEmployeeAndSummaryMonthlyReport().GenerateReportWithLogging(o);
                    }
                    else
                    {
                        log.LogInformationMessage(string.Format("{0} monthly reports will be generated on {1}.", dtLastDayOfMonth.ToString("MMMM"), dtLastDayOfMonth.ToString("MM-dd-yyyy")));
                    }
                }

                if (X9Calendar.IsBusinessDay(o.NowDaysAgo)) // ok.  because we always go back to the last day whether it's a business day or not.
                {
                    // Daily reports use a business-day window instead of the calendar window used
                    // for the system log report above.
                    o.StartDate = o.BusinessDaysAgoStartDate;

                    log.LogInformationMessage(string.Format("Generating daily reports with activity from {0} to {1}.",
                        o.StartDate.Value.ToString(), o.DaysAgoEndDate.ToString()));

                    if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                    {
                        new ImageCashLetterReport().GenerateReportWithLogging(o);

                        new ItemsWorkedByBusinessUnitAndSummaryReport().GenerateReportWithLogging(o);

                        new ItemsNotWorkedByBusinessUnitAndSummaryReport().GenerateReportWithLogging(o);

                        new ItemsWorkedByEmployeeAndSummaryDailyReport().GenerateReportWithLogging(o);

                        new DalsanoReturnsReport().GenerateReportWithLogging(o);

                        new SecurityCacsReport().GenerateReportWithLogging(o);

                        new CollectionsReturnedItemsReport().GenerateReportWithLogging(o);

                        new DailyFinalDispositionReport().GenerateReportWithLogging(o);

                        new FraudLostSavingsReport().GenerateReportWithLogging(o);

                        new LateReturnsReport().GenerateReportWithLogging(o);

                        

                        if (bLetterGenReport)
                            new LettersGeneratedReport().GenerateReportWithLogging(o);



                        // This changes the caller's ExportDestinationFolder, so the first-return
                        // report, and any later use of o, writes to the returns CSV folder.
                        o.ExportDestinationFolder = X9Settings.ReturnsCSVFolder; // same as returns export folder
                        new DalsanoFirstReturnReport().GenerateReportWithLogging(o);

                        
                    }
                    else
                    {
                        FileSummaryReport f = new FileSummaryReport(o);
                        f.GenerateReport(o, null);
                    }
                }
                else
                {
                    // StartDate here is still the calendar or monthly start set above, not the day
                    // that was tested.
                    log.LogInformationMessage(string.Format("Daily reports are generated only on business days. {0} is not a business day in the system.",o.StartDate.Value.ToShortDateString()));
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
                Notification.Error(ex);
            }
        }

        /// <summary>
        /// Generates the general ledger file and applicable reports based on the adjustments in the system.
        /// </summary>
        /// <param name="o">exportOptions specifying days-ago-start-date and days-ago-end-date</param>
        public void GenerateAdjustmentFile(ExportOptions o)
        {
            X9Settings.CheckAuthorization();
            DBLogger log = new DBLogger("Generate Adjustment File");
            log.AuditType = EAuditType.Export;

            Benchmark bench = new Benchmark();

            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");

                // get the specified start, end date and generate the report
                o.StartDate = o.BusinessDaysAgoStartDateWithPartial;
                o.EndDate = o.DaysAgoEndDate;

                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("For waiting items that were adjusted between {0} and {1}.", o.StartDate.Value, o.EndDate.Value);

                // only generate if it is a business day, otherwise exit
                if (o.DaysAgo == 0 && !X9Calendar.IsBusinessDay(o.DaysAgoEndDate))
                {
                    log.LogInformationMessage(string.Format("Adjustment file will be created on the next business day.  {0} is not a business day.", o.EndDate.Value.ToShortDateString()));
                    return;
                }

                // update the status of the adjustments and balance
                AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.Waiting, EItemAdjustmentStatus.InProcess,
                    o.StartDate.Value, o.EndDate.Value, log);

                bool bBalanced = AdjustmentUtils.DoDebitsAndCreditsBalance(EItemAdjustmentStatus.InProcess, o.StartDate.Value, o.EndDate.Value);

                new GeneralLedgerAdjustmentReport().GenerateReport(o, null);

                // This changes the caller's ExportDestinationFolder so the ledger file goes to the
                // completed folder. The report above uses the original folder.
                o.ExportDestinationFolder = o.CompletedFolder; // set the adjustment file to the completed folder in pickup to process it.
                new AdjustmentFile().GenerateReport(o, null);

                // Processed is set even when the debits and credits are out of balance. That case
                // is reported as an error notification but not rolled back.
                AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.InProcess, EItemAdjustmentStatus.Processed,
                    o.StartDate.Value, o.EndDate.Value, log);

                log.Benchmark = bench.Duration;

                if (bBalanced)
                {
                    log.LogInformationMessage("Successfully generated the adjustment file and report.");
                    Notification.Success("Generate Adjustment File", log.LastMessage, null);
                }
                else
                {
                    log.LogErrorMessage("The adjustment file and report were created but adjustments were out of balance.");
                    Notification.Error("Adjustment File Out Of Balance", log.LastMessage);
                }
                
            }
            catch (Exception ex)
            {
                log.Benchmark = bench.Duration;
                log.LogErrorMessage(ex, "Error generating Adjustment File.");
                // On failure, InProcess adjustments are put back to Waiting so the next run picks
                // them up again. This only happens when both dates were set.
                if(o != null)
                    if(o.StartDate.HasValue)
                        if(o.EndDate.HasValue)
                            AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.InProcess, EItemAdjustmentStatus.Waiting, o.StartDate.Value, o.EndDate.Value, log);
                Notification.Error(ex, "Generate Adjustment File", log.LastMessage);
            }
        }

        /// <summary>
        /// Creates a posting file for the ICL file.
        /// </summary>
        /// <param name="fileID">the row id in the database for the file</param>
        /// <param name="postingFileType">the type of posting file to create (nacha or catalyst)</param>
        /// <param name="iclFileName">the icl file.  the extension of this file will be changed automatically</param>
        /// <returns></returns>
        public static bool CreatePostingFile(long fileID, PostingFileType postingFileType, string iclFileName)
        {
            var success = false;

            // create the posting file and move it to the output directory
            DBLogger log = new DBLogger();
            string finalPostingFile = "";
            try
            {
                log.AuditType = EAuditType.FileLoad;
                log.Subject = Path.GetFileName(iclFileName);
                log.FileID = fileID;

                X9Settings.CheckAuthorization();

                // create the file in the stating area
                finalPostingFile = Path.Combine(X9Settings.WorkFolder, Path.GetFileNameWithoutExtension(iclFileName) + ".ipf"); // ipf  = inclearing posting file

                var finalFileName = "";

                log.TechyInfo = string.Format("Posting File:{0} ICL File:{1}", finalPostingFile, iclFileName);

                // create x9 lib
                X9Lib.IX9Lib x9 = new X9Lib.X9Lib();
                x9.WorkingDirectory = X9Settings.WorkFolder;
                x9.DestinationDescription = X9Settings.InclearingPostingDestinationName;
                x9.DestinationFile = finalPostingFile;


                X9Lib.X9Result result = X9Lib.X9Result.FunctionNotAvailable;

                // generate a nacha or catalyst posting file
                if (postingFileType == PostingFileType.Nacha)
                {
                    // The Nacha type leaves result as FunctionNotAvailable, so it always reports
                    // failure.
                    log.LogErrorMessage("Still implementing the Nacha posting file....");
                }
                else
                {
                    result = x9.ConvertToCatalyst(iclFileName);
                    if (result != X9Lib.X9Result.Success)
                        log.LogErrorMessage("Unable to create Catalyst file. " + x9.LastMessage);
                }

                success = (result == X9Lib.X9Result.Success);

                if (success)
                {
                    // copy the posting file to the outbound folder for inclearing postings
                    finalFileName = axFile.MoveFileUsingTemp(finalPostingFile, X9Settings.InclearingPostingFolder, true);
                }

                if (success)
                {
                    log.LogInformationMessage(string.Format("Successfully generated inclearing posting file {0}.", Path.GetFileName(finalFileName)));
                }
                else
                {
                    // On failure finalFileName is still empty, so the message shows no file name.
                    log.LogErrorMessage(string.Format("Unable to create inclearing posting file {0}.", Path.GetFileName(finalFileName)));
                }

            }
            catch (Exception ex)
            {
                success = false;
                log.LogErrorMessage(ex, "Unable to create inclearing posting file from " + iclFileName);
            }

            if (success)
            {
                Notification.SuccessFile(fileID, "ICL File Loaded, Inclearing Posting File",
                    "Successfully loaded ICL file and created posting file " + finalPostingFile);
            }
            else
            {
                Notification.Error("Inclearing Posting File", log.LastMessage);
            }

            return success;
        }

        /// <summary>
        /// Archive the images specified in the ExportOptions object.
        /// </summary>
        /// <param name="task">the archive images task specifying the information needed to archive</param>
        /// <returns></returns>
        public void ArchiveImages(ExportImagesTask task, ExportOptions o)
        {
            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            try
            {
                o.DaysAgo = task.DaysAgo;
                o.EndDate = o.DaysAgoEndDate;
                // DaysAgo on the caller's options is overwritten by the task's value before the
                // date window is worked out.
                o.StartDate = o.BusinessDaysAgoStartDate; // start by default;  

                ExportImages oExport = new ExportImages();
                oExport.ArchiveImages(o, task.FileID, task.ArchivePayed, task.ArchiveReturned);

            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error in archive images");
            }
        }
        #endregion // API-Exposed members

        private bool IsX9LibError(X9Lib.X9Result x9Result, bool optionalField)
        {
            var result = (int)x9Result;

            // if the result is an optional field trait error, don't throw an exception error
            if (optionalField && result == (int)X9Lib.X9Result.BadRecord61_TraitsMismatch)
                return false;
           
            // Any nonzero result outside the band from MinorWarning_First to MinorWarning_Last
            // counts as an error, so results inside the band are tolerated as warnings and zero
            // passes as success.
            if ((result > (int)X9Lib.X9Result.MinorWarning_Last || (result > 0 && result < (int)X9Lib.X9Result.MinorWarning_First)))
                return true;

            return false;
        }

        private static object letterLock = new object();
    }
}
