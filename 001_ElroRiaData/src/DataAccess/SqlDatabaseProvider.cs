/*
 * Wraps one SQL Server connection and a current command, built from a configured connection
 * string, and runs that command with retries when the exception message looks like a busy or
 * deadlocked server. Callers create a command with CreateCommand, add parameters, call one Execute
 * method, read any output parameters, and finally call Dispose, which releases both the command
 * and the connection. Retry count, wait time and command timeout are read from appSettings on
 * every access and fall back to fixed defaults. Errors are classified only by the text of the
 * exception message. ExecuteNonQuery and ExecuteScalar turn a final failure into an AmcException,
 * while ExecuteReader logs and rethrows the original exception.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading;

namespace ElroRia.Data.DataAccess
{
	public class SqlDatabaseProvider : IDisposable
	{
		/// <summary>
		/// Default invariant name passed to DbProviderFactories.GetFactory; CreateCommand casts the
		/// created connection to SqlConnection, so the factory must produce one.
		/// </summary>
		public const string SQLProviderName = "System.Data.SqlClient";
		/// <summary>
		/// Name of the connectionStrings entry used by the parameterless constructor.
		/// </summary>
		public const string ElroRiaConnectionString = "ElroRia";
		/// <summary>
		/// Key that ColumnEncryptionEnabled searches for in the connection string; the search is
		/// case-sensitive.
		/// </summary>
		public const string ColumnEncryptionSetting = "Column Encryption Setting";

		/// <summary>
		/// Created unopened in the constructor, opened on demand by CreateCommand or
		/// ExecuteNonQuery, and closed and disposed by Dispose.
		/// </summary>
		public DbConnection Connection { get; private set; }
		/// <summary>
		/// Replaced by each CreateCommand call; the AddParameter, Execute and Output methods all
		/// act on it, so CreateCommand must run first.
		/// </summary>
		public DbCommand Command { get; private set; }
		public string ConnectionString { get; private set; }
		public Logger Log { get; set; }
		public AuditType AuditType { get; set; }
		public bool IsColumnEncryptionEnabled { get; private set; }

		/// <summary>
		/// When true, every Execute method requires Log to be set and throws at entry otherwise.
		/// </summary>
		public bool LogOn { get; set; }

		/// <summary>
		/// Only ExecuteNonQuery reads these two flags; it then returns -2 or -3 instead of
		/// throwing.
		/// </summary>
		public bool HandleDuplicateKey { get; set; }                // Set to true to handle duplicate keys in this class
		public bool HandleForeignKey { get; set; }                  // Set to true to handle foriegn keys in this class
		/// <summary>
		/// Read from appSettings on every access; a missing or non-numeric value such as "abc"
		/// gives 60 seconds.
		/// </summary>
		public static int DatabaseCommandTimeout
		{
			get
			{
				if (int.TryParse(ConfigurationManager.AppSettings["DatabaseCommandTimeout"], out int timeout))
				{
					return timeout;
				}
				else
				{
					return 60;
				}
			}
		}
		/// <summary>
		/// Total attempts, not extra retries: the default 10 allows at most 9 waits between
		/// attempts.
		/// </summary>
		public static int NumberOfTries
		{
			get
			{
				if (int.TryParse(ConfigurationManager.AppSettings["DatabaseNumberOfTries"], out int tries))
				{
					return tries;
				}
				else
				{
					return 10;
				}
			}
		}
		/// <summary>
		/// With the defaults of 10 tries and 100 ms, a command that stays busy sleeps for up to 900
		/// ms in total, plus the time the attempts themselves take.
		/// </summary>
		public static int WaitBetweenRetriesMs
		{
			get
			{
				if (int.TryParse(ConfigurationManager.AppSettings["DatabaseWaitBetweenRetriesMs"], out int waitMs))
				{
					return waitMs;
				}
				else
				{
					return 100;
				}
			}
		}
		public static bool TraceSQL
		{
			get
			{
				if (bool.TryParse(ConfigurationManager.AppSettings["TraceSQL"], out bool traceSQL))
				{
					return traceSQL;
				}
				else
				{
					return false;
				}
			}
		}
		public int? UserID { get; set; } // User ID of current logged on user

        /// <summary>
        /// A name with no configured entry makes the indexer return null, so reading
        /// ConnectionString throws.
        /// </summary>
        public static string GetConnectionStringByName(string name = ElroRiaConnectionString)
        {
            return ConfigurationManager.ConnectionStrings[name].ConnectionString;
        }

        public SqlDatabaseProvider() : this(GetConnectionStringByName(), SQLProviderName)
        {
        }

        public SqlDatabaseProvider(string connectionString, string providerName = SQLProviderName)
        {
            // Checked before ColumnEncryptionEnabled runs, because that method calls IndexOf on
            // the string.
            if (string.IsNullOrWhiteSpace(connectionString))
            {
                throw new Exception("The database connection string must be specified.");
            }

            this.ConnectionString = connectionString;
            this.IsColumnEncryptionEnabled = ColumnEncryptionEnabled(this.ConnectionString);

            // The connection is only created here; it is opened later, by CreateCommand.
            Connection = CreateDbConnection(connectionString, providerName);

            // CreateDbConnection returns null when the factory yields no connection; that case is
            // turned into an exception here.
            if (Connection == null)
            {
                throw new InvalidOperationException("Cannot open a database connection to the ElroRia SQL database.");
            }

            HandleDuplicateKey = false;
            HandleForeignKey = false;
        }

        public void CreateCommand(string commandText, CommandType? commandType = null, int? timeoutInSeconds = null)
        {
            // Cleared first so that, if the connection check throws, no command from an earlier
            // call is left behind.
            this.Command = null;
            if (this.Connection == null)
            {
                throw new InvalidOperationException("The database connection to the ElroRia SQL database is not open.");
            }

            // The connection is opened only if it is closed and then stays open across later
            // commands until Dispose.
            this.Command = new SqlCommand(commandText, (SqlConnection)this.Connection);
            if (this.Command.Connection.State == ConnectionState.Closed)
            {
                this.Command.Connection.Open();
            }

            if (commandType != null)
            {
                this.Command.CommandType = (CommandType)commandType;
            }

            // A null timeout uses the configured DatabaseCommandTimeout; in ADO.NET a value of 0
            // means no time limit.
            this.Command.CommandTimeout = timeoutInSeconds != null ? (int)timeoutInSeconds : DatabaseCommandTimeout;
        }

        public void AddParameter(SqlParameter parameter)
        {
            this.Command.Parameters.Add(parameter);
        }

        public void AddParameter(string parameterName, DbType dbType, object parameterValue, ParameterDirection parameterDirection = ParameterDirection.Input)
        {
            // The parameter comes from the command's own CreateParameter, and SqlClient maps the
            // given DbType to its matching SqlDbType.
            var parameter = (SqlParameter)this.Command.CreateParameter();
            parameter.ParameterName = parameterName;
            parameter.DbType = dbType;
            parameter.Value = parameterValue;
            parameter.Direction = parameterDirection;
            this.Command.Parameters.Add(parameter);
        }

        /// <summary>
        /// TypeName is needed for SqlDbType.Structured, where it names the server-side table type
        /// of a table-valued parameter.
        /// </summary>
        public void AddParameter(string parameterName, SqlDbType sqlDataType, object parameterValue, string typeName, ParameterDirection parameterDirection = ParameterDirection.Input)
        {
            var parameter = (SqlParameter)this.Command.CreateParameter();
            parameter.ParameterName = parameterName;
            parameter.SqlDbType = sqlDataType;
            parameter.Value = parameterValue;
            parameter.Direction = parameterDirection;
            parameter.TypeName = typeName;
            this.Command.Parameters.Add(parameter);
        }

		public SqlDataAdapter CreateDataAdapter()
		{
			// The adapter uses the current command as its select command, so CreateCommand and any
			// AddParameter calls must come before this.
			var adapter = new SqlDataAdapter((SqlCommand)this.Command)
			{
				SelectCommand = { CommandType = this.Command.CommandType }
			};

			return adapter;
		}

        /// <summary>
        /// Matches fixed English message fragments, so it works on any exception type, not only
        /// SqlException.
        /// </summary>
        public static bool DatabaseIsDown(Exception ex)
        {
            return (ex.Message.Contains("The server was not found or was not accessible") ||
                    ex.Message.Contains("Cannot open database") ||
                    ex.Message.Contains("pipe has been ended"));
        }

        public static bool DatabaseIsBusy(Exception ex)
        {
            // Every fragment except "not accessible for queries" is compared in lower case, so
            // "Timeout expired" and "deadlocked" both count as busy.
            return (ex.Message.ToLower().Contains("deadlock") ||
                    ex.Message.ToLower().Contains("timeout") ||
                    ex.Message.Contains("not accessible for queries") ||
                    ex.Message.ToLower().Contains("transport") ||       // this error should retry
                    ex.Message.ToLower().Contains("testbusy") ||
                    ex.Message.ToLower().Contains("cannot be committed") ||
                    ex.Message.ToLower().Contains("severe error occurred on the current command")); // this error should retry
        }

        /// <summary>
        /// Message-based, like DatabaseIsBusy; ExecuteNonQuery uses it only when HandleDuplicateKey
        /// is set.
        /// </summary>
        public static bool IsDuplicateKey(Exception ex)
        {
            return ex.Message.ToLower().Contains("duplicate key");
        }

        public static bool IsForeignKey(Exception ex)
        {
            return ex.Message.ToLower().Contains("foreign key");
        }

        public long? OutputAsLong(string param)
        {
            // The string indexer on SqlParameterCollection throws for an unknown name, so the name
            // is looked up first. A DBNull output value is treated as no value.
            IDataParameter output = this.Command.Parameters.Contains(param) ? (IDataParameter)this.Command.Parameters[param] : null;

            if (output == null || output.Value == DBNull.Value)
            {
                return null;
            }

            // Unboxing needs a boxed long: an output parameter declared as DbType.Int64 holding 42
            // returns 42, but one that holds a boxed int throws InvalidCastException.
            return (long)output.Value;

        }

        /// <summary>
        /// Same lookup as above, but a missing parameter or a DBNull value gives defaultValue
        /// instead of null.
        /// </summary>
        public long OutputAsLong(string param, long defaultValue)
        {
            IDataParameter output = this.Command.Parameters.Contains(param) ? (IDataParameter)this.Command.Parameters[param] : null;

            if (output == null || output.Value == DBNull.Value)
            {
                return defaultValue;
            }

            return (long)output.Value;

        }

        public int? OutputAsInt(string param)
        {
            IDataParameter output = this.Command.Parameters.Contains(param) ? (IDataParameter)this.Command.Parameters[param] : null;

            if (output == null || output.Value == DBNull.Value)
            {
                return null;
            }

            // Requires a boxed int, so the parameter should be declared as Int32.
            return (int)output.Value;

        }

        public int OutputAsInt(string param, int defaultValue)
        {
            IDataParameter output = this.Command.Parameters.Contains(param) ? (IDataParameter)this.Command.Parameters[param] : null;

            if (output == null || output.Value == DBNull.Value)
            {
                return defaultValue;
            }

            return (int)output.Value;
        }

        /// <summary>
        /// Always throws an AmcException whose text is the original message, a space and msg; the
        /// code is NoDatabase when DatabaseIsDown matches and DBRetrieveError otherwise.
        /// </summary>
        public static void HandleException(Exception ex, Logger log, string msg = "")
        {
            bool logOn = (log != null);
            AmcResultCode resultCode = AmcResultCode.DBRetrieveError;

            if (DatabaseIsDown(ex))
            {
                logOn = false; // don't access database logger
                resultCode = AmcResultCode.NoDatabase;
            }

            if (logOn)
            {
                log.LogErrorMessage(ex, msg);
            }

            throw new AmcException(resultCode, ex.Message + " " + msg);
        }

        /// <summary>
        /// Adds the current CommandText to the logger's TechyInfo before the static overload logs
        /// it, so Command must not be null here.
        /// </summary>
        public void HandleException(Exception ex, string msg = "")
        {
            if (this.LogOn && this.Log != null)
            {
                this.Log.TechyInfo += " CommandText:" + this.Command.CommandText;
            }

            HandleException(ex, (this.LogOn && this.Log != null) ? this.Log : null, msg);
        }

        public string ParameterText()
        {
            string parameterText = "";

            return parameterText;
        }

        /// <summary>
        /// Returns the affected row count, -2 or -3 for a handled duplicate or foreign key error,
        /// and -1 only when NumberOfTries is zero or less and the loop never runs.
        /// </summary>
        public long ExecuteNonQuery()
        {
            if (this.LogOn && this.Log == null)
            {
                throw new Exception("Logger object is not set");
            }

            int rows = -1;

            try
            {
                for (int i = 0; i < NumberOfTries; i++)
                {
                    try
                    {
                        // Unlike ExecuteReader and ExecuteScalar, this method reopens a closed
                        // connection before each attempt.
                        if (this.Command.Connection.State == ConnectionState.Closed)
                        {
                            // Log is only used when LogOn is set, since Log may be null otherwise.
                            if (this.LogOn)
                            {
                                this.Log.LogTechyMessage("Reopening connection");
                            }
                            this.Command.Connection.Open();
                        }

                        rows = this.Command.ExecuteNonQuery();

                        break;
                    }
                    catch (SqlException ex)
                    {
                        if (DatabaseIsBusy(ex))
                        {
                            // On the last attempt, for example i = 9 with 10 tries, the busy error
                            // is rethrown to the outer catch.
                            if (i >= NumberOfTries - 1)
                            {
                                throw;
                            }

                            if (this.LogOn)
                            {
                                this.Log.TechyInfo = $"ExecuteNonQueryWithRetry CommandTimeoutSecs:{this.Command.CommandTimeout} Info:{ex.Message} Sql:{this.Command.CommandText} {ParameterText()} ";
                                if (NumberOfTries == 1)
                                {
                                    this.Log.LogTechyMessage("Database is busy.");
                                }
                                else
                                {
                                    this.Log.LogTechyMessage($"Database is busy. Attempt {i + 1} failed.  Trying again in {WaitBetweenRetriesMs}ms...");
                                }
                            }

                            Thread.Sleep(WaitBetweenRetriesMs);  // wait and try again
                        }
                        else
                        {
                            // Errors that are not busy errors are never retried; they are either
                            // mapped to a sentinel row count or rethrown.
                            if (this.HandleDuplicateKey && IsDuplicateKey(ex))
                            {
                                // We are going to handle this duplicate key so
                                // return -2 so the caller of this function knows what happened.
                                rows = -2;
                                break;
                            }
                            else if (this.HandleForeignKey && IsForeignKey(ex))
                            {
                                // We are going to handle this foriegn key so
                                // return -3 so the caller of this function knows what happened.
                                rows = -3;
                                break;
                            }
                            else
                            {
                                throw;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        throw;
                    }
                }
            }
            catch (Exception ex)
            {
                // HandleException always throws, so the caller receives an AmcException rather
                // than the SqlException.
                HandleException(ex);
                throw;
            }

            return rows;
        }

        /// <summary>
        /// The caller owns the returned reader and must dispose it; the connection is not reopened
        /// here if it was closed.
        /// </summary>
        public IDataReader ExecuteReader()
        {
            if (this.LogOn && this.Log == null)
            {
                throw new Exception("Logger object is not set");
            }

            IDataReader rdr = null;

            try
            {
                for (int i = 0; i < NumberOfTries; i++)
                {
                    try
                    {
                        // The reader is executed on each pass until it succeeds or the tries run out.
                        rdr = Command.ExecuteReader();
                        break;
                    }
                    catch (Exception ex)
                    {
                        if (DatabaseIsBusy(ex))
                        {
                            if (i >= NumberOfTries - 1)
                            {
                                throw;
                            }

                            // The first failed attempt is not logged; busy messages are written
                            // from the second attempt on.
                            if (i > 0 && this.LogOn)
                            {
                                this.Log.LogTechyMessage($"Database is busy for DataReader. Attempt {i + 1} failed.  Trying again in {WaitBetweenRetriesMs}ms...");
                            }
                            Thread.Sleep(WaitBetweenRetriesMs);  // wait and try again
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike the other Execute methods, this one does not call HandleException, so the
                // original exception reaches the caller.
                if (this.LogOn)
                {
                    string msg = $"Error getting reading data reader. {ex.Message}";
                    this.Log.LogErrorMessage(msg);
                }
                throw;
            }

            return rdr;
        }

        /// <summary>
        /// Returns the first column of the first row, or null when the query returns no rows.
        /// </summary>
        public object ExecuteScalar()
        {
            if (this.LogOn && this.Log == null)
            {
                throw new Exception("Logger object is not set");
            }

            object returnValue = null;

            try
            {
                for (int i = 0; i < NumberOfTries; i++)
                {
                    try
                    {
                        returnValue = this.Command.ExecuteScalar();
                        break;
                    }
                    catch (Exception ex)
                    {
                        if (DatabaseIsBusy(ex))
                        {
                            if (i >= NumberOfTries - 1)
                            {
                                throw;
                            }

                            if (this.LogOn)
                            {
                                // Writes TechyInfo through Log.LogEntry, whereas ExecuteNonQuery
                                // writes Log.TechyInfo directly.
                                this.Log.LogEntry.TechyInfo = $"ExecuteScalarWithRetry CommandTimeoutSecs:{this.Command.CommandTimeout} Info:{ex.Message} Sql:{this.Command.CommandText} {ParameterText()} ";
                                this.Log.LogTechyMessage($"Database is busy. Attempt {i + 1} failed.  Trying again in {WaitBetweenRetriesMs}ms...");
                            }

                            Thread.Sleep(WaitBetweenRetriesMs);  // wait and try again
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex);
                throw;
            }

            return returnValue;
        }

        /// <summary>
        /// The command is disposed before the connection is closed and disposed.
        /// </summary>
        public void Dispose()
        {
            if (Command != null)
            {
                Command.Dispose();
            }

            if (Connection != null)
            {
                Connection.Close();
                Connection.Dispose();
            }
        }

        public string BulkInsert(DataTable stagingData, string toTableName)
        {
            throw new Exception("Bulk Insert not supported");
        }

        /// <summary>
        /// Returns null for a blank string or when the factory returns null; errors from the
        /// factory are wrapped with their message as the reason.
        /// </summary>
        private DbConnection CreateDbConnection(string connectionString, string providerName = SQLProviderName)
        {
            DbConnection connection = null;

            if (!string.IsNullOrWhiteSpace(connectionString))
            {
                try
                {
                    DbProviderFactory factory = DbProviderFactories.GetFactory(providerName);
                    connection = factory.CreateConnection();

                    if (connection != null)
                    {
                        connection.ConnectionString = connectionString;
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception($"Cannot create a connection to the database.  Reason: {ex.Message}.");
                }
            }

            return connection;
        }

        private bool ColumnEncryptionEnabled(string connectionString)
        {
            bool isColumnEncryptionEnabled = false;

            int encryptionSettingIndex = connectionString.IndexOf(ColumnEncryptionSetting);
            if (encryptionSettingIndex >= 0)
            {
                // For "Column Encryption Setting=Enabled;Database=d" the substring splits on '='
                // to "Enabled;Database", which lowercases to "enabled;database" and so counts as
                // enabled.
                string encryptionSetting = connectionString.Substring(encryptionSettingIndex).Split('=')[1].Trim().ToLower();
                isColumnEncryptionEnabled = encryptionSetting.Contains("enabled");
            }

            return isColumnEncryptionEnabled;
        }
    }
}
