/*
 * Builds log entries from mutable instance properties and writes them through DbLog.LogInsert when
 * a connection string is set, and also to axLogging chosen by log type. The typed Log*Message
 * methods set LogType, Message and related fields, then go through LogMessage into
 * LogMessageInternal. After a write, Message, TechyInfo and Benchmark are cleared, while Item,
 * AuditType, ItemCategoryID and UserID carry over to the next call on the same instance. Static
 * fields shared by every instance suppress repeated messages and track whether the database is
 * down.
 */
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Text;
namespace MelsaRia.X9SQL
{
	public class DBLogger
	{
		/// <summary>
		/// Holds the message of the last exception raised while logging, so the same failure
		/// reaches axLogging once until a log succeeds.
		/// </summary>
		private static string m_LastExceptionMessage;
		private string _Message = "";
		private string _Benchmark = "";
		/// <summary>
		/// Set true by LogErrorMessage(Exception, string) when DbCommon reports the database down,
		/// unless stopping. It is reset after a successful LogInsert. While it is true, failures
		/// inside LogMessageInternal are not reported.
		/// </summary>
		public static bool DatabaseIsDown
		{
			get;
			set;
		}
		private static string m_LastMessage
		{
			get;
			set;
		}
		private static string m_LastSubject
		{
			get;
			set;
		}
		/// <summary>
		/// Repeat counter for the same subject and message. The first copy sets it to 0. The second
		/// is logged and sets it to 1. The third is logged with a repeat notice and sets it to 2.
		/// The fourth and later copies are dropped.
		/// </summary>
		private static int m_LastMessageCount
		{
			get;
			set;
		}
		public string DBConnection
		{
			get;
			set;
		}
		public ELogType LogType
		{
			get;
			set;
		}
		public string Subject
		{
			get;
			set;
		}
		/// <summary>
		/// The getter maps null to "", so StartsWith and Contains in LogMessageInternal still work
		/// after Message is cleared to null.
		/// </summary>
		public string Message
		{
			get
			{
				string result;
				if (string.IsNullOrEmpty(this._Message))
				{
					result = "";
				}
				else
				{
					result = this._Message;
				}
				return result;
			}
			set
			{
				this._Message = value;
			}
		}
		public string LastMessage
		{
			get;
			set;
		}
		public string Benchmark
		{
			get
			{
				string result;
				if (string.IsNullOrEmpty(this._Benchmark))
				{
					result = "";
				}
				else
				{
					result = this._Benchmark;
				}
				return result;
			}
			set
			{
				this._Benchmark = value;
			}
		}
		public string TechyInfo
		{
			get;
			set;
		}
		public bool ForceTechyInfo
		{
			get;
			set;
		}
		public EAuditType AuditType
		{
			get;
			set;
		}
		public ItemIdentifier Item
		{
			get;
			set;
		}
		public long? FileRef
		{
			get;
			set;
		}
		public long? FileID
		{
			get;
			set;
		}
		public int? ItemCategoryID
		{
			get;
			set;
		}
		public int? UserID
		{
			get;
			set;
		}
		public bool AddExceptionToErrorMsg
		{
			get;
			set;
		}
		public string AuditBefore
		{
			get;
			set;
		}
		public string AuditAfter
		{
			get;
			set;
		}
		public bool IncludeInAuditCount
		{
			get;
			set;
		}
		/// <summary>
		/// Walks the stack from the caller's frame to the first type whose full name contains
		/// neither "Base" nor "System.". Its method name, spaced before capitals, becomes Subject,
		/// or its type name when the method is a constructor. If no frame matches, Subject stays
		/// ""; any exception gives "System".
		/// </summary>
		public DBLogger()
		{
			this.Init(X9Settings.ConnectionString);
			try
			{
				StackTrace stackTrace = new StackTrace(false);
				for (int i = 1; i < stackTrace.FrameCount; i++)
				{
					StackFrame frame = stackTrace.GetFrame(i);
					string fullName = frame.GetMethod().DeclaringType.FullName;
					if (fullName != null && !fullName.Contains("Base") && !fullName.Contains("System."))
					{
						this.Subject = frame.GetMethod().Name.InsertSpacesBeforeCaps();
						if (this.Subject.Contains("ctor"))
						{
							this.Subject = frame.GetMethod().DeclaringType.Name.InsertSpacesBeforeCaps();
						}
						break;
					}
				}
			}
			catch
			{
				this.Subject = "System";
			}
		}
		public DBLogger(string _Subject)
		{
			this.Init(X9Settings.ConnectionString);
			this.Subject = _Subject;
		}
		/// <summary>
		/// UserID is set before Init, which is safe because Init does not reset it.
		/// </summary>
		public DBLogger(string _Subject, int? _UserID)
		{
			this.UserID = _UserID;
			this.Init(X9Settings.ConnectionString);
			this.Subject = _Subject;
		}
		/// <summary>
		/// Resets the per-message fields. UserID, FileID, ItemCategoryID and LastMessage are left
		/// untouched.
		/// </summary>
		public void Init(string _DBConnection)
		{
			this.DBConnection = _DBConnection;
			this.LogType = ELogType.Error;
			this.Subject = "";
			this.Message = "";
			this.TechyInfo = "";
			this.Benchmark = "";
			this.AuditType = EAuditType.General;
			this.AuditBefore = null;
			this.AuditAfter = null;
			this.Item = new ItemIdentifier(EItemType.ForwardItem, default(long?));
			this.FileRef = null;
			this.ForceTechyInfo = false;
			this.AddExceptionToErrorMsg = true;
			this.IncludeInAuditCount = false;
		}
		/// <summary>
		/// Returns the entry assembly's name, or "MelsaRia" when there is none or the lookup
		/// throws.
		/// </summary>
		private string GetSource()
		{
			string result = "MelsaRia";
			try
			{
				Assembly entryAssembly = Assembly.GetEntryAssembly();
				if (entryAssembly != null)
				{
					result = entryAssembly.GetName().Name;
				}
			}
			catch
			{
			}
			return result;
		}
		/// <summary>
		/// Writes only to axLogging, skipping the database and repeat suppression.
		/// </summary>
		public void LogEventOnly(string msg)
		{
			axLogging.LogErrorMessage(msg);
			axLogging.LogErrorMessage(this.GetSource(), string.Format("{0} - {1}", this.Subject, this.Message));
		}
		private void LogMessageInternal()
		{
			string source = "";
			try
			{
				// Strips the leading ". " that LogErrorMessage produces from an empty extra
				// message, for example "" + "Timeout" gives ". Timeout".
				if (this.Message.StartsWith(". "))
				{
					this.Message = this.Message.Substring(2);
				}
				// ItemInformation entries are never suppressed as repeats.
				if (DBLogger.m_LastMessage == this.Message && DBLogger.m_LastSubject == this.Subject && this.LogType != ELogType.ItemInformation)
				{
					if (DBLogger.m_LastMessageCount == 1)
					{
						this.Message += " ** Repeated Message - next repeats will not be logged **";
					}
					if (DBLogger.m_LastMessageCount > 1)
					{
						return;
					}
					DBLogger.m_LastMessageCount++;
				}
				else
				{
					DBLogger.m_LastMessageCount = 0;
					DBLogger.m_LastMessage = this.Message;
					DBLogger.m_LastSubject = this.Subject;
				}
				source = this.GetSource();
				int? userID = this.UserID;
				// A missing or zero UserID is looked up once and kept on the instance for later
				// calls.
				if ((!userID.HasValue || userID.Value == 0) && !string.IsNullOrEmpty(this.DBConnection))
				{
					this.UserID = new int?(new X9User(this.DBConnection).GetCurrentUserID());
				}
				string callerName = "";
				StackTrace stackTrace = new StackTrace(false);
				StringBuilder stringBuilder = new StringBuilder();
				int frameCount = 0;
				StackFrame[] frames = stackTrace.GetFrames();
				// Collects up to three frame names, skipping methods whose name holds both "Log"
				// and "Message", into "at X at Y at Z ". callerName is taken while exactly one
				// frame has been kept.
				for (int i = 0; i < frames.Length; i++)
				{
					StackFrame stackFrame = frames[i];
					if (!stackFrame.GetMethod().Name.Contains("Log") || !stackFrame.GetMethod().Name.Contains("Message"))
					{
						stringBuilder.AppendFormat("at {0} ", stackFrame.GetMethod().Name);
						frameCount++;
					}
					if (frameCount >= 3)
					{
						break;
					}
					if (frameCount == 1)
					{
						callerName = stackFrame.GetMethod().Name;
					}
				}
				// Null-reference errors get the full stack trace added to TechyInfo.
				if (this.Message.Contains("Object reference not set to an instance of an object"))
				{
					this.TechyInfo = "OBJECT REF ERROR. " + this.TechyInfo + ".  **STACK:" + stackTrace.ToString();
				}
				if (string.IsNullOrEmpty(this.TechyInfo))
				{
					this.TechyInfo = stringBuilder.ToString();
				}
				if (!string.IsNullOrEmpty(this.DBConnection))
				{
					DbLog.Params parms = new DbLog.Params
					{
						Subject = this.Subject,
						Benchmark = this.Benchmark,
						FileID = this.FileID,
						FileRef = this.FileRef,
						Message = this.Message,
						LogType = new ELogType?(this.LogType),
						AuditType = new EAuditType?(this.AuditType),
						AuditBefore = this.AuditBefore,
						AuditAfter = this.AuditAfter,
						Source = source,
						Item = this.Item
					};
					int? itemCategoryID;
					// A category of -1 is stored as null.
					if (this.ItemCategoryID != -1)
					{
						itemCategoryID = this.ItemCategoryID;
					}
					else
					{
						itemCategoryID = null;
					}
					parms.ItemCategoryID = itemCategoryID;
					parms.UserID = this.UserID;
					parms.IncludeInAuditCount = this.IncludeInAuditCount;
					// Full TechyInfo is stored only for errors, warnings, SQL tracing or
					// ForceTechyInfo; otherwise just the caller's method name.
					if (X9Settings.TraceSQL || this.LogType == ELogType.Error || this.LogType == ELogType.Warning || this.ForceTechyInfo)
					{
						parms.TechyInfo = this.TechyInfo;
					}
					else
					{
						parms.TechyInfo = callerName;
					}
					DbLog.LogInsert(this.DBConnection, parms);
					DBLogger.DatabaseIsDown = false;
					// Message is read back from parms, so axLogging and LastMessage see whatever
					// parms holds after the insert.
					this.Message = parms.Message;
				}
				// Error and any type not listed go to the default error log.
				switch (this.LogType)
				{
				case ELogType.Information:
					axLogging.LogInformationMessage(source, string.Format("{0} - {1}", this.Subject, this.Message));
					break;
				case ELogType.Warning:
					axLogging.LogWarningMessage(source, string.Format("{0} - {1}", this.Subject, this.Message));
					break;
				case ELogType.Techy:
					axLogging.LogTechyMessage(source, string.Format("{0} - {1}", this.Subject, this.Message));
					break;
				case ELogType.ItemInformation:
					axLogging.LogInformationMessage(source, string.Format("ITEM {0} - {1}", this.Subject, this.Message));
					break;
				default:
					axLogging.LogErrorMessage(source, string.Format("{0} - {1}", this.Subject, this.Message));
					break;
				}
				// Only the per-message fields are cleared here. Clearing m_LastExceptionMessage
				// lets the next distinct failure be reported.
				this.LastMessage = this.Message;
				this.TechyInfo = null;
				this.Message = null;
				this.Benchmark = null;
				this.IncludeInAuditCount = false;
				DBLogger.m_LastExceptionMessage = null;
			}
			catch (Exception ex)
			{
				// Logging failures are never rethrown. Each distinct exception message is written
				// once, and none while DatabaseIsDown is set.
				if (DBLogger.m_LastExceptionMessage != ex.Message && !DBLogger.DatabaseIsDown)
				{
					axLogging.LogErrorMessage(source, string.Format("{0} - {1}. {2}", this.Subject, this.Message, ex.Message));
					DBLogger.m_LastExceptionMessage = ex.Message;
				}
			}
		}
		public void LogMessage()
		{
			this.LogMessageInternal();
			// Benchmark is reset even when LogMessageInternal failed before clearing it.
			this.Benchmark = "";
		}
		public void LogMessage(ELogType _LogType, string _Message, string _TechyInfo)
		{
			this.LogType = _LogType;
			this.Message = _Message;
			this.TechyInfo = _TechyInfo;
			this.LogMessage();
		}
		public void LogInformationMessage(string _Message)
		{
			this.LogType = ELogType.Information;
			this.Message = _Message;
			this.LogMessage();
		}
		public void LogInformationMessage(EAuditType _AuditType, string _Message)
		{
			this.LogType = ELogType.Information;
			this.AuditType = _AuditType;
			this.Message = _Message;
			this.LogMessage();
		}
		public void LogTechyMessage(string _Message)
		{
			this.LogType = ELogType.Techy;
			this.Message = _Message;
			this.LogMessage();
		}
		public void LogTechyMessage(ItemIdentifier iid, EAuditType _AuditType, string _Message)
		{
			this.LogType = ELogType.Techy;
			this.Message = _Message;
			this.AuditType = _AuditType;
			this.Item = iid;
			this.LogMessage();
		}
		public void LogWarningMessage(string _Message)
		{
			this.LogType = ELogType.Warning;
			this.Message = _Message;
			this.LogMessage();
		}
		public void LogErrorMessage(string _Message, string _TechyInfo)
		{
			this.LogType = ELogType.Error;
			this.Message = _Message;
			this.TechyInfo = _TechyInfo;
			this.LogMessage();
		}
		public void LogErrorMessage(string _Message)
		{
			this.LogType = ELogType.Error;
			this.Message = _Message;
			this.LogMessage();
		}
		/// <summary>
		/// When stopping or when the database is down, it writes only to axLogging and returns,
		/// leaving every field as it was. Otherwise the message becomes the extra text plus the
		/// exception chain, for example "Save failed" with "Timeout" gives "Save failed. Timeout".
		/// If AddExceptionToErrorMsg is off, Message is the extra text alone and may be null.
		/// </summary>
		public void LogErrorMessage(Exception ex, string _MoreMessage)
		{
			if (X9Settings.Stopping || DbCommon.DatabaseIsDown(ex))
			{
				string msg = string.Format("Database is down. {0} - {1}. {2}", this.Subject, ex.Message, (_MoreMessage == null) ? "" : _MoreMessage);
				axLogging.LogErrorMessage(this.GetSource(), msg);
				if (!X9Settings.Stopping)
				{
					DBLogger.DatabaseIsDown = true;
				}
				return;
			}
			this.LogType = ELogType.Error;
			if (this.AddExceptionToErrorMsg)
			{
				if (_MoreMessage != null)
				{
					if (_MoreMessage.Contains("."))
					{
						this.Message = string.Format("{0} {1}", _MoreMessage, DBLogger.ExceptionMsg(ex));
					}
					else
					{
						this.Message = string.Format("{0}. {1}", _MoreMessage, DBLogger.ExceptionMsg(ex));
					}
				}
				else
				{
					this.Message = DBLogger.ExceptionMsg(ex);
				}
			}
			else
			{
				this.Message = _MoreMessage;
			}
			// Removes parameter lists from the stack text, so "at A.B(Int32 id)" becomes "at A.B".
			// The first ')' ends the skip even inside nested parentheses.
			if (string.IsNullOrEmpty(this.TechyInfo))
			{
				StringBuilder stringBuilder = new StringBuilder();
				bool inParentheses = false;
				string stackTrace = ex.StackTrace ?? "";
				for (int i = 0; i < stackTrace.Length; i++)
				{
					char c = stackTrace[i];
					if (c == '(')
					{
						inParentheses = true;
					}
					if (!inParentheses)
					{
						stringBuilder.Append(c);
					}
					if (c == ')')
					{
						inParentheses = false;
					}
				}
				this.TechyInfo = string.Format("Source:{0}\nMethod:{1}\nStack:{2}", ex.Source, ex.TargetSite, stringBuilder.ToString());
			}
			else
			{
				// Existing TechyInfo keeps its text and gets the exception's source and method
				// appended.
				this.TechyInfo += string.Format(" **Source:{0} Method:{1}**", ex.Source, ex.TargetSite);
			}
			this.LogMessage();
		}
		public void LogErrorMessage(Exception ex)
		{
			this.LogErrorMessage(ex, null);
		}
		public void LogInformationMessage(ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID = null, string msg = null)
		{
			this.LogType = ELogType.Information;
			this.Message = msg;
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			this.LogMessage();
		}
		public void LogItemInformationMessage(ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID = null, string msg = null)
		{
			// A null item falls back to Information, so repeat suppression applies.
			this.LogType = ((iid != null) ? ELogType.ItemInformation : ELogType.Information);
			this.Message = msg;
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			this.LogMessage();
		}
		public void LogItemInformationMessage(EAuditType _AuditType, string _Message)
		{
			this.LogType = ELogType.ItemInformation;
			this.Message = _Message;
			this.AuditType = _AuditType;
			this.Item = null;
			this.LogMessage();
		}
		public void LogItemAudit(ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID, string _Message)
		{
			this.LogType = ((iid != null) ? ELogType.ItemInformation : ELogType.Information);
			this.Message = _Message;
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			// IncludeInAuditCount applies to this entry only; a successful write resets it.
			this.IncludeInAuditCount = true;
			this.LogMessage();
		}
		public void LogWarningMessage(ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID, string _Message)
		{
			this.LogType = ELogType.Warning;
			this.Message = _Message;
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			this.LogMessage();
		}
		public void LogErrorMessage(Exception ex, ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID = null, string msg = null)
		{
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			this.LogErrorMessage(ex, msg);
		}
		public void LogErrorMessage(ItemIdentifier iid, EAuditType _AuditType, int? _ItemCategoryID = null, string msg = null)
		{
			this.AuditType = _AuditType;
			this.ItemCategoryID = _ItemCategoryID;
			this.Item = iid;
			this.LogErrorMessage(msg);
		}
		/// <summary>
		/// Adds "." unless the builder is empty or already ends with one.
		/// </summary>
		private static void AppendPeriod(ref StringBuilder sb)
		{
			if (sb.Length > 0 && sb[sb.Length - 1] != '.')
			{
				sb.Append(".");
			}
		}
		/// <summary>
		/// Joins the messages of the exception and up to three inner levels, for example "Outer"
		/// with inner "Inner." gives "Outer. Inner.".
		/// </summary>
		public static string ExceptionMsg(Exception ex)
		{
			StringBuilder stringBuilder = new StringBuilder(ex.Message);
			if (ex.InnerException != null)
			{
				DBLogger.AppendPeriod(ref stringBuilder);
				stringBuilder.AppendFormat(" {0}", ex.InnerException.Message);
			}
			if (ex.InnerException != null && ex.InnerException.InnerException != null)
			{
				DBLogger.AppendPeriod(ref stringBuilder);
				stringBuilder.AppendFormat(" {0}", ex.InnerException.InnerException.Message);
			}
			if (ex.InnerException != null && ex.InnerException.InnerException != null && ex.InnerException.InnerException.InnerException != null)
			{
				DBLogger.AppendPeriod(ref stringBuilder);
				stringBuilder.AppendFormat(" {0}", ex.InnerException.InnerException.InnerException.Message);
			}
			return stringBuilder.ToString();
		}
	}
}
