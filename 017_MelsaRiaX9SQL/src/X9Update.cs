/*
 * Writes changes to X937 file, item, addendum, cash letter and bundle rows. Most methods open a
 * data context from DBHelper, build an UPDATE string with string.Format, run it and dispose the
 * context. Several trace the statement and its timing through DBHelper, and two run it through
 * RetryDBCommand. Text values placed in SQL pass through SqlEscape, and ID lists become OR chains
 * from GetUpdateSetForIDs. Structured item updates delegate to DbItem, and cash letter and bundle
 * IDs are changed through LINQ to SQL entities and SubmitChanges.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL
{
    public static class X9Update
    {
        public static void ValidateRoutingNumber(string rt)
        {
            DbItem.ValidateRoutingNumber(rt);
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. it's
        /// becomes it''s; null stays null.
        /// </summary>
        private static string SqlEscape(string s)
        {
            return s == null ? null : s.Replace("'", "''");
        }

        /// <summary>
        /// Each nullable flag is applied only when it has a value, as its own UPDATE passed to
        /// DbFile.UpdateFile with the file ID; true and false are written as 1 and 0.
        /// </summary>
        public static void UpdateFile(ConnectionInfo conn, long nFileID, bool? bFileExists, bool? bFileExported, string strExportFileName, bool? bImagesExported, 
                                      bool?bIsProcessing)
        {
            // Declared outside the try so the catch can log the statement that was last built.
            string strSQL = "";
            DBLogger Log = new DBLogger();
            try
            {
                SqlOptions opts = new SqlOptions(conn, Log);

                if (bFileExists.HasValue)
                {
                    strSQL = string.Format("UPDATE _X937_01_File SET FileExists = {0}", Convert.ToInt32(bFileExists));
                    DbFile.UpdateFile(opts, nFileID, strSQL);
                }

                if (bFileExported.HasValue)
                {
                    // Setting the export flag also records the escaped export file name and the
                    // server time, even when the flag is false.
                    strSQL = string.Format("UPDATE _X937_01_File SET FileExported = {0}, ExportFileName = '{1}', ExportDttm = GETDATE()", Convert.ToInt32(bFileExported), SqlEscape(strExportFileName));
                    DbFile.UpdateFile(opts, nFileID, strSQL);
                }

                if (bImagesExported.HasValue)
                {
                    strSQL = string.Format("UPDATE _X937_01_File SET ImagesExported = {0}, ImageExportDttm = GETDATE()", Convert.ToInt32(bImagesExported));
                    DbFile.UpdateFile(opts, nFileID, strSQL);
                }

                if (bIsProcessing.HasValue)
                {
                    strSQL = string.Format("UPDATE _X937_01_File SET IsProcessing = {0}", Convert.ToInt32(bIsProcessing));
                    DbFile.UpdateFile(opts, nFileID, strSQL);
                }

                // Runs on every call, even when all flags are null, setting CalcStatus to 1
                // through the same DbFile call.
                strSQL = "UPDATE _ItemSummary SET CalcStatus=1";
                DbFile.UpdateFile(opts, nFileID, strSQL);
                
            }
            catch (Exception ex)
            {
                // Logs the message together with the SQL, then rethrows with a bare throw so the
                // original stack trace is kept.
                Log.LogErrorMessage("Error updating file information. " + ex.Message, strSQL);
                throw;
            }

        }

        
        /// <summary>
        /// Only a one-character or empty reason gets past the length check, and the UPDATE touches
        /// only the item's internal addendum C rows.
        /// </summary>
        public static void UpdateLastAddendumC(ConnectionInfo conn, long nItemID, string strReturnReason)
        {
            if (strReturnReason.Length > 1)
            {
                throw new Exception(string.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
            }

          
            X9SQLDataContext db = DBHelper.GetContext(conn);

            string strSQL = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ItemID ={1}", SqlEscape(strReturnReason), nItemID);
            db.ExecuteCommand(strSQL);

            db.Dispose();
        }


        /// <summary>
        /// Joins the IDs as an OR chain, e.g. [3, 7] with ItemID gives ItemID = 3 OR ItemID = 7; an
        /// empty list gives an empty string. Callers wrap the result in parentheses so it combines
        /// with other WHERE terms.
        /// </summary>
        private static string GetUpdateSetForIDs(List<int> IDs, string strIDFieldName)
        {
            StringBuilder sb = new StringBuilder();

            bool bIsFirst = true;
            foreach (int i in IDs)
            {
                if (bIsFirst == false)
                {
                    sb.Append(" OR ");
                }
                bIsFirst = false;
                sb.AppendFormat("{0} = {1}", strIDFieldName, i);
            }

            return sb.ToString();
        }

        /// <summary>
        /// ReturnDateTime is set to the server time whatever status is written. The statement is
        /// traced before it runs, and the benchmark started just before execution is traced
        /// afterwards.
        /// </summary>
        public static void UpdateItemStatus(ConnectionInfo conn, List<int> ItemIDs, EItemStatus eStatus)
        {
            X9SQLDataContext db = DBHelper.GetContext(conn);

            string strSQL = string.Format("UPDATE _X937_25_Item SET ItemStatus = {0}, ReturnDateTime=GETDATE() WHERE ({1})", 
                (int)eStatus, GetUpdateSetForIDs(ItemIDs, "ItemID"));

            DBHelper.TraceSQL(conn.ConnectionString, "ItemStatus", strSQL, EAuditType.GeneralItem, null);
            Benchmark b = new Benchmark();
            db.ExecuteCommand(strSQL);
            DBHelper.TraceSQLBenchmark(conn.ConnectionString, "ItemStatus", strSQL, EAuditType.GeneralItem, b);   

            db.Dispose();
        }

        /// <summary>
        /// Same update as the single-item overload, but with a null check and with RetryDBCommand
        /// set to 10 retries 100 ms apart. The connection is closed after the context is disposed.
        /// </summary>
        public static void UpdateLastAddendumC(ConnectionInfo conn, List<int> ItemIDs, string strReturnReason)
        {
            if (strReturnReason == null)
            {
                throw new Exception("Return reason is not set");
            }

            if (strReturnReason.Length > 1)
            {
                throw new Exception(string.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
            }


            X9SQLDataContext db = DBHelper.GetContext(conn);

            string strSQL = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ({1})",
                SqlEscape(strReturnReason), GetUpdateSetForIDs(ItemIDs, "ItemID"));

            DBHelper.TraceSQL(conn.ConnectionString, "UpdateLastAddendumC", strSQL, EAuditType.GeneralItem, null);
            RetryDBCommand retry = new RetryDBCommand();
            retry.NumberOfRetries = 10;
            retry.WaitBetweenRetriesMs = 100;
            retry.Log = new DBLogger("Update Addendum C");
            Benchmark b = new Benchmark();
            retry.ExcuteCommandWithRetry(strSQL, db);
            DBHelper.TraceSQLBenchmark(conn.ConnectionString, "UpdateLastAddendumC", strSQL, EAuditType.GeneralItem, b);

            db.Dispose();
            conn.Close();
        }

        /// <summary>
        /// Applies one status and return reason to the items of a file, optionally only duplicates,
        /// and skips items listed in _InUse. The char reason is converted to a string and escaped.
        /// </summary>
        public static void UpdateItemsInFile(string strConn, long nFileID, EItemStatus eItemStatus, char cMarkedForReturnReason,
            string rt, bool bDuplicatesOnly)
        {
            ConnectionInfo conn = new ConnectionInfo(strConn);
            DbItem.ValidateRoutingNumber(rt);

            X9SQLDataContext db = DBHelper.GetContext(conn);

            string strSetRoutingNum;
            // With no routing number, ManualReturnRoutingNum is left as it is.
            if (rt == null)
            {
                strSetRoutingNum = string.Format("SET ItemStatus = {0}, MarkedForReturnReason = '{1}'", (int)eItemStatus, SqlEscape(cMarkedForReturnReason.ToString()));
            }
            else
            {
                strSetRoutingNum = string.Format("SET ItemStatus = {0}, MarkedForReturnReason = '{1}', ManualReturnRoutingNum = '{2}'", (int)eItemStatus, SqlEscape(cMarkedForReturnReason.ToString()), SqlEscape(rt));
            }

            StringBuilder sbSql = new StringBuilder();
            // UPDATE ... FROM with joins up to the cash letter limits the update to items of the
            // given file.
            sbSql.AppendFormat(
                "UPDATE _X937_25_Item {0} FROM _X937_25_Item AS I " +  
                "INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID " +
                "INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID " + 
                "WHERE C.FileID = {1} ",
                strSetRoutingNum,
                nFileID);

            // The text before this ends with a space, so this condition and the _InUse clause
            // append cleanly.
            if (bDuplicatesOnly)
            {
                sbSql.AppendFormat("AND (IsMicrDuplicate = 1 OR IsImageDuplicate = 1)");
            }

            // Items present in _InUse are left unchanged.
            sbSql.Append(" AND NOT EXISTS (SELECT ItemID FROM _InUse WHERE ItemID = I.ItemID)");

            DBHelper.TraceSQL(strConn, "UpdateItemsInFile", sbSql.ToString(), EAuditType.GeneralItem, null);

            RetryDBCommand retry = new RetryDBCommand();
            retry.NumberOfRetries = 10;
            retry.WaitBetweenRetriesMs = 100;
            retry.Log = new DBLogger("Update Items In File");
            Benchmark b = new Benchmark();
            retry.ExcuteCommandWithRetry(sbSql.ToString(), db);
            DBHelper.TraceSQLBenchmark(strConn, "UpdateItemsInFile", sbSql.ToString(), EAuditType.GeneralItem, b);

            db.Dispose();
            conn.Close();
        }


        /// <summary>
        /// The log subject is built from the item type name. On failure the error is logged and the
        /// exception rethrown.
        /// </summary>
        public static void UpdateItem(ConnectionInfo conn, ItemUpdateInfo info)
        {
            DBLogger Log = new DBLogger();
            try
            {
                Log.Subject = "Update " + info.ItemIdentifier.ItemType.ToString().InsertSpacesBeforeCaps();
                Log.Item = info.ItemIdentifier;

                SqlOptions opts = DbCommon.GetOptions(conn);
                DbItem.UpdateItem(opts, info);
            }
            catch (Exception ex)
            {
                Log.LogType = ELogType.Error;
                Log.Message = string.Format("Unable to {0}. {1}", Log.Subject, ex.Message);
                Log.TechyInfo = ex.Message;
                Log.LogMessage();
                throw;
            }
        }

        /// <summary>
        /// Same logging pattern as the overload above, with the subject prefixed UpdateEx and the
        /// work done by DbItem.UpdateItemEx.
        /// </summary>
        public static void UpdateItem(ConnectionInfo conn, ItemUpdateExInfo info)
        {
            DBLogger Log = new DBLogger();
            try
            {
                Log.Subject = "UpdateEx " + info.ItemIdentifier.ItemType.ToString().InsertSpacesBeforeCaps();
                Log.Item = info.ItemIdentifier;

                SqlOptions opts = DbCommon.GetOptions(conn);
                DbItem.UpdateItemEx(opts, info);
            }
            catch (Exception ex)
            {
                Log.LogType = ELogType.Error;
                Log.Message = string.Format("Unable to {0}. {1}", Log.Subject, ex.Message);
                Log.TechyInfo = ex.Message;
                Log.LogMessage();
                throw;
            }
        }

        /// <summary>
        /// -1 marks an unset cash letter key, and a null X937 ID is rejected before any database
        /// access.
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

                X9SQLDataContext db = DBHelper.GetContext(conn);

                // Single throws when no row or more than one row has this CLID; the no-row case is
                // turned into a clearer message below.
                _X937_10_CashLetter rCL = db._X937_10_CashLetters.Single(i => i.CLID == nCLID);
                rCL.CashLetterID = strCashLetterID;
                db.SubmitChanges();
                db.Dispose();
            }
            catch (Exception ex)
            {
                // Matches the LINQ message for an empty sequence and replaces it with a new
                // exception that is not logged; all other errors are logged and rethrown.
                if (ex.Message == "Sequence contains no elements")
                {
                    throw new Exception("Cash Letter does not exist");
                }
                axLogging.LogErrorMessage(ex);
                throw;
            }

            
            
        }

        /// <summary>
        /// Same pattern as UpdateCashLetter, applied to the bundle's X937BundleID through its
        /// BundleID key.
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

                X9SQLDataContext db = DBHelper.GetContext(conn);

                _X937_20_Bundle rB = db._X937_20_Bundles.Single(i => i.BundleID == nBundleID);
                rB.X937BundleID = strBundleID;
                db.SubmitChanges();
                db.Dispose();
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
    }
}
