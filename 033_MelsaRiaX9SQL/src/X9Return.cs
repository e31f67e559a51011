/*
 * Loads return exception files and applies them to stored items, auto-pays items per business
 * unit, and builds a return ICL file from items marked for return. A CSV-style file is parsed into
 * ReturnElfException rows whose update SQL is run in one transaction. A header/detail file is
 * parsed completely first, and then each detail record marks one item for return, with per-record
 * failures collected into a notification. Return ICL generation first locks the source files of
 * the marked items and checks each item with ItemIsReturnable. It then converts and saves the
 * return records, marks forward items in batches inside a second transaction, and unlocks the
 * source files in a finally block whatever the outcome.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Holds a loaded exception list plus the connection and logger shared by its instance methods.
    /// LoadElfExceptionList must run before UpdateDatabase, which throws when the list is null or
    /// empty and logs through the Log instance that the loader creates when none was assigned.
    /// </summary>
    public class ReturnExceptions
    {
        /// <summary>
        /// /////////////////////////////////////////////////////////////////////
        /// Load Special Return Exceptions file
        /// /////////////////////////////////////////////////////////////////////
        /// </summary>
        public List<ReturnElfException> ExceptionList { get; set; }
        /// <summary>
        /// Reads and writes the connection string of the current Conn, so replacing Conn afterwards
        /// discards a value set here.
        /// </summary>
        public string DBConnection { get { return Conn.ConnectionString; } set { Conn.ConnectionString = value; } }

        /// <summary>
        /// Title used for both the success and the error notifications raised by
        /// LoadCatalystExceptionList.
        /// </summary>
        public static string NotificationTitle { get { return "Return Exception File"; } }
        public ConnectionInfo Conn { get; set; }
        public DBLogger Log { get; set; }

        /// <summary>
        /// Conn is created here so DBConnection can be assigned straight after construction without
        /// a null Conn.
        /// </summary>
        public ReturnExceptions()
        {
            Conn = new ConnectionInfo();
        }
        /// <summary>
        /// Reads the file one trimmed line at a time, skipping comment and blank lines, then
        /// parses, validates and adds every other line. The first bad row aborts the whole load
        /// with its row number; rows accepted before it stay in ExceptionList.
        /// </summary>
        public void LoadElfExceptionList(string strFile)
        {
            StreamReader sr = null;
            try
            {
                var b = new MelsaRia.Internal.Benchmark();
                // A logger is created only if the caller did not supply one; it is kept in Log, so
                // a later UpdateDatabase call logs through the same instance.
                if (Log == null)
                    Log = new DBLogger("Exception List " + Path.GetFileName(strFile));
                if (!File.Exists(strFile))
                    throw new Exception(string.Format("Exception file does not exist. {0}", strFile));
                // The existing list instance is reused and cleared, so loading a second file
                // replaces the earlier entries instead of appending to them.
                if (ExceptionList == null)
                    ExceptionList = new List<ReturnElfException>();
                else
                    ExceptionList.Clear();

                sr = File.OpenText(strFile);
                int lineNum = 0;
                while (!sr.EndOfStream)
                {
                    // Declared outside the inner try so the catch can still attach the text of the
                    // failing line.
                    string strLine = "";
                    try
                    {
                        strLine = sr.ReadLine().Trim();
                        // Counts every physical line, comments and blanks included, so the row
                        // number in an error message matches the position of that line in the
                        // file.
                        lineNum++;
                        ReturnElfException e = new ReturnElfException();
                        // The comment test runs on the trimmed line and before the empty check;
                        // ReturnElfException decides what counts as a comment.
                        if (e.IsComment(strLine))
                            continue;
                        else if (String.IsNullOrEmpty(strLine))
                            continue;
                        e.ParseCSV(strLine);
                        e.Validate();
                        ExceptionList.Add(e);
                    }
                    catch (Exception ex)
                    {
                        // Stores the raw failing line in TechyInfo so the error logged by the
                        // outer catch carries it; the new exception keeps only the row number and
                        // message.
                        Log.TechyInfo = strLine;
                        throw new Exception(string.Format("Error in row {0}. {1}", lineNum, ex.Message));
                    }
                }
                // A file that holds only comments or blank lines is treated as a failed load.
                if (ExceptionList.Count == 0)
                    throw new Exception("Exception list is empty");
                Log.Benchmark = b.Duration;
                Log.LogInformationMessage("Loaded exception file with no errors");
            }
            catch (Exception e)
            {
                // Every failure, including row errors rethrown from the inner catch, is logged
                // once here and then rethrown unchanged to the caller.
                Log.LogErrorMessage(e);
                throw;
            }
            finally
            {
                // The reader is closed on both the success path and the failure path.
                if (sr != null)
                {
                    sr.Close();
                    sr.Dispose();
                }
            }
        }
        /// <summary>
        /// Runs each loaded exception's update SQL inside one transaction and returns how many
        /// exceptions changed at least one row. For example, three exceptions affecting 2, 0 and 5
        /// rows give a result of 2. Any failure rolls the whole batch back.
        /// </summary>
        public int UpdateDatabase()
        {
            if (ExceptionList == null || ExceptionList.Count == 0)
                throw new Exception("Exception list not loaded");
            int itemCount = 0;
            try
            {
                Log.LogInformationMessage("Updating exception items...");
                var b = new MelsaRia.Internal.Benchmark();
                // The transaction is opened before any statement runs and is committed only after
                // every statement succeeded; the catch rolls it back otherwise.
                Conn.BeginTransaction();
                X9SQLDataContext db = DBHelper.GetContext(Conn);
                bool isfirst = true;
                int recCount = 0;
                foreach (ReturnElfException re in ExceptionList)
                {
                    // Only the first statement goes through TraceSQL; every statement, the first
                    // included, also gets a TraceSQLBenchmark entry.
                    if (isfirst)
                    {
                        DBHelper.TraceSQL(DBConnection, "ExceptionUpdate", re.GetUpdateSQL(), EAuditType.Export, null);
                        isfirst = false;
                    }
                    var bu = new MelsaRia.Internal.Benchmark();
                    int r = db.ExecuteCommand(re.GetUpdateSQL());
                    DBHelper.TraceSQLBenchmark(DBConnection, "ExceptionUpdate", re.GetUpdateSQL(), EAuditType.Export, bu);
                    // An exception whose statement matched no rows is left out of the count that
                    // is returned and logged.
                    if (r != 0)
                    {
                        itemCount++;
                        recCount += r;
                    }
                }
                Conn.EndTransaction(true);
                Log.Benchmark = b.Duration;
                Log.LogInformationMessage(string.Format("Processed {0} of {1} return exceptions.", itemCount, ExceptionList.Count));
            }
            catch (Exception e)
            {
                Log.LogErrorMessage(e);
                // The rollback has its own try so a failure during rollback is logged without
                // replacing the original exception that throw rethrows.
                try { Conn.EndTransaction(false); }
                catch (Exception ex) { Log.LogErrorMessage(ex); }
                throw;
            }
            return itemCount;
        }

        /// <summary>
        /// For each business unit flagged AutoPay, calls DbItem.AutoPay with that unit's item
        /// category and logs the count it returns. A failure in one unit is logged and the loop
        /// moves on to the next unit. This method logs errors instead of rethrowing them and uses
        /// its own logger, not Log.
        /// </summary>
        public void AutoPay()
        {
            DBLogger log = new DBLogger();
            try
            {
                foreach (BusinessUnit bu in X9Settings.BusinessUnits)
                {
                    if (bu.AutoPay)
                    {
                        try
                        {
                            int allLeft = DbItem.AutoPay(DbCommon.GetOptions(), bu.ItemCategoryID);
                            log.LogInformationMessage(string.Format("Auto paid {0} items in {1}",
                                allLeft, bu.BusinessUnitName));
                        }
                        catch (Exception eBu)
                        {
                            log.LogErrorMessage(eBu, "Error with Auto Pay for " + bu.BusinessUnitName);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                log.LogErrorMessage(e, "Error with Auto Pay");
            }
        }

        /// <summary>
        /// Decides whether a file is a return exceptions file by comparing its first three bytes
        /// with a fixed three-byte signature. It returns false on any non-IO error and logs the
        /// outcome in both cases.
        /// </summary>
        public static bool IsCatalystFile(string file)
        {
            DBLogger log = new DBLogger();
            bool rc = false;
            StringBuilder sbInfo = new StringBuilder();
            try
            {
                log.AuditType = EAuditType.FileLoad;
                sbInfo.AppendFormat("File:{0} ", file);
           
              
                // Up to 300 attempts with a 200 ms sleep after each IOException, for example while
                // another process holds the file, so a locked file is retried for about 60 seconds
                // before false is returned.
                for (int x = 0; x < 300; x++)
                {
                    try
                    {
                        byte[] t = new byte[3];
                        using (FileStream fs = new System.IO.FileStream(file, System.IO.FileMode.Open,
                            FileAccess.Read, FileShare.Read))
                        {
                            fs.Read(t, 0, 3);
                        }
                        // A zero first byte leaves the loop running without a sleep, so an empty
                        // file, where the buffer stays zeroed, is read 300 times and then reported
                        // as not matching. Only a nonzero first byte ends the loop with a
                        // decision.
                        if (t[0] != 0)
                        {
                            rc = (t[0] == 0x31 && t[1] == 0x30 && t[2] == 0x31);
                            break;
                        }
                    }
                    catch (IOException)
                    { System.Threading.Thread.Sleep(200); }
                }
            }
            catch (Exception e)
            {
                // Non-IO errors, for example a missing file, end the attempts with rc still false;
                // the message is kept for the logged detail.
                sbInfo.AppendFormat("Error:{0} ", e.Message);
            }
            log.TechyInfo = sbInfo.ToString();
            log.ForceTechyInfo = true;

            if (rc)
                log.LogTechyMessage(file + " is a return exceptions file");
            else
            {
                log.Subject = "Not Exception File";
                log.LogTechyMessage(file + " is NOT a return exceptions file");
            }
            return rc;

        }
        /// <summary>
        /// Works in two phases. It first parses the whole file into records, so a parse error
        /// aborts the load before any item is changed. It then marks each detail record's item for
        /// return through DbItem.AutoReturn; per-record failures are logged and gathered into the
        /// error notification, and processing continues with the next record.
        /// </summary>
        public void LoadCatalystExceptionList(string file)
        {
            // Uses Log when the caller set it, otherwise a local FileLoad logger; the local logger
            // is not stored back into Log.
            var log = Log;
            try
            {
                if (log == null)
                {
                    log = new DBLogger();
                    log.AuditType = EAuditType.FileLoad;
                }
                log.TechyInfo = string.Format("File:{0}", file);

                
                var b = new MelsaRia.Internal.Benchmark();
              
                List<ReturnCatalystException> returns = new List< ReturnCatalystException>();
                // FileShare.ReadWrite lets the file be opened while another process still has it
                // open for writing.
                using (FileStream fs = new System.IO.FileStream(file,System.IO.FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite))
                {
                    using (StreamReader sr = new System.IO.StreamReader(fs,Encoding.Default))
                    {
                        // Holds the most recent header line; every record is constructed with it,
                        // so detail lines are read against the header before them, and lines
                        // before any header get an empty header.
                        string strHeader = "";
                        int lineNum = 0;
                        while (!sr.EndOfStream)
                        {
                            string strLine = "";
                            try
                            {
                                strLine = sr.ReadLine();
                                lineNum++;
                                ReturnCatalystException e = new ReturnCatalystException(strHeader, strLine);
                                // Header lines only replace strHeader. Lines that are neither
                                // header nor detail records are skipped without any message.
                                if (e.IsHeaderRecord())
                                {
                                    strHeader = strLine;
                                    continue;
                                }
                                if (!e.IsDetailRecord())
                                    continue;
                                // Stores the physical line number, which every later log message
                                // for this record quotes.
                                e.LineNumber = lineNum;
                                returns.Add(e);
                            }
                            catch (Exception ex)
                            {
                               // Parse errors are not logged here; the exception reaches the
                               // caller through the outer rethrow before any item has been
                               // changed.
                               throw new Exception(string.Format("Error in row {0}. {1}", lineNum, ex.Message));
                            }
                        }
                    }
                }
                // A file with no detail records fails before the marking phase begins.
                if (returns.Count == 0)
                    throw new Exception("Exception list is empty");
                log.Benchmark = b.Duration;
                log.LogInformationMessage(string.Format("Loaded exception file with {0} items",returns.Count));
                // Options are fetched once and reused for every AutoReturn call in the loop.
                SqlOptions so = DbCommon.GetOptions();
                int iCount = 0;
                StringBuilder sbNotify = new StringBuilder();
                foreach (ReturnCatalystException r in returns)
                {
                    try
                    {
                        log.TechyInfo = string.Format("Line:{4} File:{0} CashLetterBusinessDate:{5} AccountNum:{1} CheckNum:{2} CatalystReturnCode:{3}",
                         file, r.AccountNum, r.CheckNum, r.CatalystReturnCode, r.LineNumber, r.CashLetterBusinessDateYYYYMMDD);
                        ItemUpdateInfo toUpdate = new ItemUpdateInfo();
                        // A check number taken from the aux on-us field with leading zeros
                        // removed, used only as a fallback below.
                        string auxCheckNum =
                            X9Micr.GetCheckNum(null, r.AuxOnUs, 6).RemoveLeadingZeros();
                        // An account number that fails validation is passed as null instead of
                        // being sent as it stands.
                        toUpdate.AccountNum = MelsaRia.Internal.Micr.IsValidAccount(r.AccountNum) ?
                            r.AccountNum.RemoveLeadingZeros() : null;
                        // Prefers the record's own check number when it is valid, then the aux
                        // on-us check number when that is valid, else null. For example, an
                        // invalid CheckNum with an AuxOnUs yielding "001234" gives "1234" if that
                        // passes validation.
                        toUpdate.CheckNum = MelsaRia.Internal.Micr.IsValidCheckNum(r.CheckNum) ?
                            r.CheckNum.RemoveLeadingZeros() : 
                            MelsaRia.Internal.Micr.IsValidCheckNum(auxCheckNum) ? auxCheckNum : null;
                        

                        // A null translation means the return code has no mapping; the record then
                        // fails before AutoReturn is called.
                        toUpdate.MarkedForReturnReason = X9Settings.ConvertFromCatalystCode(r.CatalystReturnCode);
                        toUpdate.MarkedForReturnCatalystReason = r.CatalystReturnCode;
                        StringBuilder sb = new StringBuilder();
                        // Common prefix for every error message about this record; the return
                        // routing number is appended to it after AutoReturn runs.
                        sb.AppendFormat(
                            "Line {3}. Business Date:{4}. Unable to mark item {0} for return with reason {1} (Translated from {2}). ",
                            r.TracerNum, toUpdate.MarkedForReturnReason, r.CatalystReturnCode,
                            r.LineNumber,r.CashLetterBusinessDateYYYYMMDD);
                        string strNotProcessed = "Processing not stopped.";
                        // Each check below runs only while good is still true, so a record logs at
                        // most one of these errors and is counted at most once.
                        bool good = true;
                        if (toUpdate.MarkedForReturnReason == null)
                        {
                            good = false;
                            log.LogErrorMessage(string.Format("{0} ERROR:Return code not found. {1} ",
                                sb, strNotProcessed));
                            sbNotify.AppendFormat("{0}{1}", log.LastMessage, Notification.LineFeed);
                        }
                        var itemID = new ItemIdentifier();
                        log.Item = itemID;
                        string rt = null;
                        int itemLookup = 0;
                        if (good)
                        {
                            // Returns the matched item, its return routing number and a lookup
                            // code; below, 1 is treated as not found and 2 as already returned.
                            DbItem.AutoReturn(so, r.TracerNum, toUpdate, out itemID, out rt, out itemLookup);
                            sb.AppendFormat("Return Routing:{0} ", rt == null ? "N/A" : rt);
                        }

                        if (good && itemLookup == 1)
                        {
                            good = false;
                            log.LogErrorMessage(string.Format("{0} ERROR:Item not found in database. {1} ",
                                sb, strNotProcessed));
                            sbNotify.AppendFormat("{0}{1}", log.LastMessage, Notification.LineFeed);
                        }

                        if (good && itemLookup == 2)
                        {
                            good = false;
                            log.LogErrorMessage(string.Format("{0} ERROR:Item already returned. {1} ",
                                sb, strNotProcessed));
                            sbNotify.AppendFormat("{0}{1}", log.LastMessage, Notification.LineFeed);
                        }

                        // Even when AutoReturn succeeded, an invalid return routing number makes
                        // the record a failure.
                        if (good && !MelsaRia.Internal.Micr.IsValidRT(rt))
                        {
                            good = false;
                            log.LogErrorMessage(string.Format("{0} ERROR:Return Routing Number is invalid. {1} ",
                                sb, strNotProcessed));
                            sbNotify.AppendFormat("{0}{1}", log.LastMessage, Notification.LineFeed);
                        }
                        // Only records that passed every check are counted; the count decides
                        // between the success and the error notification.
                        if (good)
                        {
                            log.LogItemInformationMessage(itemID, EAuditType.FileLoad, null,
                                string.Format("Auto marked item {0} for return with reason {1} (Translated from {2}). Return Routing:{3}",
                            r.TracerNum, toUpdate.MarkedForReturnReason, r.CatalystReturnCode, rt));
                            iCount++;
                        }
                        // When a failed record still resolved to a forward item, that item is set
                        // to WaitingReview with a NoRequirement reservation.
                        if (!good)
                        {
                            if(itemID.ForwardItemID != null && itemID.ForwardItemID > 0)
                            {
                                X9Item itemCurrent = new X9Item(X9Settings.ConnectionString, itemID);
                                ItemUpdateInfo toUpdateEx = new ItemUpdateInfo();
                                toUpdateEx.Reservation = EReservation.NoRequirement;
                                toUpdateEx.ItemStatus = EItemStatus.WaitingReview;
                                itemCurrent.Update(toUpdateEx);
                            }
                        }

                        
                    }
                    catch (Exception e)
                    {
                        log.LogErrorMessage(e, string.Format("Error on line {0}",r.LineNumber));
                        sbNotify.AppendFormat("{0}{1}", log.LastMessage, Notification.LineFeed);
                       
                    }

                }
                // Success needs every detail record to be marked. Otherwise the error notification
                // lists each failure followed by the summary line.
                if (iCount == returns.Count)
                {
                    log.LogInformationMessage(string.Format("Successfully loaded return exception file. Marked {0} items for return", iCount));
                    Notification.Success(NotificationTitle,
                        string.Format("File:{0}", System.IO.Path.GetFileName(file)),
                        log.LastMessage
                        , false);
                }
                else
                {
                    log.LogInformationMessage(string.Format("Partially loaded return exception file. Marked {0} of {1} items for return", 
                        iCount,returns.Count));
                    sbNotify.AppendFormat("{0}{1}", Notification.LineFeed, log.LastMessage);
                    Notification.Error(NotificationTitle,
                        string.Format("Error loading {0}",System.IO.Path.GetFileName(file)),
                        sbNotify.ToString(), false);
                }            


            }
            catch
            {
                
                // Rethrows unchanged, so failures from the parse phase reach the caller without
                // being logged by this method.
                throw;
            }
        }


    }
    /// <summary>
    /// Static helpers that query items by status, check whether an item can be returned and build
    /// the return ICL file in the database.
    /// </summary>
    public static class X9Return
    {
        internal static List<ItemDetail> GetItemsMarkedForReturn(
            ConnectionInfo conn, ExportOptions o)
        {
            return GetItemsByStatus(conn, o, EItemStatus.MarkedForReturn);
        }

        internal static List<ItemDetail> GetItemsInvalidForReturn(
            ConnectionInfo conn, ExportOptions o)
        {
            return GetItemsByStatus(conn,o,EItemStatus.InvalidForReturn);
        }

        internal static List<ItemDetail> GetItemsWaitingReview(
            ConnectionInfo conn, ExportOptions o)
        {
            return GetItemsByStatus(conn, o, EItemStatus.WaitingReview);
        }

        /// <summary>
        /// Builds a query on the given status over all rows of forward item detail. When DaysAgo is
        /// not -1, it also limits the results to items whose LastUpdated falls between the options'
        /// StartDate and EndDate.
        /// </summary>
        internal static List<ItemDetail> GetItemsByStatus(
            ConnectionInfo conn, ExportOptions o, EItemStatus status)
        {

            
            var q = new List<ItemDetailCriteria>();
            q.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus,
                ((int)status).ToString(), EFieldOrder.NoOrder));

            if(o.DaysAgo != -1)
            {
                q.Add(new ItemDetailCriteria(EItemDetailField.LastUpdated,
                o.StartDate.ToString(),o.EndDate.ToString(), EFieldOrder.NoOrder));
            }

            var qo = new QueryOptions();
            qo.QueryRows = EQueryRows.All;
           var Dq = new ItemDetailQuery();
            Dq.Conn = conn;
            Dq.QueryOptions = qo;
            return Dq.GetItemDetail(conn, qo, q, EItemType.ForwardItem,false);
        }
   
        /// <summary>
        /// Checks run in order and the first failure is returned. Items with ItemID above 0 also
        /// need a reason, a return routing number and a valid routing number, and items with
        /// ReturnItemID above 0 need a known vendor. For example, a marked item with its file
        /// present, reason "A" and an empty routing number returns NoReturnRoutingNum.
        /// </summary>
        public static EReturnableResult ItemIsReturnable(ItemDetail _item)
        {
            if (_item.ItemID < 1 && _item.ReturnItemID < 1)
                return EReturnableResult.NoItemID;
            // Both the stored FileExists flag and a live disk check must pass.
            if (!_item.FileExists)
                return EReturnableResult.NoFile;
            if (!File.Exists(_item.FullFileName))
                return EReturnableResult.NoFile;
            if (_item.ItemStatus != EItemStatus.MarkedForReturn)
                return EReturnableResult.NotMarkedForReturn;

            if (_item.ItemID > 0)  //Not an unknown type
            {
                if (string.IsNullOrWhiteSpace(_item.ReturnReasonChar))
                    return EReturnableResult.NoReturnReason;
                if (string.IsNullOrEmpty(_item.ReturnRoutingNum))
                    return EReturnableResult.NoReturnRoutingNum;
                if (!MelsaRia.Internal.Micr.IsValidRT(_item.ReturnRoutingNum))
                    return EReturnableResult.InvalidReturnRoutingNum;
            }
            if (_item.ReturnItemID > 0) //Unknown type
            {
                if (!X9Settings.VendorExists(_item.VendorIdentifier))
                    return EReturnableResult.NoVendor;
            }
            // Checked last, so any more specific failure reason above takes precedence over
            // NotReturnable.
            if (_item.IsInvalidMarkedForReturn == true)
                return EReturnableResult.NotReturnable;

            return EReturnableResult.IsReturnable;
        }

        /// <summary>
        /// Returns the new file's ID, or -1 when nothing is left to return, and fills itemIDs with
        /// the forward and return item IDs written. With bChangeStatus false, items are neither
        /// marked Returned nor moved out of MarkedForReturn. On failure it rolls back, deletes any
        /// saved file and rethrows, and the finally block unlocks the source files.
        /// </summary>
        internal static long GenerateReturnICLFileInDB(ConnectionInfo conn, ExportOptions _ExportOptions,
            DBLogger log, bool bChangeStatus,out List<int> itemIDs)
        {
            long fileID = -1;
            itemIDs = new List<int>();
          
            X9File f = new X9File(conn);
            List<int> returnFileIDs = new List<int>();
            int iInvalidCount = 0;
            int iNotReturnableCount = 0;

            try
            {
                // This pre-check runs only when vendors are not being processed. With
                // UseInvalidForReturn, InvalidForReturn items either abort the run, when valid
                // items are required, or are only logged; without it, WaitingReview items are only
                // logged. Either count feeds the final notification.
                if (!_ExportOptions.ProcessVendors && X9Settings.UseInvalidForReturn)
                {
                    var iInvalidItems = GetItemsInvalidForReturn(conn, _ExportOptions);
                    iInvalidCount = iInvalidItems.Count;
                    if (iInvalidItems.Count > 0) //Event logged in web site
                    {
                        if (!X9Settings.ReturnICLRequireValidItems)
                        {
                            log.LogErrorMessage(
                                string.Format("{0} invalid item(s) while generating the return icl file. The Return ICL will continue to be created for item marked for return.",
                                iInvalidItems.Count));
                        }
                        else
                        {
                            throw new Exception(string.Format("Cannot generate return ICL file. {0} items are still invalid.  Please see the Generate Return ICL page in the Web site.", iInvalidItems.Count));
                        }
                    }
                }
                if (!_ExportOptions.ProcessVendors && !X9Settings.UseInvalidForReturn)
                {
                    var iWaitingReviews = GetItemsWaitingReview(conn, _ExportOptions);
                    iInvalidCount = iWaitingReviews.Count;
                    if (iWaitingReviews.Count > 0) 
                    {
                        log.LogErrorMessage(
                            string.Format("{0} invalid item(s) while generating the return icl file. Please review items Waiting Review. The Return ICL will continue to be created for item marked for return.",
                            iWaitingReviews.Count));
                    }
                }
                // The first transaction reads the marked items and locks their source files; with
                // no items it is rolled back and -1 is returned.
                conn.BeginTransaction();


                var items = GetItemsMarkedForReturn(conn, _ExportOptions);
                if (items.Count == 0)
                {
                    conn.EndTransaction(false);
                    return -1;
                }
                // Caps one run at 9999 items. For example, 12000 marked items keep the first 9999
                // and drop 2001, which stay marked for a later run.
                int maxCount = 9999;
                if (items.Count > maxCount)
                {
                    log.LogWarningMessage(
                        string.Format("Only {0} items can be returned at one time for {1}.  Please generate return file again to return the remaining items.",
                        maxCount,_ExportOptions.VendorIdentifier));
                    items.RemoveRange(maxCount, items.Count - maxCount);
                }
               
                // Collects each distinct source FileID among items with an ItemID so each file is
                // locked once.
                foreach (ItemDetail item in items)
                {
                    if(item.ItemID != null)
                        if(!returnFileIDs.Contains((int)item.FileID))
                            returnFileIDs.Add((int)item.FileID);
                }
                foreach(int returnFileID in returnFileIDs)
                {
                    long lReturnID = returnFileID;
                    // The last argument set to true locks the file against updates; the finally
                    // block passes false for the same IDs, including after a failure.
                    X9Update.UpdateFile(conn, lReturnID, null, null, null,
                        null,true); //Don't allow updates
                }
                conn.EndTransaction(true);
                iNotReturnableCount = 0;
                var testRC = EReturnableResult.IsReturnable;
                // testRC keeps the most recent failure reason for the exception messages below.
                // With bChangeStatus, each non-returnable item is moved to InvalidForReturn or
                // WaitingReview, which takes it out of MarkedForReturn.
                foreach (ItemDetail item in items)
                {
                    
                    var rc = ItemIsReturnable(item);
                    if (rc != EReturnableResult.IsReturnable)
                    {
                        testRC = rc;                      
                        iNotReturnableCount++;
                        if (bChangeStatus)
                        {

                            if (item.ItemID != null && item.ItemID > 0)
                            {
                                ItemUpdateInfo updatedInfo = new ItemUpdateInfo();
                                updatedInfo.ItemIdentifier.ForwardItemID = (long)item.ItemID;
                                updatedInfo.ItemStatus = 
                                    X9Settings.UseInvalidForReturn ? EItemStatus.InvalidForReturn : EItemStatus.WaitingReview;
                                updatedInfo.ReturnError = rc;
                                updatedInfo.Reservation = EReservation.RequireNoReservation;
                                X9Update.UpdateItem(conn, updatedInfo);
                            }
                            if(item.ReturnItemID != null && item.ReturnItemID > 0)
                            {
                                ItemUpdateInfo updatedInfo = new ItemUpdateInfo();
                                updatedInfo.ItemIdentifier.ReturnItemID = (long)item.ReturnItemID;
                                updatedInfo.ItemStatus =
                                    X9Settings.UseInvalidForReturn ? EItemStatus.InvalidForReturn : EItemStatus.WaitingReview;
                                updatedInfo.Reservation = EReservation.RequireNoReservation;
                                X9Update.UpdateItem(conn, updatedInfo);
                            }
                           
                        }

                    }
                }
                // When invalid items are tolerated, the list is read again so items whose status
                // changed above drop out; if none remain, -1 is returned.
                if (!X9Settings.ReturnICLRequireValidItems && iNotReturnableCount > 0)
                {
                    items.Clear();
                    items = GetItemsMarkedForReturn(conn, _ExportOptions);
                    if (items.Count == 0)
                        return -1;
                }
                List<BaseRecord> returns = null;
                // Conversion runs when every item was returnable or invalid items are tolerated.
                // It can raise iNotReturnableCount through ref, and that total is added to
                // iInvalidCount for the final message.
                if (iNotReturnableCount == 0 || !X9Settings.ReturnICLRequireValidItems)
                {
                    returns =
                        ExportRecords.ConvertForwardToReturnRecords(items, conn,
                            _ExportOptions, ref iNotReturnableCount);
                    iInvalidCount += iNotReturnableCount;

                    if (returns.Count == 0)
                        throw new Exception("There are no return records");
                }
                // When valid items are required, any non-returnable item, including one found
                // during conversion, aborts the run; the two branches differ only in singular or
                // plural wording.
                if (iNotReturnableCount == 1 && X9Settings.ReturnICLRequireValidItems)
                {
                    throw new Exception(string.Format("Unable to generate return file. {0} item is invalid.  Please review items with the status, InvalidForReturn in Generate Return ICL page on the Web site. {1}",
                        iNotReturnableCount,testRC));
                }
                if (iNotReturnableCount > 0 && X9Settings.ReturnICLRequireValidItems)
                {
                    throw new Exception(string.Format("Unable to generate return file. {0} items are invalid.  Please review items with the status, InvalidForReturn in Generate Return ICL page on the Web site. {1}",
                        iNotReturnableCount,testRC));
                }

                // Each item must produce exactly one type 31 record; a mismatch aborts before
                // anything is saved.
                int iConvertedCount = X9File.CountRecords(returns, X937RecordType.X937Record31);
                if (iConvertedCount != items.Count)
                {
                    throw new Exception(string.Format("The number of items do not match the number of converted return items. Items:{0} Converted Items:{1}",
                        items.Count, iConvertedCount));
                }

                log.LogInformationMessage(string.Format("Retrieved {0} items to return. Adding return records to the database...",
                   items.Count));

                // fileID is assigned only after a successful save, so the catch deletes the file
                // only when one was actually created.
                f = ExportRecords.SaveReturnRecords(conn, returns, _ExportOptions.CompletedFolder,
                    _ExportOptions.FileNameRoot);

                if (f.LastOperationResult != ResultCode.Success)
                   throw new Exception(string.Format("{0} {1}",f.LastOperationResult,f.ErrorMessage));
                fileID = f.FileID;
                DbFile.ClearFileURL(DbCommon.GetOptions(), fileID);
                if (f.ItemCount != iConvertedCount)
                {
                    throw new Exception(string.Format("The number of items do not match the number of return items in the database. Items:{0} Stored Items:{1}",
                       items.Count, iConvertedCount));
                }


                // The second transaction marks items. Forward items are collected into runs that
                // share a return reason and are flushed when the reason changes, at 5000 IDs, or
                // at the last item. For example, reasons A, A, B flush items 1 and 2 with A when
                // item 3 arrives, then item 3 with B at the end.
                conn.BeginTransaction();
                List<int> forwardIDs = new List<int>();
                string forwardReason = " ";
                int i = 0;
                foreach (ItemDetail item in items)
                {
                    if (item.ItemID != null)
                    {
                        //Record the forward items
                        if (item.ItemID > 0)
                        {
                            // A null reason is treated as a single space, which matches the
                            // initial forwardReason, so the first item never triggers a
                            // reason-change flush.
                            string reason = item.ReturnReasonChar == null ? " " : item.ReturnReasonChar;
                            if (forwardIDs.Count > 0 && reason != forwardReason)
                                FlushForwardItems(conn, forwardIDs, forwardReason, bChangeStatus);
                            forwardReason = reason;

                            forwardIDs.Add((int)item.ItemID);
                            itemIDs.Add((int)item.ItemID);
                            // The second condition catches the last item of the list, since i is
                            // advanced only at the end of each pass.
                            if (forwardIDs.Count >= 5000 || //Deadlocks at too many otherwise
                               (i >= items.Count - 1 && forwardIDs.Count > 0))
                            {
                                FlushForwardItems(conn, forwardIDs, forwardReason, bChangeStatus);
                            }
                        }

                    }
                    //Record the unknowns
                    if (item.ReturnItemID > -1)
                    {
                        itemIDs.Add((int)item.ReturnItemID);
                        if (bChangeStatus)
                        {
                            ItemUpdateInfo info = new ItemUpdateInfo();
                            info.ItemIdentifier.ReturnItemID = item.ReturnItemID;
                            info.Reservation = EReservation.RequireNoReservation;
                            X9Update.UpdateItem(conn, info);
                        }
                    }
                    i++;
                }
                // Flushes any remainder, for example when the last item was a return item; it does
                // nothing when the list is already empty.
                FlushForwardItems(conn, forwardIDs, forwardReason, bChangeStatus);
                conn.EndTransaction(true);
                
            }
            catch
            {
                // Rolls back the open transaction and removes the saved file before rethrowing.
                conn.EndTransaction(false);
                if (fileID != -1)
                    X9Maintain.DeleteFile(conn, fileID, false);
                throw;
            }
            finally
            {
                // The invalid-items notification is raised only when invalid items are tolerated;
                // it reports iInvalidCount unless that is zero, then iNotReturnableCount.
                if(iInvalidCount > 0 || iNotReturnableCount > 0)
                {
                    if (!X9Settings.ReturnICLRequireValidItems)
                    {
                        log.LogErrorMessage($"There are {(iInvalidCount == 0 ? iNotReturnableCount : iInvalidCount)} invalid item(s) that cannot be included in the the return icl file. Please see items Waiting Review.");                      
                        Notification.Error("Return ICL - Invalid Items",log.LastMessage);
                    }
                }
                foreach(int returnFileID in returnFileIDs)
                {
                    long lReturnID = returnFileID;
                    X9Update.UpdateFile(conn, lReturnID, null, null, null,
                        null, false); //Allow updates
                }

            }
            return fileID;

        }
        /// <summary>
        /// Writes one batch of forward item IDs that share a reason. The return reason is recorded
        /// on every flush, while the status is set to Returned only with bChangeStatus. The list is
        /// cleared so the caller can keep filling the same instance.
        /// </summary>
        private static void FlushForwardItems(ConnectionInfo conn, List<int> forwardIDs, string reason, bool bChangeStatus)
        {
            if (forwardIDs.Count == 0)
                return;
            if (bChangeStatus)//Doing process temp file - don't mark items yet
                X9Update.UpdateItemStatus(conn, forwardIDs, EItemStatus.Returned);
            X9Update.UpdateLastAddendumC(conn, forwardIDs, reason);
            forwardIDs.Clear();
        }
        public static void LoProcess()
        {
            
        }

    }
}
