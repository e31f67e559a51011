/*
 * Writes to and maintains the _DBLog table. Params gathers one entry's fields with defaults.
 * LogInsert normalises file ids, fills in a missing user id and file reference, and calls the
 * insert procedure. DeleteLog removes old rows of one log type in paced blocks, and IsIdle counts
 * recent audit rows to judge whether the database is in use. LogInsert builds its own SqlOptions
 * from the connection string with LogOn cleared.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    //Cut from X9/DBLog

    internal static class DbLog
    {
        /// <summary>
        /// LogType and AuditType default to Information and General, and the text fields start as
        /// empty strings. UserName and Computer are read fresh on each access from
        /// DbUser.CurrentUserName and the machine name, and callers cannot set them.
        /// </summary>
        public class Params //shim class
        {
            public ELogType? LogType { get; set; } = ELogType.Information;
            public EAuditType? AuditType { get; set; } = EAuditType.General;
            public ItemIdentifier Item { get; set; }
            public int? UserID { get; set; }
            public int? ItemCategoryID { get; set; }
            public long? FileRef { get; set; }
            public long? FileID { get; set; }

            public string Subject { get; set; } = "";
            public string Source { get; set; }
            public string Message { get; set; } = "";
            public string Benchmark { get; set; } = "";
            public string TechyInfo { get; set; } = "";
            public string AuditBefore { get; set; }
            public string AuditAfter { get; set; }
            public bool IncludeInAuditCount { get; set; } = false;
            public string UserName { get { return DbUser.CurrentUserName; } }
            public string Computer { get { return System.Environment.MachineName; } }
        }

        //We are currently out of the main x9 library because otherwise we would have to import over half
        //the main library for just one database call
        static public void LogInsert(string ConnectionString, Params p)
        {
            try
            {
                var o = new SqlOptions(ConnectionString);
                o.LogOn = false; //don't log it.

                // LogInsert changes p directly, so after the call the caller's Params object holds
                // the resolved user id and file values.
                if (p.UserID == null)
                    p.UserID = DbUser.GetUserID(o);

                // Both -1 and 0 mean "no file" and become null. For example, FileID 0 with no
                // FileRef leaves the reference null, and @FileRef is sent as null.
                if (p.FileID == -1 || p.FileID == 0)
                    p.FileID = null;

                if (p.FileRef == -1 || p.FileRef == 0)
                    p.FileRef = null;

                // The file reference is looked up from FileID only when the caller gave none.
                // FileID itself is never sent to the procedure.
                if (p.FileRef == null && p.FileID != null && p.FileID != -1)
                {
                    p.FileRef = DbFile.GetFileRef(ConnectionString, o, p.FileID);
                }

                using (var con = new SqlConnection(ConnectionString))
                using (var cmd = new SqlCommand("_DBLog_INSERT", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Computer", p.Computer, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Source", p.Source, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", p.UserID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", p.ItemCategoryID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Subject", p.Subject, 256, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Message", p.Message, 1024, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Benchmark", p.Benchmark, 1024, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@TechyInfo", p.TechyInfo, 6144, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileRef", p.FileRef, ParameterDirection.Input));
                    // The forward, return and credit ids come from the item identifier. A null
                    // Item sends null for all three.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemID", p.Item == null ? null : p.Item.ForwardItemID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", p.Item == null ? null : p.Item.ReturnItemID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CreditItemID", p.Item == null ? null : p.Item.CreditItemID, ParameterDirection.Input));
                    // AuditType and LogType are cast from nullable values, so setting either to
                    // null throws here. The general catch then turns that into an appended message
                    // instead of an insert.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@AuditType", (int)p.AuditType, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AuditBefore", p.AuditBefore, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AuditAfter", p.AuditAfter, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IncludeInAuditCount", p.IncludeInAuditCount, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@LogType", (int)p.LogType));
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    con.Open();
                    SqlCommandEx.ExecuteScalarWithRetry(cmd, o);
                }
            }
            catch (X9Exception wex)
            {
                // An X9Exception is rethrown as a plain Exception whose text is "Result. Message",
                // and its original type is lost. Any other exception is not rethrown. Its text is
                // appended to p.Message so the caller can see the entry was not written.
                throw new Exception(string.Format("{0}. {1}", wex.Result, wex.Message));
            }
            catch (Exception exc)
            {
                p.Message += "  Database is not available for logging this message. " + exc.Message;
            }
        }

        /// <summary>//Does not log. Deletes the _DBLog table specific to the log type</summary>
        public static int DeleteLog(SqlOptions o, DateTime dtOld, ELogType logType, int blockSize, int timesToDelete, int waitMs)
        {
            // Runs up to timesToDelete rounds. Each round deletes at most blockSize rows of
            // logType dated at or before dtOld, then sleeps waitMs. Example: blockSize 1000,
            // timesToDelete 5 and 2500 matching rows delete 1000, 1000, then 500, which is below
            // blockSize and stops the loop. That gives a total of 2500 with two sleeps.
            int delAmtTotal = 0;

            for (var timesCount = 0; timesCount < timesToDelete; timesCount++)
            {
                try
                {
                    string sql = @"DELETE TOP (@Top) FROM _DBLog WHERE LogDateTime <= @OldDate and LogType = @LogType";

                    var sqlParams = new System.Collections.Generic.List<SqlParameter>();
                    sqlParams.Add(SqlParameterEx.CreateAsDateTime("@OldDate", dtOld));
                    sqlParams.Add(SqlParameterEx.CreateAsInt("@Top", blockSize, ParameterDirection.Input));
                    sqlParams.Add(SqlParameterEx.CreateAsInt("@LogType", (int)logType, ParameterDirection.Input));

                    // A null count adds zero to the total. Comparing null with blockSize is false,
                    // so a null round does not stop the loop; it sleeps and tries again.
                    int? delBlockAmt = DbCommon.ExecuteSQL(o, "DeleteLog", sql, sqlParams);
                    delAmtTotal += delBlockAmt ?? 0;

                    if (delBlockAmt < blockSize) //was under the threshold so there is no more to delete
                        break;

                    Thread.Sleep(waitMs);
                }
                catch (Exception exc)
                {
                    // If HandleException does not rethrow, the loop moves to the next round and
                    // skips that round's sleep.
                    DbCommon.HandleException(exc, o);
                }
            }
            return delAmtTotal;
        }

        /// <summary>since the database can be accessed by many users at once, this function tells us
        /// it is not being currently used</summary>
        public static bool IsIdle(SqlOptions o, int seconds)
        {
            // Starts false, so an error reports the database as busy. The seconds value is
            // formatted into the SQL text; 300 gives DATEADD(SECOND, -300, GETDATE()), measured on
            // the server clock. Only audit rows with AuditType above zero, other than
            // ClientAppStart, count toward activity.
            bool bIdle = false;
            try
            {
                string sql = string.Format("SELECT COUNT(LogID) AS LogCount FROM _DBLog WHERE LogDateTime > DATEADD(SECOND, -{0}, GETDATE()) AND AuditType > 0 AND AuditType <> {1}"
                                               , seconds
                                               , (int)EAuditType.ClientAppStart);
                using (var con = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(sql, con))
                    {
                        con.Open();
                        using (var dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                        {
                            while (dr.Read())
                            {
                                // COUNT returns a single row, so this reads it once and reports
                                // idle only when no matching rows were found; a null count is read
                                // as 0.
                                bIdle = dr.GetInt("LogCount", 0) == 0;
                                break;
                            }
                        }
                    }
                }

            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return bIdle;
        }
    }
}
