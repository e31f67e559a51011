/*
 * Writes, counts, purges and pages log entries through stored procedures and one inline count
 * query. Each call opens its own SqlDatabaseProvider inside a using block, so calls share nothing
 * but the connection string from BaseRepository. Add fills defaults into the caller's LogEntry
 * before sending it, and it reports failure through its return value and an appended message
 * instead of throwing. Delete and IsIdle pass exceptions to SqlDatabaseProvider.HandleException,
 * while the read methods let them propagate. The public Get returns one page of entries plus a
 * total row count, and it uses the private Get to map each reader row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.DataAccess;

namespace ElroRia.Data.Persistence
{
    public class LogRepository : BaseRepository
    {
        /// <summary>
        /// Stored procedure names used by the methods below; GetUserActivityCount uses inline SQL
        /// instead.
        /// </summary>
        private const string AddProcedure = "spLogAdd";
        private const string IdleCountProcedure = "spLogCountForIsIdle";
        private const string DeleteProcedure = "spLogDelete";
        private const string GetProcedure = "spLogGet";

        public LogRepository(string connectionString) : base(connectionString)
        { }

        public LogRepository() 
        { }

        /// <summary>
        /// Returns true only when the procedure hands back a positive id. The caller's object is
        /// changed in place: defaults for UserId, FileId, LogType and AuditType, the new LogId and,
        /// on failure, the extended Message are all written back to p.
        /// </summary>
        public bool Add(LogEntry p)
        {
            var added = false;
            try
            {
                if (p.UserId == null)
                {
                    // A missing user is filled from UserManager with the same connection string,
                    // so this call can reach the database before the insert does.
                    p.UserId = new UserManager(ConnectionString).GetCurrentUserId();
                }
                // Both -1 and 0 are treated as "no file" and stored as null; for example, FileId 0
                // reaches the procedure as a null @FileId.
                if (p.FileId == -1 || p.FileId == 0 || p.FileId == null)
                {
                    p.FileId = null;
                }
                // These defaults are needed because LogType.Value and AuditType.Value are read
                // below, and .Value on a null nullable throws.
                if (p.LogType == null)
                {
                    p.LogType = LogType.Information;
                }
                if (p.AuditType == null)
                {
                    p.AuditType = AuditType.General;
                }

                using (var sd = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sd.LogOn = false;
                    sd.CreateCommand(AddProcedure, CommandType.StoredProcedure);
                    sd.AddParameter(SqlParameterEx.CreateAsInt("@UserId", p.UserId, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsBigInt("@ItemId", p.ItemId, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsBigInt("@BatchId", p.BatchId, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsBigInt("@FileId", p.FileId, ParameterDirection.Input));

                    sd.AddParameter(SqlParameterEx.CreateAsInt("@LogType", (int)p.LogType.Value, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@Subject", p.Subject, 256, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@Message", p.Message, 1024, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsInt("@AuditType", (int)p.AuditType.Value, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@AuditBefore", p.AuditBefore, 8000, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@AuditAfter", p.AuditAfter, 8000, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsBit("@IncludeInAuditCount", p.IncludeInAuditCount, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@Computer", p.Computer, 50, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@Source", p.Source, 50, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@Benchmark", p.Benchmark, 1024, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsVarChar("@TechyInfo", p.TechyInfo, 8000, ParameterDirection.Input));
                    // Adds the output id parameter that is read back as "@Id" after execution.
                    sd.AddParameter(SqlParameterEx.IDParamAsLong());
                    sd.ExecuteNonQuery();
                    // A null id means the call completed but returned no id; the message is
                    // extended and written to axLogging so it is not lost.
                    p.LogId = sd.OutputAsLong("@Id");
                    if (p.LogId == null)
                    {
                        p.Message += "  Database is not available for logging this message. ";
                        axLogging.LogErrorMessage(p.Message);
                    }
                    // This is a lifted comparison: a null LogId compares false, so added is true
                    // only for ids of 1 or more.
                    added = p.LogId > 0;
                }
            }
            catch (Exception exp)
            {
                // Any failure, including one thrown by UserManager above, is swallowed here; the
                // error text is appended to the caller's Message and the method returns false.
                p.Message += "  Database is not available for logging this message. " + exp.Message;  
                axLogging.LogErrorMessage("Database is not available for logging this message", exp);
                added = false;
            }

            return added;
        }

        public int Delete(DateTime dtOld)
        {
            long? rowsDeleted = 0;
            // The same Purge logger is attached to the provider and passed to HandleException, so
            // both success and failure report through it.
            var logit = new Logger(AuditType.Purge);
            try
            {
                using (var sd = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sd.Log = logit;
                    sd.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);
                    sd.AddParameter(SqlParameterEx.CreateAsDateTime("@OldDate", dtOld));
                    rowsDeleted = sd.ExecuteNonQuery();
                }
            }
            catch (Exception exp)
            {
                SqlDatabaseProvider.HandleException(exp, logit);
            }
            // rowsDeleted stays 0 if the call fails before it is assigned, and a null count also
            // becomes 0; the long is narrowed to int by a cast.
            return (int)(rowsDeleted ?? 0);
        }

        public bool IsIdle(int seconds)
        {
            var isIdle = false;
            var lg = new Logger();
            try
            {
                using (var sd = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sd.LogOn = true;
                    sd.Log = lg;
                    sd.CreateCommand(IdleCountProcedure, CommandType.StoredProcedure); 
                    sd.AddParameter(SqlParameterEx.CreateAsInt("@Seconds", seconds, ParameterDirection.Input));
                    sd.AddParameter(SqlParameterEx.CreateAsInt("@LogCount", seconds, ParameterDirection.InputOutput));
                    sd.ExecuteNonQuery();
                    // @LogCount is InputOutput, so the value read here is whatever the procedure
                    // left in it after execution.
                    var cnt = sd.OutputAsInt("@LogCount");
                    isIdle = (cnt == 0);
                }
            }
            catch (Exception exp)
            {
                SqlDatabaseProvider.HandleException(exp, lg); 
            }
            return isIdle;
        }

        public List<LogEntry> Get(LogCriteria crit, out int TotalRowCount)
        {
            var _datalog = new List<LogEntry>();
            TotalRowCount = 0;

            // handle multiple logtypes
            List<int> logTypes = new List<int>(crit.LogTypeList.Count);
            // Enum values are converted to ints for the IntegerTableType wrapper; an empty
            // LogTypeList still produces a table parameter, just with no rows.
            foreach (LogType t in crit.LogTypeList)
            {
                logTypes.Add((int)t);
            }
            IntegerTableType logItbl = new IntegerTableType(logTypes);

            // handle multiple audit types
            List<int> auditTypes = new List<int>(crit.AuditTypeList.Count);
            foreach (AuditType a in crit.AuditTypeList)
            {
                auditTypes.Add((int)a);
            }
            IntegerTableType auditItbl = new IntegerTableType(auditTypes);

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (sq.Command != null)
                {
                    sq.AddParameter(SqlParameterEx.CreateAsInt("@StartRow", crit.StartRow, ParameterDirection.Input));
                    sq.AddParameter(SqlParameterEx.CreateAsInt("@PageSize", crit.PageSize, ParameterDirection.Input));
                    sq.AddParameter(SqlParameterEx.CreateAsDateTime("@StartDate", crit.StartDateTime));
                    sq.AddParameter(SqlParameterEx.CreateAsDateTime("@EndDate", crit.EndDateTime));
                    sq.AddParameter(SqlParameterEx.CreateAsBigInt("@Sequence", crit.Sequence, ParameterDirection.Input));
                    sq.AddParameter(SqlParameterEx.CreateAsVarChar("@BatchName", crit.BatchName));
                    sq.AddParameter(SqlParameterEx.CreateAsVarChar("@MessagePiece", crit.MessagePiece));

                    // table-valued
                    sq.AddParameter("@LogTypeList", System.Data.SqlDbType.Structured, logItbl.IdTable, "IntegerTableType", System.Data.ParameterDirection.Input); // Must have the name of the structure for table-valued params (@TypeList) 
                    sq.AddParameter("@AuditTypeList", System.Data.SqlDbType.Structured, auditItbl.IdTable, "IntegerTableType", System.Data.ParameterDirection.Input); 
                    sq.AddParameter(SqlParameterEx.CreateAsInt("@RowCount", 0, ParameterDirection.InputOutput));

                    // The reader runs on the raw Command, so all rows are consumed before any
                    // output parameter is looked at.
                    using (var reader = sq.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // crit.MoreDetail decides whether the wide text columns are copied
                            // into each entry.
                            _datalog.Add(Get(reader, crit.MoreDetail));
                        }
                    }

                    // Output parameters of a SqlCommand are filled only after its reader is
                    // closed, so @RowCount has to be read after the using block above; 0 is passed
                    // to OutputAsInt as the fallback value.
                    TotalRowCount = sq.OutputAsInt("@RowCount", 0);
                }
            }

            return _datalog;
        }

        /// <summary>
        /// Maps one row by column name, so the procedure's result set must supply each name used
        /// here. LogType and AuditType are given 0 as their GetInt fallback, and RowNumber is given
        /// -1.
        /// </summary>
        private static LogEntry Get(IDataReader reader, bool moreDetail)
        {
            var p = new LogEntry();

            p.Message = reader.GetStringOrEmpty("Message");
            p.Subject = reader.GetStringOrEmpty("Subject");
            p.LogDateTime = reader.GetDateTimeOrNull("LogDateTime");
            p.LogType = (LogType)reader.GetInt("LogType", 0);
            p.AuditType = (AuditType)reader.GetInt("AuditType", 0);
            p.BatchId = reader.GetLongOrNull("BatchId");
            p.ItemId = reader.GetLongOrNull("ItemId");
            p.FileId = reader.GetLongOrNull("FileId");
            // Without moreDetail, the six detail fields keep whatever a new LogEntry starts with.
            if (moreDetail)
            {
                p.Benchmark = reader.GetStringOrEmpty("Benchmark");
                p.TechyInfo = reader.GetStringOrEmpty("TechyInfo");
                p.Computer = reader.GetStringOrEmpty("Computer");
                p.Source = reader.GetStringOrEmpty("Source");
                p.AuditBefore = reader.GetStringOrEmpty("AuditBefore");
                p.AuditAfter = reader.GetStringOrEmpty("AuditAfter");
            }
            // Guards the case where a new LogEntry has no Context, so the four context fields
            // below can be set.
            if (p.Context == null)
            {
                p.Context = new LogEntryContext();
            }
            p.Context.BatchName = reader.GetStringOrEmpty("BatchName");
            p.Context.UserName = reader.GetStringOrEmpty("UserName");
            p.Context.RowNumber = reader.GetInt("RowNumber", -1);
            p.Context.Sequence = reader.GetLongOrNull("Sequence");
            return p;
        }

        /// <summary>
        /// The idea behind this function is just to see how many log items of type Viewing a file
        /// </summary>
        public int GetUserActivityCount(DateTime startTime)
        {
            int iCount = 0;
            // Inline SQL filtered on fixed numeric AuditType and LogType codes and a Message
            // prefix of "Viewing"; only the start date is a parameter.
            string qry = "select count(id) as NumLogs from Log where LogDateTime > @StartDate and AuditType = 100 and LogType = 0 and Message LIKE 'Viewing%'";   

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(qry, CommandType.Text); 
                if (sq.Command != null)
                {
                    // Only the date part is sent: a startTime of 14:30 counts entries logged after
                    // midnight of that day, and the comparison is strictly greater than.
                    sq.AddParameter(SqlParameterEx.CreateAsDateTime("@StartDate", startTime.Date));

                    using (var reader = sq.Command.ExecuteReader())
                    {
                        // A count query returns one row; iCount stays 0 if no row is read, and 0
                        // is also the GetInt fallback for NumLogs.
                        if (reader.Read())
                        {
                            iCount = reader.GetInt("NumLogs", 0); 
                        }
                    }
                }
            }

            return iCount;
        }
    }
}
