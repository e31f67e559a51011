/*
 * Defs holds name-to-value lookup tables for several enums. SqlCommandEx wraps SqlCommand
 * execution with retries, logging and output-parameter reading, all driven by one SqlOptions
 * object. The execute methods retry while DbCommon reports the database busy, sleeping
 * WaitBetweenRetriesMs between attempts. A failure that leaves the retry loop goes through
 * HandleException and is rethrown. Insert calls go through ExecuteNonQueryWithRetry and then read
 * the new id with OutputAsLong.
 */
using MelsaRia.Internal;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Threading;
namespace MelsaRia.X9SQL
{
	public static class Defs
	{
		public const int NumCategories = 8;
		/// <summary>
		/// Maps each enum member's name to its value, so lookups by name are case-sensitive and
		/// must match the member name exactly.
		/// </summary>
		public static Dictionary<string, EReviewAction> m_xmlToReviewAction = Enum.GetValues(typeof(EReviewAction)).Cast<EReviewAction>().ToDictionary((EReviewAction x) => Enum.GetName(typeof(EReviewAction), x), (EReviewAction x) => x);
		/// <summary>
		/// Built the same way as m_xmlToReviewAction. If an enum had two members with the same
		/// value, GetName would return one name for both and ToDictionary would throw when the
		/// class is first used.
		/// </summary>
		public static Dictionary<string, EItemStatus> m_xmlToSubQueue = Enum.GetValues(typeof(EItemStatus)).Cast<EItemStatus>().ToDictionary((EItemStatus x) => Enum.GetName(typeof(EItemStatus), x), (EItemStatus x) => x);
		public static Dictionary<string, ECloseStatus> m_xmlToCloseStatus = Enum.GetValues(typeof(ECloseStatus)).Cast<ECloseStatus>().ToDictionary((ECloseStatus x) => Enum.GetName(typeof(ECloseStatus), x), (ECloseStatus x) => x);
		public static Dictionary<string, ESystemMode> m_xmlToSystemMode = Enum.GetValues(typeof(ESystemMode)).Cast<ESystemMode>().ToDictionary((ESystemMode x) => Enum.GetName(typeof(ESystemMode), x), (ESystemMode x) => x);
	}
	/// <summary>
	/// Every helper takes a SqlOptions that supplies the logger (Log and LogOn), NumberOfTries,
	/// WaitBetweenRetriesMs, an optional CommandTimeout and the TraceSQL and duplicate or
	/// foreign-key switches.
	/// </summary>
	internal static class SqlCommandEx
	{
		/// <summary>
		/// Negative results returned by ExecuteNonQueryWithRetry in place of a row count.
		/// </summary>
		public enum ENegResult
		{
			Default = -1,
			DuplicateKey = -2,
			ForeignKey = -3
		}
		/// <summary>
		/// Called from the outer catch of each execute method, so every error that escapes the
		/// retry loop passes through here once before it is rethrown.
		/// </summary>
		public static void HandleException(this SqlCommand cmd, Exception ex, SqlOptions o)
		{
			// Database-down errors are not logged here because LogErrorMessage would route them to
			// the event log anyway.
			if (!DbCommon.DatabaseIsDown(ex) && o.LogOn)
			{
				if (o.TraceSQL)
				{
					// Setting TechyInfo before LogErrorMessage makes the failing SQL text go out
					// with the error entry.
					o.Log.TechyInfo = cmd.CommandText;
				}
				o.Log.LogErrorMessage(ex);
			}
		}
		/// <summary>
		/// The trace warning is controlled by the global X9Settings.TraceSQL, not by o.TraceSQL.
		/// </summary>
		public static bool DatabaseIsBusy(Exception ex, SqlOptions o)
		{
			bool isBusy = SqlCommandEx.DatabaseIsBusy(ex);
			if (isBusy && X9Settings.TraceSQL)
			{
				o.Log.LogWarningMessage("Trace why database is busy. " + ex.Message);
			}
			return isBusy;
		}
		public static bool DatabaseIsBusy(Exception ex)
		{
			return DbCommon.DatabaseIsBusy(ex);
		}
		/// <summary>
		/// Detected by message text, so it relies on the server's English wording.
		/// </summary>
		public static bool IsDuplicateKey(Exception ex)
		{
			return ex.Message.ToLower().Contains("duplicate key");
		}
		public static bool IsForeignKey(Exception ex)
		{
			return ex.Message.ToLower().Contains("foreign key");
		}
		/// <summary>
		/// With a transaction open, the command must be bound to SqlTrans; ADO.NET refuses to run a
		/// command without it on a connection that has a pending transaction.
		/// </summary>
		public static SqlCommand GetSqlCommand(string cmdName, ConnectionInfo conn)
		{
			SqlCommand result;
			if (conn.InTransaction)
			{
				result = new SqlCommand(cmdName, conn.SqlConn, conn.SqlTrans);
			}
			else
			{
				result = new SqlCommand(cmdName, conn.SqlConn);
			}
			return result;
		}
		/// <summary>
		/// The command text is empty, so the caller must set CommandText and CommandType before
		/// executing.
		/// </summary>
		public static SqlCommand GetSqlCommand(ConnectionInfo conn)
		{
			SqlCommand result;
			if (conn.InTransaction)
			{
				result = new SqlCommand(string.Empty, conn.SqlConn, conn.SqlTrans);
			}
			else
			{
				result = new SqlCommand(string.Empty, conn.SqlConn);
			}
			return result;
		}
		/// <summary>
		/// Retries only when the database is busy, waiting WaitBetweenRetriesMs between attempts;
		/// any other error is logged and rethrown. If every attempt is busy the last error is
		/// rethrown.
		/// </summary>
		public static object ExecuteScalarWithRetry(this SqlCommand cmd, SqlOptions o)
		{
			// The logger check runs before anything else, so with LogOn set and no Log the call
			// throws without touching the database.
			if (o.LogOn && o.Log == null)
			{
				throw new Exception("Logger object is not set");
			}
			object result = null;
			try
			{
				// The command keeps its own timeout unless the options set one.
				if (o.CommandTimeout.HasValue)
				{
					cmd.CommandTimeout = o.CommandTimeout.Value;
				}
				// With NumberOfTries at 0 the loop never runs and the method returns null without
				// querying.
				for (int i = 0; i < o.NumberOfTries; i++)
				{
					try
					{
						Benchmark benchmark = new Benchmark();
						result = cmd.ExecuteScalar();
						if (o.LogOn)
						{
							// LogIfSlow receives the command text and parameter text so that a
							// slow call can be identified.
							DbCommon.LogIfSlow((o.Log == null) ? "ExecuteScalarWithRetry" : o.Log.Subject, benchmark, cmd.CommandTimeout, cmd.CommandText + " " + cmd.ParameterText());
						}
						break;
					}
					catch (Exception ex)
					{
						// A non-busy error skips the retries and goes straight to the outer catch,
						// where it is logged and rethrown.
						if (!SqlCommandEx.DatabaseIsBusy(ex, o))
						{
							throw;
						}
						// For example, with NumberOfTries 3 and a 500 ms wait, attempts 1 and 2
						// each log and sleep 500 ms, and a third busy failure is rethrown after
						// about 1 s.
						if (i >= o.NumberOfTries - 1)
						{
							throw;
						}
						if (o.LogOn)
						{
							o.Log.TechyInfo = string.Format("ExecuteScalarWithRetry CommandTimeoutSecs:{0} Info:{1} Sql:{2} {3} ", new object[]
							{
								cmd.CommandTimeout,
								ex.Message,
								cmd.CommandText,
								cmd.ParameterText()
							});
							// ForceTechyInfo makes the retry detail in TechyInfo go out with this
							// message.
							o.Log.ForceTechyInfo = true;
							o.Log.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", i + 1, o.WaitBetweenRetriesMs));
						}
						Thread.Sleep(o.WaitBetweenRetriesMs);
					}
				}
			}
			catch (Exception ex2)
			{
				cmd.HandleException(ex2, o);
				throw;
			}
			return result;
		}
		/// <summary>
		/// The two parameters are added on every call, so a command should be passed here only
		/// once.
		/// </summary>
		public static long? ExecuteInsertWithRetry(this SqlCommand cmd, SqlOptions o)
		{
			long? result = null;
			// The command must declare @nID and the error output parameter that these helpers add;
			// a negative result from the duplicate or foreign-key handling leaves the id null.
			cmd.Parameters.Add(SqlParameterEx.IDParamAsLong());
			cmd.Parameters.Add(SqlParameterEx.ErrParam());
			if (cmd.ExecuteNonQueryWithRetry(o) >= 0)
			{
				// @nID is read only after a non-negative result; a DBNull output also yields null.
				result = cmd.OutputAsLong("@nID");
			}
			return result;
		}
		public static int ExecuteNonQueryWithRetry(this SqlCommand cmd, SqlOptions o)
		{
			if (o.LogOn && o.Log == null)
			{
				throw new Exception("Logger object is not set");
			}
			// This -1 is returned unchanged when NumberOfTries is 0 and the loop never runs.
			int result = (int)ENegResult.Default;
			try
			{
				if (o.CommandTimeout.HasValue)
				{
					cmd.CommandTimeout = o.CommandTimeout.Value;
				}
				for (int i = 0; i < o.NumberOfTries; i++)
				{
					try
					{
						// A closed connection is reopened before each attempt.
						if (cmd.Connection.State == ConnectionState.Closed)
						{
							if (o.Log != null)
							{
								o.Log.LogTechyMessage("Reopening connection");
							}
							cmd.Connection.Open();
						}
						Benchmark benchmark = new Benchmark();
						// ExecuteNonQuery returns the number of rows affected, which is passed
						// back to the caller.
						result = cmd.ExecuteNonQuery();
						if (o.LogOn)
						{
							DbCommon.LogIfSlow((o.Log == null) ? "ExecuteNonQueryWithRetry" : o.Log.Subject, benchmark, cmd.CommandTimeout, cmd.CommandText + " " + cmd.ParameterText());
						}
						break;
					}
					catch (SqlException ex)
					{
						if (SqlCommandEx.DatabaseIsBusy(ex, o))
						{
							if (i >= o.NumberOfTries - 1)
							{
								throw;
							}
							if (o.LogOn)
							{
								o.Log.TechyInfo = string.Format("ExecuteNonQueryWithRetry CommandTimeoutSecs:{0} Info:{1} Sql:{2} {3} ", new object[]
								{
									cmd.CommandTimeout,
									ex.Message,
									cmd.CommandText,
									cmd.ParameterText()
								});
								o.Log.ForceTechyInfo = true;
								// With a single try there is no next attempt, so the message
								// leaves out the retry wording.
								if (o.NumberOfTries == 1)
								{
									o.Log.LogTechyMessage("Database is busy.");
								}
								else
								{
									o.Log.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", i + 1, o.WaitBetweenRetriesMs));
								}
							}
							Thread.Sleep(o.WaitBetweenRetriesMs);
						}
						else
						{
							// With the matching option on, a duplicate key returns -2 and a
							// foreign-key violation returns -3 instead of throwing, e.g. an insert
							// that collides gives -2.
							if (o.HandleDuplicateKey && SqlCommandEx.IsDuplicateKey(ex))
							{
								// The break leaves the loop normally, so the outer catch does not
								// log the duplicate.
								result = (int)ENegResult.DuplicateKey;
								break;
							}
							if (o.HandleForeignKey && SqlCommandEx.IsForeignKey(ex))
							{
								result = (int)ENegResult.ForeignKey;
								break;
							}
							throw;
						}
					}
					catch (Exception)
					{
						// For example, an InvalidOperationException from Connection.Open ends the
						// call at once through the outer handler.
						throw;
					}
				}
			}
			catch (Exception ex2)
			{
				cmd.HandleException(ex2, o);
				throw;
			}
			return result;
		}
		public static SqlDataReader ExecuteReaderWithRetry(this SqlCommand cmd, SqlOptions o)
		{
			if (o.LogOn && o.Log == null)
			{
				throw new Exception("Logger object is not set");
			}
			SqlDataReader sqlDataReader = null;
			try
			{
				if (o.CommandTimeout.HasValue)
				{
					cmd.CommandTimeout = o.CommandTimeout.Value;
				}
				for (int i = 0; i < o.NumberOfTries; i++)
				{
					try
					{
						if (cmd.Connection.State == ConnectionState.Closed)
						{
							if (o.Log != null)
							{
								o.Log.LogTechyMessage("Reopening connection in ExecuteReaderWithRetry");
							}
							cmd.Connection.Open();
						}
						Benchmark benchmark = new Benchmark();
						sqlDataReader = cmd.ExecuteReader();
						// This LogIfSlow overload receives the logger itself and is called whether
						// or not LogOn is set.
						DbCommon.LogIfSlow(o.Log, "ExecuteReaderWithRetry", benchmark, cmd.CommandTimeout, cmd.CommandText + " " + cmd.ParameterText());
						break;
					}
					catch (Exception ex)
					{
						// A non-busy error ends the call at once; the connection is left as it is.
						if (!SqlCommandEx.DatabaseIsBusy(ex, o))
						{
							throw;
						}
						// The connection is closed after a busy failure so the next attempt
						// reopens it through the check above.
						cmd.Connection.Close();
						if (i > o.NumberOfTries - 1)
						{
							throw;
						}
						// The first busy failure is retried quietly; only later ones are logged.
						if (i > 0 && o.LogOn)
						{
							o.Log.TechyInfo = string.Format("ExecuteReaderWithRetry CommandTimeoutSecs:{0} Info:{1} Sql:{2} {3}", new object[]
							{
								cmd.CommandTimeout,
								ex.Message,
								cmd.CommandText,
								cmd.ParameterText()
							});
							o.Log.ForceTechyInfo = true;
							o.Log.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", i + 1, o.WaitBetweenRetriesMs));
						}
						// The sleep also follows the first busy failure, even though that failure
						// is not logged.
						Thread.Sleep(o.WaitBetweenRetriesMs);
					}
				}
			}
			catch (Exception ex2)
			{
				cmd.HandleException(ex2, o);
				throw;
			}
			// Also thrown when every attempt was busy, since no reader was produced.
			if (sqlDataReader == null)
			{
				throw new Exception("Unable to access the database. Please try again later.");
			}
			return sqlDataReader;
		}
		/// <summary>
		/// This is a plain static method, not an extension, and it is meant for a reader from
		/// ExecuteReaderWithRetry.
		/// </summary>
		public static bool ReadWithRetry(SqlDataReader dr, SqlOptions o)
		{
			if (o.LogOn && o.Log == null)
			{
				throw new Exception("Logger object is not set");
			}
			bool result = false;
			try
			{
				for (int i = 0; i < o.NumberOfTries; i++)
				{
					try
					{
						// Only the first attempt advances the reader; a retry re-checks HasRows
						// and touches column 0 so the row is not skipped.
						if (i == 0)
						{
							result = dr.Read();
						}
						else
						{
							result = dr.HasRows;
							if (result)
							{
								dr.GetSqlValue(0);
							}
						}
						break;
					}
					catch (Exception ex)
					{
						if (!SqlCommandEx.DatabaseIsBusy(ex, o))
						{
							throw;
						}
						if (i >= o.NumberOfTries - 1)
						{
							throw;
						}
						// As in ExecuteReaderWithRetry, the first busy failure is retried without
						// logging.
						if (i > 0 && o.LogOn)
						{
							o.Log.LogTechyMessage(string.Format("Database is busy for DataReader. Attempt {0} failed.  Trying again in {1}ms...", i + 1, o.WaitBetweenRetriesMs));
						}
						Thread.Sleep(o.WaitBetweenRetriesMs);
					}
				}
			}
			catch (Exception ex2)
			{
				// Unlike HandleException, this logs every failure, including database-down errors.
				if (o.LogOn)
				{
					string msg = string.Format("Error getting reading data reader. {0}", ex2.Message);
					o.Log.LogErrorMessage(msg);
				}
				throw;
			}
			return result;
		}
		public static string OutputAsString(this SqlCommand cmd, string param)
		{
			string result;
			// The name lookup throws IndexOutOfRangeException when the command has no parameter of
			// that name.
			if (cmd.Parameters[param].Value == DBNull.Value)
			{
				result = null;
			}
			else
			{
				// The direct cast throws InvalidCastException if the parameter holds anything
				// other than a string.
				result = (string)cmd.Parameters[param].Value;
			}
			return result;
		}
		public static int? OutputAsInt(this SqlCommand cmd, string param)
		{
			int? result;
			if (cmd.Parameters[param].Value == DBNull.Value)
			{
				result = null;
			}
			else
			{
				// Convert.ToInt32 accepts other numeric types. A C# null Value is not DBNull, and
				// Convert.ToInt32 turns it into 0.
				result = new int?(Convert.ToInt32(cmd.Parameters[param].Value));
			}
			return result;
		}
		/// <summary>
		/// For example, a DBNull output with defaultValue 0 returns 0.
		/// </summary>
		public static int OutputAsIntNotNull(this SqlCommand cmd, string param, int defaultValue)
		{
			int? num = cmd.OutputAsInt(param);
			if (!num.HasValue)
			{
				num = new int?(defaultValue);
			}
			return num.Value;
		}
		public static long? OutputAsLong(this SqlCommand cmd, string param)
		{
			long? result;
			if (cmd.Parameters[param].Value == DBNull.Value)
			{
				result = null;
			}
			else
			{
				result = new long?(Convert.ToInt64(cmd.Parameters[param].Value));
			}
			return result;
		}
		public static bool? OutputAsBool(this SqlCommand cmd, string param)
		{
			bool? result;
			if (cmd.Parameters[param].Value == DBNull.Value)
			{
				result = null;
			}
			else
			{
				// Convert.ToBoolean treats any non-zero number as true.
				result = new bool?(Convert.ToBoolean(cmd.Parameters[param].Value));
			}
			return result;
		}
		public static decimal? OutputAsDecimal(this SqlCommand cmd, string param, decimal? dDefault = null)
		{
			decimal? result;
			if (cmd.Parameters[param].Value == DBNull.Value)
			{
				// For example, OutputAsDecimal("@nTotal", 0m) returns 0 instead of null when the
				// output is DBNull.
				result = dDefault;
			}
			else
			{
				result = new decimal?(Convert.ToDecimal(cmd.Parameters[param].Value));
			}
			return result;
		}
		public static string ParameterText(this SqlCommand cmd)
		{
			StringBuilder stringBuilder = new StringBuilder();
			for (int i = 0; i < cmd.Parameters.Count; i++)
			{
				// XML parameters are left out to keep slow-query and retry log entries short.
				if (cmd.Parameters[i].SqlDbType != SqlDbType.Xml)
				{
					// Each parameter is written as name=value followed by a space, for example
					// "@nID=5 @sName=abc ". A null value prints as nothing after the equals sign.
					stringBuilder.AppendFormat("{0}={1} ", cmd.Parameters[i].ParameterName, cmd.Parameters[i].Value);
				}
			}
			return stringBuilder.ToString();
		}
	}
}
