/*
 * Writes status changes for X9 files, items, addendum C records, cash letters and bundles to the
 * database. Most methods build SQL text with string.Format, doubling single quotes in string
 * values, and run it on a data context from DBHelper. The list-based addendum update and the
 * whole-file item update go through RetryDBCommand set to 10 retries 100 ms apart; they trace the
 * SQL before running and its timing after. Lists of item ids become an OR chain from
 * GetUpdateSetForIDs. Cash letter and bundle changes load their row with LINQ Single, and the item
 * updates hand off to DbItem with error logging.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Linq;
using System.Text;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Adjust;
using MelsaRia.X9SQL.X9DatabaseClasses;
using MelsaRia.X9SQL.Properties;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9Lib.X9CriticalError;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Update
{
    public static class X9Update
    {
        #region Public API

        /// <summary>
        /// Thin wrapper so classes such as ReturnException can reach DbItem's routing number check.
        /// </summary>
        public static void ValidateRoutingNumber(string rt)
        {
            DbItem.ValidateRoutingNumber(rt);
        }

        /// <summary>
        /// Each flag that has a value sends its own UPDATE through DbFile.UpdateFile with the file
        /// id. Only the supplied flags change; null flags are skipped.
        /// </summary>
        public static void UpdateFile(ConnectionInfo conn, long nFileID,
                                      bool? bFileExists, bool? bFileExported, string strExportFileName,
                                      bool? bImagesExported, bool? bIsProcessing)
                                      
        {
            // Declared outside the try so the catch can log the statement that was running when
            // the failure happened.
            string strSQL = "";
            var log = new DBLogger();

            try
            {
                var so = new SqlOptions(conn, log);

                if (bFileExists.HasValue)
                {
                    // Convert.ToInt32 turns the boxed bool into 1 or 0 for the column.
                    strSQL = string.Format("UPDATE _X937_01_File SET FileExists = {0}",
                                           Convert.ToInt32(bFileExists));
                    DbFile.UpdateFile(so, nFileID, strSQL);
                }

                if (bFileExported.HasValue)
                {
                    // A null export file name is stored as an empty string, and the export time
                    // comes from the server's GETDATE().
                    strSQL = string.Format(
                        "UPDATE _X937_01_File SET FileExported = {0}, ExportFileName = '{1}', ExportDttm = GETDATE()",
                        Convert.ToInt32(bFileExported), (strExportFileName ?? "").Replace("'", "''"));
                    DbFile.UpdateFile(so, nFileID, strSQL);
                }

                if (bImagesExported.HasValue)
                {
                    strSQL = string.Format("UPDATE _X937_01_File SET ImagesExported = {0}, ImageExportDttm = GETDATE()", Convert.ToInt32(bImagesExported));
                    DbFile.UpdateFile(so, nFileID, strSQL);
                }

                if (bIsProcessing.HasValue)
                {
                    strSQL = string.Format("UPDATE _X937_01_File SET IsProcessing = {0}", Convert.ToInt32(bIsProcessing));
                    DbFile.UpdateFile(so, nFileID, strSQL);
                }

                // Runs on every call, even when all flags are null, setting CalcStatus to 1 on
                // _ItemSummary through the same helper and file id.
                strSQL = "UPDATE _ItemSummary SET CalcStatus=1";
                DbFile.UpdateFile(so, nFileID, strSQL);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage("Error updating file information. " + ex.Message, strSQL);
                throw;
            }
        }

        /// <summary>
        /// The reason must be at most one character, so an empty string passes and a null one
        /// throws on Length. The WHERE clause matches every internal addendum C row of the item.
        /// </summary>
        public static void UpdateLastAddendumC(ConnectionInfo conn, long nItemID, string strReturnReason)
        {
            if (strReturnReason.Length > 1)
            {
                throw new Exception(string.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
            }

            X9SQLDataContext dc = DBHelper.GetContext(conn);

            var strSQL = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ItemID ={1}",
                                                 strReturnReason.Replace("'", "''"), nItemID);

            dc.ExecuteCommand(strSQL);
            dc.Dispose();
        }

        /// <summary>
        /// Joins the ids with OR; for example [3, 7] with "ItemID" gives "ItemID = 3 OR ItemID =
        /// 7". An empty list gives an empty string, leaving WHERE () in the callers' statements.
        /// </summary>
        private static string GetUpdateSetForIDs(List<int> IDs, string strIDFieldName )
        {
            StringBuilder sb = new StringBuilder();

            bool bFirst = true;
            foreach (int nID in IDs)
            {
                if (!bFirst) { sb.Append(" OR "); }
                bFirst = false;
                sb.AppendFormat("{0} = {1}", strIDFieldName, nID);
            }

            return sb.ToString();
        }

        /// <summary>
        /// All listed items change in one statement; the SQL is traced before it runs and again
        /// with its elapsed time after.
        /// </summary>
        public static void UpdateItemStatus(ConnectionInfo conn, List<int> ItemIDs, EItemStatus eStatus)
        {
            X9SQLDataContext dc = DBHelper.GetContext(conn);

            var strSQL = string.Format("UPDATE _X937_25_Item SET ItemStatus = {0} WHERE ({1})",
                                        (int)eStatus, GetUpdateSetForIDs(ItemIDs, "ItemID"));

            DBHelper.TraceSQL(conn.ConnectionString, "ItemStatus", strSQL, EAuditType.GeneralItem, null);

            var benchmark = new Benchmark();
            dc.ExecuteCommand(strSQL);
            DBHelper.TraceSQLBenchmark(conn.ConnectionString, "ItemStatus", strSQL, EAuditType.GeneralItem, benchmark);

            dc.Dispose();
        }

        /// <summary>
        /// Same length rule as the single-item overload, applied to all listed items in one
        /// statement run through the retry helper; the connection is closed at the end.
        /// </summary>
        public static void UpdateLastAddendumC(ConnectionInfo conn, List<int> ItemIDs, string strReturnReason)
        {
            if (strReturnReason.Length > 1)
            {
                throw new Exception(string.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
            }

            X9SQLDataContext dc = DBHelper.GetContext(conn);

            var strSQL = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ({1})",
                                                 strReturnReason.Replace("'", "''"), GetUpdateSetForIDs(ItemIDs, "ItemID"));

            DBHelper.TraceSQL(conn.ConnectionString, "UpdateLastAddendumC", strSQL, EAuditType.GeneralItem, null);

            RetryDBCommand rd = new RetryDBCommand();
            rd.NumberOfRetries = 10;
            rd.WaitBetweenRetriesMs = 100;
            rd.Log = new DBLogger("Update Addendum C");
            var benchmark   = new Benchmark();

            rd.ExcuteCommandWithRetry(strSQL, dc);

            DBHelper.TraceSQLBenchmark(conn.ConnectionString, "UpdateLastAddendumC", strSQL, EAuditType.GeneralItem, benchmark);

            dc.Dispose();
            conn.Close();
        }

        /// <summary>
        /// Sets status and return reason on every item of one file, found by joining item to bundle
        /// to cash letter on the file id. The routing number is validated first; when it is null,
        /// the manual return routing number column is left unchanged.
        /// </summary>
        public static void UpdateItemsInFile(string strConn, long nFileID, EItemStatus eItemStatus, 
                                                char cMarkedForReturnReason,
                                                string rt, bool bDuplicatesOnly)
        {
            ConnectionInfo cn = new ConnectionInfo(strConn);
            DbItem.ValidateRoutingNumber(rt);
            X9SQLDataContext dc = DBHelper.GetContext(cn);

            string strSQL;

            if (rt == null)
            {
                strSQL = string.Format("SET ItemStatus = {0}, MarkedForReturnReason = '{1}'",
                                                         (int)eItemStatus, cMarkedForReturnReason.ToString().Replace("'", "''"));
            }
            else
            {
                strSQL = string.Format(
                    "SET ItemStatus = {0}, MarkedForReturnReason = '{1}', ManualReturnRoutingNum = '{2}'",
                    (int)eItemStatus, cMarkedForReturnReason.ToString().Replace("'", "''"), rt.Replace("'", "''"));
            }

            StringBuilder sb = new StringBuilder();
            // Uses the UPDATE ... FROM form so the joins decide which _X937_25_Item rows change.
            sb.AppendFormat("UPDATE _X937_25_Item {0} FROM _X937_25_Item AS I INNER JOIN ", strSQL);
            sb.Append("_X937_20_Bundle AS B ON B.BundleID = I.BundleID INNER JOIN ");
            sb.AppendFormat("_X937_10_CashLetter AS C ON C.CLID = B.CLID WHERE C.FileID = {0} ", nFileID);

            // Limits the change to items flagged as MICR or image duplicates.
            if (bDuplicatesOnly)
            {
                sb.AppendFormat("AND (IsMicrDuplicate = 1 OR IsImageDuplicate = 1)");
            }
            // Make sure that items are not in use this is like a lock
            // Shouldn't be a issue but this was an issue with some customers
            sb.Append(" AND NOT EXISTS (SELECT ItemID FROM _InUse WHERE ItemID = I.ItemID)");

            DBHelper.TraceSQL(strConn, "UpdateItemsInFile", sb.ToString(), EAuditType.GeneralItem, null);

            RetryDBCommand rd = new RetryDBCommand();
            rd.NumberOfRetries = 10;
            rd.WaitBetweenRetriesMs = 100;
            rd.Log = new DBLogger("Update Items In File");

            var benchmark = new Benchmark();
            rd.ExcuteCommandWithRetry(sb.ToString(), dc);
            DBHelper.TraceSQLBenchmark(strConn, "UpdateItemsInFile", sb.ToString(), EAuditType.GeneralItem, benchmark);

            dc.Dispose();
            cn.Close();
        }

        /// <summary>
        /// Delegates to DbItem.UpdateItem. The logger is filled in only so that an error entry
        /// names the item; nothing is logged on success.
        /// </summary>
        public static void UpdateItem(ConnectionInfo conn, ItemUpdateInfo info)
        {
            var log = new DBLogger();

            try
            {
                log.Subject = "Update " + StringEx.InsertSpacesBeforeCaps(info.ItemIdentifier.ItemType.ToString());
                log.Item = info.ItemIdentifier;
                DbItem.UpdateItem(DbCommon.GetOptions(conn), info);
            }
            catch (Exception ex)
            {
                log.LogType  = ELogType.Error;
                log.Message  = string.Format("Unable to {0}. {1}", log.Subject, ex.Message);
                log.TechyInfo = ex.Message;
                log.LogMessage();
                throw;
            }
        }

        /// <summary>
        /// Same pattern as the other overload, using DbItem.UpdateItemEx for the extended update
        /// info.
        /// </summary>
        public static void UpdateItem(ConnectionInfo conn, ItemUpdateExInfo info)
        {
            var log = new DBLogger();

            try
            {
                log.Subject = "UpdateEx " + StringEx.InsertSpacesBeforeCaps(info.ItemIdentifier.ItemType.ToString());
                log.Item = info.ItemIdentifier;
                DbItem.UpdateItemEx(DbCommon.GetOptions(conn), info);
            }
            catch (Exception ex)
            {
                log.LogType = ELogType.Error;
                log.Message = string.Format("Unable to {0}. {1}", log.Subject, ex.Message);
                log.TechyInfo = ex.Message;
                log.LogMessage();
                throw;
            }
        }

        /// <summary>
        /// -1 stands for an unset cash letter id. Single loads the one row with that id, and
        /// SubmitChanges writes the new X937 cash letter id back.
        /// </summary>
        public static void UpdateCashLetter(ConnectionInfo conn, long nCLID, string strCashLetterID)
        {
            try
            {
                if (nCLID == -1)
                {
                    throw new Exception("Cash letter id is not set");
                }
                if (strCashLetterID == null)
                {
                    throw new Exception("X937 Cash letter id is not set");
                }

                X9SQLDataContext dc = DBHelper.GetContext(conn);
                _X937_10_CashLetter x9Cash = dc._X937_10_CashLetters.Single(i => i.CLID == nCLID);
                x9Cash.CashLetterID = strCashLetterID;
                dc.SubmitChanges();
                dc.Dispose();
            }
            catch (Exception ex)
            {
                // Single's empty-sequence message means no row has that id. This case is rethrown
                // with a clearer message and not logged, while other errors are logged and
                // rethrown.
                if (ex.Message == "Sequence contains no elements")
                {
                    throw new Exception("Cash Letter does not exist");
                }

                axLogging.LogErrorMessage(ex);
                throw;
            }

        }

        /// <summary>
        /// Same pattern as UpdateCashLetter, applied to the bundle's X937 bundle id.
        /// </summary>
        public static void UpdateBundleID(ConnectionInfo conn, long nBundleID, string strBundleID)
        {
            try
            {
                if (nBundleID == -1)
                {
                    throw new Exception("Bundle id is not set");
                }
                if (strBundleID == null)
                {
                    throw new Exception("X937 Bundle id is not set");
                }

                X9SQLDataContext dc = DBHelper.GetContext(conn);
                _X937_20_Bundle x9Bundle = dc._X937_20_Bundles.Single(i => i.BundleID == nBundleID);
                x9Bundle.X937BundleID = strBundleID;
                dc.SubmitChanges();
                dc.Dispose();
            }
            catch (Exception ex)
            {
                if (ex.Message == "Sequence contains no elements")
                {
                    throw new Exception("Bundle does not exist");
                }

                axLogging.LogErrorMessage(ex);
                throw;
            }

        }
        #endregion Public API
    }
}
