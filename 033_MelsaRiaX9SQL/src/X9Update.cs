/*
 * Static helpers that write status changes to file, item, addendum, cash-letter and bundle
 * records. Most build UPDATE statements as strings, doubling single quotes in text values, and run
 * them through a data context or through the DbFile and DbItem helpers. The bulk item updates
 * trace their SQL before running, trace the timing after, and go through RetryDBCommand with 10
 * retries spaced 100 ms apart. The item and record updates log failures and rethrow them to the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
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
		/// Each nullable flag that has a value sends its own UPDATE; a null flag leaves its column
		/// untouched. The statements carry no WHERE clause here; nFileID is passed alongside to
		/// DbFile.UpdateFile.
		/// </summary>
		public static void UpdateFile(ConnectionInfo conn, long nFileID, bool? bFileExists, bool? bFileExported, 
						string strExportFileName, bool? bImagesExported, bool? bIsProcessing)
		{
			string sql = "";
            DBLogger sqlLog = new DBLogger();
			try
			{
                SqlOptions o = new SqlOptions(conn, sqlLog);
				if (bFileExists.HasValue)
				{
					// Convert.ToInt32 on a bool? that has a value gives 1 for true and 0 for
					// false.
					sql = string.Format("UPDATE _X937_01_File SET FileExists = {0}", Convert.ToInt32(bFileExists));
					DbFile.UpdateFile(o, nFileID, sql);
				}
				if (bFileExported.HasValue)
				{
					// A null export name is stored as an empty string, and quotes are doubled, so
					// "a'b.x9" is written as 'a''b.x9'.
					sql = string.Format("UPDATE _X937_01_File SET FileExported = {0}, ExportFileName = '{1}', ExportDttm = GETDATE()", Convert.ToInt32(bFileExported), (strExportFileName ?? "").Replace("'", "''"));
                    DbFile.UpdateFile(o, nFileID, sql);
				}
				if (bImagesExported.HasValue)
				{
					sql = string.Format("UPDATE _X937_01_File SET ImagesExported = {0}, ImageExportDttm = GETDATE()", Convert.ToInt32(bImagesExported));
                    DbFile.UpdateFile(o, nFileID, sql);
				}
                if (bIsProcessing.HasValue)
                {
                    sql = string.Format("UPDATE _X937_01_File SET IsProcessing = {0}", Convert.ToInt32(bIsProcessing));
                    DbFile.UpdateFile(o, nFileID, sql);
                }

				// Runs on every call, even when all flags are null.
				sql = "UPDATE _ItemSummary SET CalcStatus=1";
                DbFile.UpdateFile(o, nFileID, sql);
			}
			catch (Exception ex)
			{
                // sql holds the last statement attempted, so the log shows the one that failed.
                sqlLog.LogErrorMessage("Error updating file information. " + ex.Message, sql);
				throw;
			}
		}

		public static void UpdateLastAddendumC(ConnectionInfo conn, long nItemID, string strReturnReason)
		{
			// A null reason throws at this Length check, while an empty string passes and stores
			// ''.
			if (strReturnReason.Length > 1)
			{
				throw new Exception(String.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
			}

			X9SQLDataContext db = DBHelper.GetContext(conn);
			string sql = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ItemID ={1}", strReturnReason.Replace("'", "''"), nItemID);
			db.ExecuteCommand(sql);
			db.Dispose();
		}

		/// <summary>
		/// Joins the ids into an OR chain: [3, 7] with "ItemID" gives "ItemID = 3 OR ItemID = 7".
		/// An empty list gives "", leaving empty parentheses in the callers' WHERE.
		/// </summary>
		static private string GetUpdateSetForIDs(List<int> IDs, string strIDFieldName)
		{
			StringBuilder sb = new StringBuilder();
			bool bFirst = true;

			foreach (int n in IDs)
			{
				if (bFirst == false)
					sb.Append(" OR ");
				bFirst = false;

				sb.AppendFormat("{0} = {1}", strIDFieldName, n);
			}
			return sb.ToString();
		}

		public static void UpdateItemStatus(ConnectionInfo conn, List<int> ItemIDs, EItemStatus eStatus)
		{
			X9SQLDataContext db = DBHelper.GetContext(conn);
			// ReturnDateTime is stamped for every status written, not only for returns.
			string sql = string.Format("UPDATE _X937_25_Item SET ItemStatus = {0}, ReturnDateTime=GETDATE() WHERE ({1})", (int)eStatus, GetUpdateSetForIDs(ItemIDs, "ItemID"));

			// Traced before execution with no benchmark, then traced again with timing afterward.
			DBHelper.TraceSQL(conn.ConnectionString, "ItemStatus", sql, EAuditType.GeneralItem, null);
            Internal.Benchmark b = new MelsaRia.Internal.Benchmark();
			db.ExecuteCommand(sql);
            DBHelper.TraceSQLBenchmark(conn.ConnectionString, "ItemStatus", sql, EAuditType.GeneralItem, b);
			db.Dispose();
		}

		public static void UpdateLastAddendumC(ConnectionInfo conn, List<int> ItemIDs, string strReturnReason)
		{
			if (strReturnReason == null)
			{
				throw new Exception("Return reason is not set");
			}
			if (strReturnReason.Length > 1)
			{
				throw new Exception(String.Format("Return Reason ({0}) can only be 1 character.", strReturnReason));
			}

			X9SQLDataContext db = DBHelper.GetContext(conn);
			string sql = string.Format("UPDATE _X937_28_AddendumC  SET ReturnReason = '{0}' where IsInternal = 1 AND ({1})", 
				strReturnReason.Replace("'", "''"), GetUpdateSetForIDs(ItemIDs, "ItemID"));

			DBHelper.TraceSQL(conn.ConnectionString, "UpdateLastAddendumC", sql, EAuditType.GeneralItem, null);

			// Up to 10 retries, 100 ms apart, before the failure reaches the caller.
			RetryDBCommand cmd = new RetryDBCommand();
			cmd.NumberOfRetries = 10;
			cmd.WaitBetweenRetriesMs = 100;
			cmd.Log = new DBLogger("Update Addendum C");

            Internal.Benchmark b = new MelsaRia.Internal.Benchmark();
			cmd.ExcuteCommandWithRetry(sql, db);

			DBHelper.TraceSQLBenchmark(conn.ConnectionString, "UpdateLastAddendumC", sql, EAuditType.GeneralItem, b);

			db.Dispose();
			// This overload closes the caller's connection info as well as disposing the context.
			conn.Close();
		}

		public static void UpdateItemsInFile( string strConn, long nFileID, EItemStatus eItemStatus, char cMarkedForReturnReason, string rt, bool bDuplicatesOnly)
		{
		    ConnectionInfo connInfo = new ConnectionInfo(strConn);

            DbItem.ValidateRoutingNumber(rt);
            
            X9SQLDataContext db = DBHelper.GetContext(connInfo);

			// A quote character is doubled so the SQL literal stays valid; any other character is
			// inserted as is.
			string strReason = cMarkedForReturnReason == '\'' ? "''" : cMarkedForReturnReason.ToString();
			string strSet;
			// With rt null, ManualReturnRoutingNum is left unchanged.
			if (rt == null)
				strSet = string.Format("SET ItemStatus = {0}, MarkedForReturnReason = '{1}'", (int)eItemStatus, strReason);
			else
				strSet = string.Format("SET ItemStatus = {0}, MarkedForReturnReason = '{1}', ManualReturnRoutingNum = '{2}'", (int)eItemStatus, strReason, rt.Replace("'", "''"));
	
			StringBuilder sql = new StringBuilder();
			// UPDATE ... FROM with joins limits the update to items in cash letters of this file.
			sql.AppendFormat("UPDATE _X937_25_Item {0} FROM _X937_25_Item AS I INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID WHERE C.FileID = {1} ", 
						strSet, nFileID);
			if (bDuplicatesOnly)
				sql.AppendFormat("AND (IsMicrDuplicate = 1 OR IsImageDuplicate = 1)");

			// Items listed in _InUse are skipped.
			sql.Append(" AND NOT EXISTS (SELECT ItemID FROM _InUse WHERE ItemID = I.ItemID)");

			DBHelper.TraceSQL(strConn, "UpdateItemsInFile", sql.ToString(), EAuditType.GeneralItem, null);

			RetryDBCommand cmd = new RetryDBCommand();
			cmd.NumberOfRetries = 10;
			cmd.WaitBetweenRetriesMs = 100;
			cmd.Log = new DBLogger("Update Items In File");

            Internal.Benchmark b = new MelsaRia.Internal.Benchmark();
			cmd.ExcuteCommandWithRetry(sql.ToString(), db);
			DBHelper.TraceSQLBenchmark(strConn, "UpdateItemsInFile", sql.ToString(), EAuditType.GeneralItem, b);
			db.Dispose();
            connInfo.Close();
		}

		public static void UpdateItem(ConnectionInfo conn, ItemUpdateInfo info)
		{
            DBLogger sqlLog = new DBLogger();
			try
			{
                // The log subject is the item type name with spaces inserted before capitals; the
                // same subject goes into the error message.
                sqlLog.Subject = "Update " + MelsaRia.Internal.Extensions.StringEx.InsertSpacesBeforeCaps(info.ItemIdentifier.ItemType.ToString());
                sqlLog.Item = info.ItemIdentifier;
                DbItem.UpdateItem(DbCommon.GetOptions(conn), info);
			}
			catch (Exception ex)
			{
                sqlLog.LogType = ELogType.Error;
                sqlLog.Message = string.Format("Unable to {0}. {1}", sqlLog.Subject, ex.Message);
                sqlLog.TechyInfo = ex.Message;
                sqlLog.LogMessage();
                
                throw;
			}
		}

        public static void UpdateItem(ConnectionInfo conn, ItemUpdateExInfo info)
        {
            DBLogger sqlLog = new DBLogger();
            try
            {
                sqlLog.Subject = "UpdateEx " + MelsaRia.Internal.Extensions.StringEx.InsertSpacesBeforeCaps(info.ItemIdentifier.ItemType.ToString());
                sqlLog.Item = info.ItemIdentifier;
                DbItem.UpdateItemEx(DbCommon.GetOptions(conn), info);
            }
            catch (Exception ex)
            {
                sqlLog.LogType = ELogType.Error;
                sqlLog.Message = string.Format("Unable to {0}. {1}", sqlLog.Subject, ex.Message);
                sqlLog.TechyInfo = ex.Message;
                sqlLog.LogMessage();

                throw;
            }
        }

		public static void UpdateCashLetter(ConnectionInfo conn, long nCLID, string strCashLetterID)
		{
			try
			{
				// -1 is treated as "not set" and rejected before any database access.
				if (nCLID == -1)
					throw new Exception("Cash letter id is not set");
				if (strCashLetterID == null)
					throw new Exception("X937 Cash letter id is not set");

				X9SQLDataContext db = DBHelper.GetContext(conn);
				// Single throws when no cash letter matches, or when more than one does.
				db._X937_10_CashLetters.Single(i => i.CLID == nCLID).CashLetterID = strCashLetterID;
				db.SubmitChanges();
				db.Dispose();
			} catch (Exception ex)
			{
				// Matches on the message text. The "not found" case is rethrown as a friendly
				// exception without logging; other errors are logged and rethrown.
				if ( ex.Message == "Sequence contains no elements")
				{
					throw new Exception("Cash Letter does not exist");
				}

				MelsaRia.Internal.axLogging.LogErrorMessage(ex);
				throw;
			}
		}

		public static void UpdateBundleID(ConnectionInfo conn, long nBundleID, string strBundleID)
		{
			try
			{
				if (nBundleID == -1)
					throw new Exception("Bundle id is not set");
				if (strBundleID == null)
					throw new Exception("X937 Bundle id is not set");

				X9SQLDataContext db = DBHelper.GetContext(conn);
				db._X937_20_Bundles.Single(i => i.BundleID == nBundleID).X937BundleID = strBundleID;
				db.SubmitChanges();
				db.Dispose();
			}
			catch (Exception ex)
			{
				if (ex.Message == "Sequence contains no elements")
				{
					throw new Exception("Bundle does not exist");
				}

				MelsaRia.Internal.axLogging.LogErrorMessage(ex);
				throw;
			}
		}
	}
}
