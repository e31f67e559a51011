/*
 * Shared plumbing for the SQL data classes. SqlOptions carries the connection, retry settings,
 * logging and trace switches that every call takes. DbCommon turns those options into executed
 * stored procedures, return-value functions and ad hoc SQL. Each Execute method opens a fresh
 * SqlConnection, adds any caller parameters and runs through the ExecuteNonQueryWithRetry
 * extension. Failures are routed to HandleException, which logs when allowed and then throws
 * X9Exception. DatabaseIsDown and DatabaseIsBusy classify exceptions by message text, LogIfSlow
 * reports statements that use a large share of their timeout, and GetOptions names its logger
 * after the calling method.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Text;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using StringEx = MelsaRia.Internal.Extensions.StringEx;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Every constructor runs Init first. The defaults (ten tries, 1000 ms between retries, logging
    /// on, tracing off, General audit type) apply unless the constructor then overrides Connection
    /// or Log.
    /// </summary>
    public class SqlOptions
    {
        /// <summary>
        /// Init creates a new ConnectionInfo. The constructors that take a ConnectionInfo replace
        /// it with the caller's object, so the options and the caller share that same reference.
        /// </summary>
        public ConnectionInfo Connection { get; set; }
        public int NumberOfTries { get; set; }
        public int WaitBetweenRetriesMs { get; set; }
        public bool TraceSQL { get; set; }
        public DBLogger Log { get; set; }
        public EAuditType AuditType { get; set; }
        public bool LogOn { get; set; }
        public bool HandleDuplicateKey { get; set; }
        public bool HandleForeignKey { get; set; }
        /// <summary>
        /// In this file only ExecuteStoredProc copies this to the command, and only when it has a
        /// value. The other Execute methods leave the SqlCommand default.
        /// </summary>
        public int? CommandTimeout { get; set; }
        public int? UserID { get; set; }

        /// <summary>
        /// Reads through Connection, so it needs Connection to be non-null.
        /// </summary>
        public string ConnectionString { get { return Connection.ConnectionString; } }

        private void Init()
        {
            Connection = new ConnectionInfo();
            NumberOfTries = 10;
            WaitBetweenRetriesMs = 1000;
            TraceSQL = false;
            LogOn = true;
            HandleDuplicateKey = false;
            HandleForeignKey = false;
            UserID = null;
            AuditType = EAuditType.General;
        }

        public SqlOptions()
        {
            Init();
        }

        public SqlOptions(string ConnectionString)
        {
            Init();
            Connection.ConnectionString =  ConnectionString;
        }

        public SqlOptions(ConnectionInfo conn)
        {
            Init();
            Connection = conn;
        }

        public SqlOptions(string ConnectionString, DBLogger log)
        {
            Init();
            Connection.ConnectionString = ConnectionString;
            Log = log;
        }

        public SqlOptions(ConnectionInfo conn, DBLogger log)
        {
            Init();
            Connection = conn;
            Log = log;
        }

    }

    public static class DbCommon
    {
        /// <summary>
        /// Looks for known messages defining a dead database
        /// </summary>
        /// <param name="ex">Exception added to retry list</param>
        /// <returns>True if database is down</returns>
        public static bool DatabaseIsDown(Exception ex)
        {
            // Uses case-sensitive substring checks on the message. Any match returns true, and
            // HandleException then reports NoDatabase without logging.
            return (
                ex.Message.Contains("The server was not found or was not accessible")
                || ex.Message.Contains("Cannot open database")
                || ex.Message.Contains("pipe has been ended")
                );
        }

        /// <summary>
        /// Looks for common messages defining a busy database
        /// </summary>
        /// <param name="ex">Exception added to retry list</param>
        /// <returns>True if database is busy or deadlock</returns>
        public static bool DatabaseIsBusy(Exception ex)
        {
            // Most checks lower-case the message first, so "Deadlock" and "DEADLOCK" both match.
            // "not accessible for queries" is compared case-sensitively. The substrings are broad:
            // any message containing "timeout" or "transport" counts as busy.
            return (
            (ex.Message.ToLower().Contains("deadlock"))
                || (ex.Message.ToLower().Contains("timeout"))
                || (ex.Message.Contains("not accessible for queries"))
                || (ex.Message.ToLower().Contains("transport"))
                || (ex.Message.ToLower().Contains("testbusy")) // used for testing deadlocks
                || (ex.Message.ToLower().Contains("cannot be committed")) // THIS CAN HAPPEN IF WE DO ANOTHER SELECT INSIDE A SELECT USING THE SAME CONNECT. MUST DISPOSE CONN BETWEEN
                || (ex.Message.ToLower().Contains("severe error occurred on the current command")) // THIS CAN HAPPEN IF WE DO ANOTHER SELECT INSIDE A SELECT USING THE SAME CONNECT. MUST DISPOSE CONN BETWEEN
                    );
        }

        internal static void LogIfSlow(string subject, Benchmark bench, int commandTimeoutSecs, string sql)
        {
            LogIfSlow(subject, EAuditType.General, bench, commandTimeoutSecs, sql);
        }

        internal static void LogIfSlow(DBLogger log, string subjectDefault, Benchmark bench, int commandTimeoutSecs, string sql)
        {
            // Falls back to subjectDefault and EAuditType.General when no logger is supplied.
            LogIfSlow(log == null ? subjectDefault : log.Subject, log == null ? EAuditType.General : log.AuditType, bench, commandTimeoutSecs, sql);
        }

        internal static void LogIfSlow(string subject, EAuditType auditType, Benchmark bench, int commandTimeoutSecs, string sql)
        {
            // Creates a fresh DBLogger named by subject on each call, rather than using a logger
            // from the caller.
            var log = new DBLogger(subject);
            try
            {
                log.ForceTechyInfo = true;
                log.AuditType = auditType;
                // The setting is a percentage, turned into a fraction here. For example, 50
                // becomes 0.5, and with a 30 second timeout the threshold is 15 seconds.
                double thresholdPercent = X9Settings.SQLMonitorPercentOfTimeout / 100.0;
                // Converts milliseconds to seconds to match thresholdTime. A 20000 ms run gives 20
                // s, which exceeds the 15 s threshold from the example above and is logged.
                var actualTime = bench.DurationMilliseconds / 1000.0;
                var thresholdTime = commandTimeoutSecs * thresholdPercent;
                log.Benchmark = bench.Duration;
                log.TechyInfo = $"CommandTimeoutSecs:{commandTimeoutSecs} ActualTimeSecs:{actualTime} ThresholdSecs:{thresholdTime} ThresholdPercent:{thresholdPercent} Sql:{sql}";
                log.ForceTechyInfo = true;
                log.AuditType = auditType;
                // A setting of 0 logs every call: the threshold becomes 0 and the second test
                // matches as well.
                if ((actualTime > thresholdTime) || (X9Settings.SQLMonitorPercentOfTimeout == 0))
                {
                    // The message carries only sql.LeftWords(4), because the full statement is
                    // already in TechyInfo. The null-conditional keeps a null sql from throwing
                    // here.
                    log.LogTechyMessage($"SQL completed successfully in {bench.Duration}. The database may be busy or the SQL is slower than expected. {sql?.LeftWords(4)}");
                }
            }
            catch (Exception ex)
            {
                // Errors while building or writing the slow-query report are caught here rather
                // than passed up to the caller.
                log.LogErrorMessage(ex, "Error logging when database is too slow");
            }
        }

        /// <summary>
        /// LogErrorMessage if option is on else just throw it if not a db issue for caller.
        /// Limited tue to the fact that calling
        /// subroutine can log too.  Handle null log.
        /// </summary>
        /// <param name="ex">Exception</param>
        /// <param name="o">Options</param>
        /// <param name="msg">Additional inf</param>
        public static void HandleException(Exception ex, SqlOptions o, string msg = "")
        {

            // Logging needs both the LogOn switch and a non-null Log. If either is missing,
            // logging is skipped without error.
            bool doLog = o.LogOn && o.Log != null;
            ResultCode rc = ResultCode.DBRetrieveError;

            // A database classified as down is not logged, and its result code is NoDatabase
            // instead of DBRetrieveError.
            if (DatabaseIsDown(ex))
            {
                doLog = false;
                rc = ResultCode.NoDatabase;
            }
            if (doLog) o.Log.LogErrorMessage(ex, msg);
            // Always throws, so the code after a caller's catch block runs only on success. The
            // message is the original exception text, a space, then msg.
            throw new X9Exception(rc,
                string.Concat(ex.Message, " ", msg));
        }

        public static SqlOptions GetOptions(ConnectionInfo conn)
        {
            var retval = new SqlOptions();
            try
            {
                // Inside a transaction, the caller's ConnectionInfo object is passed through
                // unchanged. Otherwise only its connection string is copied into a new
                // ConnectionInfo.
                if (conn.InTransaction)
                {
                    retval.Connection = conn;
                }
                else
                {
                    retval.Connection = new ConnectionInfo(conn.ConnectionString);
                }
                retval.Log = new DBLogger();
                var stackTrace = new System.Diagnostics.StackTrace();
                // Walks the stack from the innermost frame and skips every method whose name
                // contains GetOptions, so chained overloads are passed over. The first other
                // method becomes the subject after InsertSpacesBeforeCaps. For example, if LoadAll
                // calls GetOptions(), the frames GetOptions, GetOptions and LoadAll give a subject
                // built from "LoadAll".
                foreach (var frame in stackTrace.GetFrames())
                {
                    if (frame.GetMethod().Name.Contains("GetOptions")) continue;
                    retval.Log.Subject = StringEx.InsertSpacesBeforeCaps(frame.GetMethod().Name);
                    break;
                }
            }
            catch (Exception)
            {
                //ignore exception while getting options
            }
            // If anything above threw, such as a null conn, the exception is ignored. The object
            // is returned with only the fields set before the failure.
            return retval;
        }

        /// <summary>
        /// Return SQL and related options container
        /// </summary>
        /// <param name="ConnectionString">Sql Connection string</param>
        /// <returns>Get Sql and Related options</returns>
        public static SqlOptions GetOptions(string ConnectionString)
        {
            return DbCommon.GetOptions(new ConnectionInfo(ConnectionString));
        }

        public static SqlOptions GetOptions()
        {
            return DbCommon.GetOptions(new ConnectionInfo(X9Settings.ConnectionString));
        }

        /// <summary>
        /// The builder's emptiness decides the prefix: the first clause gets " SET " and later ones
        /// get a comma. For example, "A=1" then "B=2" produce " SET A=1 , B=2 ".
        /// </summary>
        public static void AppendUpdateSet(ref StringBuilder sb, string clause)
        {
            if (string.IsNullOrEmpty(sb.ToString()))
            {
                sb.AppendFormat(" SET {0} ", clause);
            }
            else
            {
                sb.AppendFormat(", {0} ", clause);
            }
        }

        /// <summary>
        /// Runs the procedure with no parameters by delegating to the overload below.
        /// </summary>
        public static int? ExecuteStoredProc(SqlOptions o, string procName)
        {
            return ExecuteStoredProc(o, procName, null);
        }

        public static int? ExecuteStoredProc(SqlOptions o, string procName, List<SqlParameter> inputParams)
        {
            int? retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(procName, cn))
                    {
                        // A null or empty list is accepted and adds no parameters.
                        if (inputParams != null && inputParams.Count > 0)
                        {
                            cmd.Parameters.AddRange(inputParams.ToArray());
                        }
                        cmd.CommandType = CommandType.StoredProcedure;
                        // When CommandTimeout is null, the SqlCommand keeps its own default
                        // timeout.
                        if (o.CommandTimeout.HasValue)
                        {
                            cmd.CommandTimeout = o.CommandTimeout.Value;
                        }
                        cn.Open();
                        retval = cmd.ExecuteNonQueryWithRetry(o);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, o);
            }
            return retval;
        }

        public static bool? ExecuteFunctionAsBool(SqlOptions o, string procName)
        {
            return ExecuteFunctionAsBool(o, procName, null);
        }

        public static bool? ExecuteFunctionAsBool(SqlOptions o, string procName, List<SqlParameter> inputParams)
        {
            bool? retval = false;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(procName, cn))
                    {
                        if (inputParams != null && inputParams.Count > 0)
                        {
                            cmd.Parameters.AddRange(inputParams.ToArray());
                        }
                        cmd.CommandType = CommandType.StoredProcedure;
                        // The procedure's return value is captured in a ReturnValue parameter
                        // added after the caller's inputs. It is converted by ValueAsBool once
                        // execution completes.
                        var rtn = SqlParameterEx.CreateAsBit("@rtn", null, ParameterDirection.ReturnValue);
                        cmd.Parameters.Add(rtn);
                        cn.Open();
                        cmd.ExecuteNonQueryWithRetry(o);
                        retval = rtn.ValueAsBool();
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, o);
            }
            return retval;
        }

        /// <summary>
        /// Expands the ItemIdentifier into parameters through GetItemParameters, then delegates.
        /// </summary>
        public static long? ExecuteFunctionAsLong(SqlOptions o, string procName, ItemIdentifier iid)
        {
            var inputParms = new List<SqlParameter>();
            inputParms.AddRange(SqlParameterEx.GetItemParameters(iid));
            return ExecuteFunctionAsLong(o, procName, inputParms);
        }

        public static long? ExecuteFunctionAsLong(SqlOptions o, string procName)
        {
            var inputParms = new List<SqlParameter>();
            return ExecuteFunctionAsLong(o, procName, inputParms);
        }

        /// <summary>
        /// Runs a SQL function (returns a LONG)
        /// </summary>
        /// <param name="o">Options</param>
        /// <param name="procName">Stored proc</param>
        /// <param name="inputParams">Optional inputs</param>
        /// <returns>Function return value</returns>
        public static long? ExecuteFunctionAsLong(SqlOptions o, string procName, List<SqlParameter> inputParams)
        {
            long? retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(procName, cn))
                    {
                        if (inputParams != null && inputParams.Count > 0)
                        {
                            cmd.Parameters.AddRange(inputParams.ToArray());
                        }
                        cmd.CommandType = CommandType.StoredProcedure;
                        var rtn = SqlParameterEx.CreateAsBit("@rtn", null, ParameterDirection.ReturnValue);
                        cmd.Parameters.Add(rtn);
                        cn.Open();
                        cmd.ExecuteNonQueryWithRetry(o);
                        retval = rtn.ValueAsLong();
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, o);
            }
            return retval;
        }

        /// <summary>
        /// Follows the same pattern as ExecuteFunctionAsLong, with the return parameter converted
        /// by ValueAsInt.
        /// </summary>
        public static int? ExecuteFunctionAsInt(SqlOptions o, string procName, List<SqlParameter> inputParams)
        {
            int? retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(procName, cn))
                    {
                        if (inputParams != null && inputParams.Count > 0)
                        {
                            cmd.Parameters.AddRange(inputParams.ToArray());
                        }
                        cmd.CommandType = CommandType.StoredProcedure;
                        var rtn = SqlParameterEx.CreateAsBit("@rtn", null, ParameterDirection.ReturnValue);
                        cmd.Parameters.Add(rtn);
                        cn.Open();
                        cmd.ExecuteNonQueryWithRetry(o);
                        retval = rtn.ValueAsInt();
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, o);
            }
            return retval;
        }

        /// <summary>
        /// Copies the collection into a list only when tracing is on. The trace is written through
        /// X9Settings.ConnectionString, not the connection in the options, under a subject prefixed
        /// "SQL_".
        /// </summary>
        public static void TraceSQL(SqlOptions o, string sql, string root, SqlParameterCollection colParams)
        {
            if (o.TraceSQL)
            {
                var inputParams = new List<SqlParameter>();
                foreach (SqlParameter p in colParams)
                {
                    inputParams.Add(p);
                }
                DBHelper.TraceSQL(X9Settings.ConnectionString, "SQL_" + root, sql, o.AuditType, inputParams);
            }
        }

        public static void TraceSQL(SqlOptions o, string sql, string root, List<SqlParameter> inputParams)
        {
            if (o.TraceSQL)
            {
                DBHelper.TraceSQL(X9Settings.ConnectionString, "SQL_" + root, sql, o.AuditType, inputParams);
            }
        }

        /// <summary>
        /// Uses the same switch and target as TraceSQL, recording the benchmark for the statement.
        /// </summary>
        internal static void TraceSQLBenchmark(SqlOptions o, string sql, string root, Benchmark bench)
        {
            if (o.TraceSQL)
            {
                DBHelper.TraceSQLBenchmark(X9Settings.ConnectionString, "SQL_" + root, sql, o.AuditType, bench);
            }
        }

        public static int? ExecuteSQL(SqlOptions o, string traceRoot, string sql)
        {
            return ExecuteSQL(o, traceRoot, sql, null);
        }

        /// <summary>
        /// Runs ad hoc text, since CommandType stays Text, with optional parameters. The statement
        /// is traced before execution and its timing after.
        /// </summary>
        public static int? ExecuteSQL(SqlOptions o, string traceRoot, string sql, List<SqlParameter> inputParams)
        {
            int? retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(sql, cn))
                    {
                        if (inputParams != null && inputParams.Count > 0)
                        {
                            cmd.Parameters.AddRange(inputParams.ToArray());
                        }
                        cn.Open();
                        TraceSQL(o, cmd.CommandText, traceRoot, inputParams);
                        // Created immediately before the call, so the benchmark handed to
                        // TraceSQLBenchmark spans the retrying execution.
                        var bench = new Benchmark();
                        retval = cmd.ExecuteNonQueryWithRetry(o);
                        TraceSQLBenchmark(o, cmd.CommandText, traceRoot, bench);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, o);
            }
            return retval;
        }

        /// <summary>
        /// Reads nullable item IDs from the current row. The ItemID column fills ForwardItemID.
        /// </summary>
        public static ItemIdentifier GetItemIdentifier(SqlDataReader rdr)
        {
            var iid = new ItemIdentifier();
            iid.CreditItemID = rdr.GetLongOrNull("CreditItemID");
            iid.ForwardItemID = rdr.GetLongOrNull("ItemID");
            iid.ReturnItemID = rdr.GetLongOrNull("ReturnItemID");
            return iid;
        }
    }
}
