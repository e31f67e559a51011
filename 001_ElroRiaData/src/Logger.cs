/*
 * Writes application log entries to the database through LogRepository and mirrors each one to
 * axLogging. Each Logger carries one mutable LogEntry: the public methods fill in its type,
 * message and item or audit fields, then call Log. Log resolves the source, suppresses repeats,
 * adds stack text to warnings and errors, stores the entry and resets it for reuse. Static helpers
 * build a fresh Logger per call, but repeat detection, the last exception message and
 * DatabaseIsDown are static, so every instance shares them. The Verify methods adapt LogMessage
 * calls onto Techy entries tagged VerifyItem.
 */
using ElroRia.Data.DataAccess;
using ElroRia.Data.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using MelsaRia.Interfaces;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using AmpVerifer.Interfaces;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Text;

namespace ElroRia.Data
{
    public class Logger : BaseRepository, IElroRiaLogger, ILogger, IVerifyLogger
    {
        #region Properties and Fields

        /// <summary>
        /// The last exception message written by the catch in LogMessageInternal; it is cleared
        /// after each successful write, so the same failure is reported again once a write has
        /// succeeded in between.
        /// </summary>
        private static string m_LastExceptionMessage;
        /// <summary>
        /// Static repeat-detection state shared by all Logger instances; LogMessageInternal moves
        /// the counter.
        /// </summary>
        private static string m_LastMessage { get; set; }
        private static int m_LastMessageCount { get; set; }
        private static string m_LastSubject { get; set; }
        public double BenchmarkMs { get; set; }

        /// <summary>
        /// Set from each repository write result, and when an exception is recognised as a database
        /// outage; while it is true, write failures are not echoed to axLogging.
        /// </summary>
        public static bool DatabaseIsDown { get; set; }

        public string LastMessage { get; set; }

        public LogEntry LogEntry { get; set; } = new LogEntry();

        public string Benchmark
        {
            get => LogEntry.Benchmark;
            set => LogEntry.Benchmark = value;
        }

        public string TechyInfo
        {
            get => LogEntry.TechyInfo;
            set => LogEntry.TechyInfo = value;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Only this constructor passes a connection string to the base repository; the others rely
        /// on the base default.
        /// </summary>
        public Logger(string connectionString) : base(connectionString) { }

        public Logger() => LogEntry = new LogEntry();

        public Logger(string _Subject, int? _UserId)
        {
            LogEntry = new LogEntry();
            LogEntry.UserId = _UserId;
            LogEntry.Subject = _Subject;
        }

        public Logger(int? _UserId)
        {
            LogEntry = new LogEntry();
            LogEntry.UserId = _UserId;
        }

        public Logger(AuditType auditType)
        {
            LogEntry = new LogEntry();
            LogEntry.AuditType = auditType;
        }

        public Logger(AuditType auditType, string subject)
        {
            LogEntry = new LogEntry();
            LogEntry.AuditType = auditType;
            LogEntry.Source = subject;
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Returns the supplied logger unchanged when there is one, otherwise a new Logger tagged
        /// with the audit type.
        /// </summary>
        public static IElroRiaLogger Create(IElroRiaLogger logger, AuditType auditType) => logger ?? new Logger(auditType);

        #endregion

        public void Init() => LogEntry = new LogEntry();

        /// <summary>
        /// Writes only to axLogging, never to the database: first the raw text, then the current
        /// entry's subject and message.
        /// </summary>
        public void LogEventOnly(string msg)
        {
            axLogging.LogErrorMessage(msg);
            axLogging.LogErrorMessage(LogEntry.Source, $"{LogEntry.Subject} - {LogEntry.Message}");
        }

        /// <summary>
        /// The static helpers wrap the given or a new entry in a fresh Logger, so they never
        /// disturb another instance's LogEntry, though they still share the static repeat counter.
        /// </summary>
        public static void LogInformationMessage(LogEntry _LogEntry)
        {
            var logger = new Logger {LogEntry = _LogEntry};
            logger.LogEntry.LogType = LogType.Information;
            logger.Log();
        }

        public static void LogSimpleInfo(string _Message) => new Logger {LogEntry = {LogType = LogType.Information, Message = _Message}}.Log();

        public void LogInformationMessage(string _Message)
        {
            LogEntry.LogType = LogType.Information;
            LogEntry.Message = _Message;
            Log();
        }

        public void LogInformationMessage(AuditType _AuditType, string _Message)
        {
            LogEntry.LogType = LogType.Information;
            LogEntry.AuditType = _AuditType;
            LogEntry.Message = _Message;
            Log();
        }

        public static void LogSimpleTechy(string _Message)
        {
            var logger = new Logger();
            logger.LogTechyMessage(_Message);
        }

        public void LogTechyMessage(string _Message)
        {
            LogEntry.LogType = LogType.Techy;
            LogEntry.Message = _Message;
            Log();
        }

        public static void LogTechyMessage(LogEntry _LogEntry)
        {
            var logger = new Logger {LogEntry = _LogEntry};
            logger.LogEntry.LogType = LogType.Techy;
            logger.Log();
        }

        public void LogWarningMessage(string _Message)
        {
            LogEntry.LogType = LogType.Warning;
            LogEntry.Message = _Message;
            Log();
        }

        public static void LogWarningMessage(LogEntry _LogEntry)
        {
            var logger = new Logger {LogEntry = _LogEntry};
            logger.LogEntry.LogType = LogType.Warning;
            logger.Log();
        }

        public static void LogErrorMessage(LogEntry _LogEntry)
        {
            var logger = new Logger {LogEntry = _LogEntry};
            logger.LogEntry.LogType = LogType.Error;
            logger.Log();
        }

        public static void LogErrorMessage(Exception ex, LogEntry _LogEntry) => new Logger {LogEntry = _LogEntry}.LogErrorMessage(ex);

        public static void LogSimpleError(string _Message)
        {
            var logger = new Logger();
            logger.LogErrorMessage(_Message);
        }

        public static void LogSimpleError(Exception ex, string _Message)
        {
            var logger = new Logger();
            logger.LogErrorMessage(ex, _Message);
        }

        public void LogErrorMessage(string _Message, string _TechyInfo)
        {
            LogEntry.LogType = LogType.Error;
            LogEntry.Message = _Message;
            LogEntry.TechyInfo = _TechyInfo;
            Log();
        }

        public void LogErrorMessage(string _Message)
        {
            LogEntry.LogType = LogType.Error;
            LogEntry.Message = _Message;
            Log();
        }

        public void LogErrorMessage(Exception ex, AuditType audit, string _MoreMessage)
        {
            LogEntry.AuditType = audit;
            LogErrorMessage(ex, _MoreMessage);
        }

        /// <summary>
        /// A null exception logs the extra text alone, or a placeholder when that text is blank. An
        /// exception that SqlDatabaseProvider.DatabaseIsDown recognises goes only to axLogging and
        /// sets DatabaseIsDown, skipping the repository.
        /// </summary>
        public void LogErrorMessage(Exception ex, string _MoreMessage)
        {
            LogEntry.LogType = LogType.Error;

            if (ex == null)
            {
                LogEntry.Message = string.IsNullOrWhiteSpace(_MoreMessage) ? "No error message provided" : _MoreMessage;
                Log();
                return;
            }

            if (SqlDatabaseProvider.DatabaseIsDown(ex))
            {
                var msg = $"Database is down. {LogEntry.Subject} - {ex.Message}. {_MoreMessage ?? ""}";
                axLogging.LogErrorMessage(LogEntry.Source, msg);
                DatabaseIsDown = true;

                return;
            }

            // The extra text and the exception's deep message are joined with a space when the
            // text already holds a period, otherwise with ". ". Example: "Save failed" and
            // "Timeout" give "Save failed. Timeout"; an empty string gives ". Timeout", whose
            // leading ". " LogMessageInternal strips.
            LogEntry.Message = _MoreMessage != null
                ? (_MoreMessage.Contains(".") ? $"{_MoreMessage} {ExceptionMsg(ex)}" : $"{_MoreMessage}. {ExceptionMsg(ex)}")
                : ExceptionMsg(ex);
            // The caller chain is appended to any existing TechyInfo after a "  ***" marker.
            if (!string.IsNullOrEmpty(StackText()))
                LogEntry.TechyInfo += "  ***" + StackText();

            Log();
        }

        /// <summary>
        /// Passes an empty string rather than null, so the message takes the ". " joining path.
        /// </summary>
        public void LogErrorMessage(Exception ex) => LogErrorMessage(ex, "");

        public void LogInformationMessage(long? _ItemId, AuditType _AuditType, string _Message)
        {
            LogEntry.LogType = LogType.ItemInformation;
            LogEntry.Message = _Message;
            LogEntry.AuditType = _AuditType;
            LogEntry.ItemId = _ItemId;
            Log();
        }

        public void LogInformationMessage(long? _ItemId, string _Message)
        {
            LogEntry.LogType = LogType.ItemInformation;
            LogEntry.Message = _Message;
            LogEntry.ItemId = _ItemId;
            Log();
        }

        public void LogInformationMessage(Item _Item, AuditType _AuditType, string _Message)
        {
            LogEntry.LogType = LogType.ItemInformation;
            LogEntry.Message = _Message;
            LogEntry.AuditType = _AuditType;

            if (_Item != null)
            {
                LogEntry.ItemId = _Item.Id;
                LogEntry.BatchId = _Item.BatchId;
                // Item details replace any earlier TechyInfo; Amount is formatted as currency.
                TechyInfo = $"Sequence:{_Item.Sequence} Routing:{_Item.RoutingNumber} Account:{_Item.Account} Amount:{_Item.Amount:C} ImageFocus:{_Item.ImageFocus} MicrFocus:{_Item.MicrFocus} AmountFocus:{_Item.AmountFocus} ErrorFocus:{_Item.AmountFocus} DuplicateId:{_Item.DuplicateId}";
            }

            Log();
        }

        /// <summary>
        /// Unlike the other item methods, this one marks the entry for inclusion in audit counts.
        /// </summary>
        public void LogItemAudit(long? itemId, AuditType auditType, string message)
        {
            LogEntry.LogType = LogType.ItemAudit;
            LogEntry.Message = message;
            LogEntry.AuditType = auditType;
            LogEntry.ItemId = itemId;
            LogEntry.IncludeInAuditCount = true;
            Log();
        }

        public void LogWarningMessage(long? _ItemId, AuditType _AuditType, string _Message)
        {
            LogEntry.LogType = LogType.Warning;
            LogEntry.Message = _Message;
            LogEntry.AuditType = _AuditType;
            LogEntry.ItemId = _ItemId;
            Log();
        }

        public void LogTechyMessage(long? _ItemId, AuditType _AuditType, string _Message)
        {
            LogEntry.LogType = LogType.Techy;
            LogEntry.Message = _Message;
            LogEntry.AuditType = _AuditType;
            LogEntry.ItemId = _ItemId;
            Log();
        }

        public void LogErrorMessage(Exception ex, long? _ItemId, AuditType _AuditType, string _Message)
        {
            LogEntry.AuditType = _AuditType;
            LogEntry.ItemId = _ItemId;
            LogErrorMessage(ex, _Message);
        }

        public void LogErrorMessage(long? _ItemId, AuditType _AuditType, string _Message)
        {
            LogEntry.AuditType = _AuditType;
            LogEntry.ItemId = _ItemId;
            LogErrorMessage(_Message);
        }

        public static string ExceptionMsg(Exception ex) => ex.DeepMessage();

        private void Log() => LogMessageInternal();

        #region Methods

        /// <summary>
        /// Builds a caller chain by walking frames from the outermost caller inward, stopping at
        /// the first frame whose source file name contains "Logger", so only frames above the
        /// logging code appear. File names come from debug symbols, and frames without one never
        /// stop the walk. Frames from System.Web, the core library and this class's Log and
        /// StackText are skipped. Output reads like "App.exe.Main-&gt;Worker.dll.Run", or module
        /// names only when includeMethod is false; any failure returns what was built so far.
        /// </summary>
        private static string StackText(bool includeMethod = true, bool removeDuplicates = false)
        {
            var ret = new StringBuilder();

            try
            {
                var format = "{0}.{1}";
                if (!includeMethod)
                    format = "{0}";

                var st = new StackTrace(true);
                var sf = st.GetFrames();

                for (var i = sf.Length - 1; i > -1; i--)
                {
                    var stackFrame = sf[i];
                    if (stackFrame.GetFileName() != null && stackFrame.GetFileName().Contains("Logger"))
                        break;

                    var method = stackFrame.GetMethod().Name;
                    var module = stackFrame.GetMethod().Module;
                    var s = string.Format(format, module, method);

                    // A segment already present anywhere in the text so far is dropped; the test
                    // is a substring check on the whole string.
                    if (removeDuplicates)
                        if (ret.ToString().Contains(s))
                            continue;

                    if (s.Contains("System.Web.dll") || s.Contains("CommonLanguageRuntimeLibrary") || s.Contains("ElroRia.Data.dll.Log") || s.Contains("ElroRia.Data.dll.StackText"))
                        continue;

                    if (ret.Length > 0)
                        ret.Append("->");

                    ret.Append(s);
                }
            }
            catch
            {
                // ignored
            }

            return ret.ToString();
        }

        /// <summary>
        /// Every public logging method ends here. LogEntry.Message must be non-null: a null message
        /// throws at the StartsWith check and falls to the catch.
        /// </summary>
        private void LogMessageInternal()
        {
            var source = "";

            try
            {
                // "MelsaRia" or an empty source is replaced with the module call chain, without
                // method names and with duplicates removed.
                if (LogEntry.Source == "MelsaRia" || string.IsNullOrEmpty(LogEntry.Source))
                    LogEntry.Source = StackText(false, true);

                source = LogEntry.Source;
                // Strips the ". " left when an empty prefix was joined to an exception message.
                if (LogEntry.Message.StartsWith(". "))
                    LogEntry.Message = LogEntry.Message.Substring(2);

                // Repeat suppression for consecutive identical message and subject;
                // ItemInformation always resets the counter instead. Trace: the first occurrence
                // is stored with count 0; the second is logged and count becomes 1; the third is
                // logged with the repeat notice and count becomes 2; the fourth and later return
                // unlogged until a different message arrives.
                if (m_LastMessage == LogEntry.Message && m_LastSubject == LogEntry.Subject && LogEntry.LogType != LogType.ItemInformation)
                {
                    if (m_LastMessageCount == 1)
                        LogEntry.Message += " ** Repeated Message - next repeats will not be logged **";

                    if (m_LastMessageCount > 1)
                        return;

                    m_LastMessageCount++;
                }
                else
                {
                    m_LastMessageCount = 0;
                    m_LastMessage = LogEntry.Message;
                    m_LastSubject = LogEntry.Subject;
                }

                // Null-reference messages get the caller chain with method names, whatever the log
                // type.
                if (LogEntry.Message.Contains("Object reference not set to an instance of an object"))
                    LogEntry.TechyInfo = "OBJECT REF ERROR. " + LogEntry.TechyInfo + ".  **STACK:" + StackText();

                // Warnings and errors without TechyInfo get the caller chain as their technical
                // detail.
                if (string.IsNullOrEmpty(LogEntry.TechyInfo))
                    if (LogEntry.LogType == LogType.Warning || LogEntry.LogType == LogType.Error)
                        LogEntry.TechyInfo = StackText();

                var repo = new LogRepository(ConnectionString);
                // A false result from the repository marks the database as down; the entry still
                // goes to axLogging below.
                DatabaseIsDown = !repo.Add(LogEntry);

                // Each type goes to the matching axLogging level; ItemInformation is written as
                // information prefixed "ITEM", and Error, ItemAudit, any other type or a null type
                // go out as errors.
                if (LogEntry.LogType != null)
                    switch (LogEntry.LogType)
                    {
                        case LogType.Information:
                            axLogging.LogInformationMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}");
                            break;
                        case LogType.Warning:
                            axLogging.LogWarningMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}");
                            break;
                        case LogType.Techy:
                            axLogging.LogTechyMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}");
                            break;
                        case LogType.ItemInformation:
                            axLogging.LogInformationMessage(source, $"ITEM {LogEntry.Subject} - {LogEntry.Message}");
                            break;
                        default:
                            axLogging.LogErrorMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}");
                            break;
                    }
                else
                    axLogging.LogErrorMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}");

                LastMessage = LogEntry.Message;
                // Resets the entry for the next call on this instance; the repeat-suppression
                // return above skips this reset.
                LogEntry.Reset(false, false);
                m_LastExceptionMessage = null;
            }
            catch (Exception ex)
            {
                // A write failure is echoed to axLogging only when its text differs from the last
                // one and the database is not marked down, so a persistent failure is reported
                // once.
                if (m_LastExceptionMessage != ex.Message && !DatabaseIsDown)
                {
                    axLogging.LogErrorMessage(source, $"{LogEntry.Subject} - {LogEntry.Message}. {ex.Message}");
                    m_LastExceptionMessage = ex.Message;
                }
            }
        }

        /// <summary>
        /// Appends a period unless the builder is empty or already ends with one.
        /// </summary>
        private static void AppendPeriod(ref StringBuilder sb)
        {
            if (sb.Length > 0 && sb[sb.Length - 1] != '.')
                sb.Append(".");
        }

        /// <summary>
        /// A null message yields an entry whose text is "LogMessage is empty", with no other fields
        /// set.
        /// </summary>
        private LogEntry ConvertToLogEntry(LogMessage msg)
        {
            if (msg != null)
                return new LogEntry
                {
                    AuditType = ElroRia.Data.AuditType.VerifyItem,
                    Message = msg.Message,
                    Subject = msg.Subject,
                    Benchmark = msg.Benchmark,
                    TechyInfo = msg.TechyInfo
                };

            msg = new LogMessage {Message = "LogMessage is empty"};
            return new LogEntry {Message = msg.Message};
        }

        #endregion

        #region Verify Library methods

        /// <summary>
        /// Each method taking a LogMessage writes a Techy entry tagged VerifyItem for the current
        /// ItemId with the message's subject, whatever level the caller asked for.
        /// </summary>
        public void LogInformationMessage(LogMessage msg)
        {
            Subject = msg.Subject;
            LogTechyMessage(ItemId, ElroRia.Data.AuditType.VerifyItem, msg.Message);
        }

        public void LogWarningMessage(LogMessage msg)
        {
            Subject = msg.Subject;
            LogTechyMessage(ItemId, ElroRia.Data.AuditType.VerifyItem, msg.Message);
        }

        public void LogErrorMessage(LogMessage msg)
        {
            Subject = msg.Subject;
            LogTechyMessage(ItemId, ElroRia.Data.AuditType.VerifyItem, msg.Message);
        }

        public void LogErrorMessage(Exception ex, LogMessage msg)
        {
            Subject = msg.Subject;
            // The exception's deep message replaces any earlier TechyInfo.
            TechyInfo = ex.DeepMessage();
            LogTechyMessage(ItemId, ElroRia.Data.AuditType.VerifyItem, msg.Message);
        }



        #endregion

        #region Properties that act on LogEntry
        /// <summary>
        /// These properties read and write the current LogEntry directly, so values set here apply
        /// to the next Log call on this instance.
        /// </summary>
        public string Subject
        {
            get => LogEntry.Subject;
            set => LogEntry.Subject = value;
        }

        public int? UserId
        {
            get => LogEntry.UserId;
            set => LogEntry.UserId = value;
        }

        /// <summary>
        /// The upper-case ID properties are aliases for the ones above.
        /// </summary>
        public int? UserID
        {
            get => UserId;
            set => UserId = value;
        }

        public long? ItemId
        {
            get => LogEntry.ItemId;
            set => LogEntry.ItemId = value;
        }

        public long? BatchId
        {
            get => LogEntry.BatchId;
            set => LogEntry.BatchId = value;
        }

        public long? ItemID
        {
            get => ItemId;
            set => ItemId = value;
        }

        public long? FileIdentifier
        {
            get => LogEntry.FileId;
            set => LogEntry.FileId = value;
        }

        /// <summary>
        /// Write-only: copies the item's id and batch id onto the entry and ignores null.
        /// </summary>
        public Item Item
        {
            set
            {
                if (value != null)
                {
                    LogEntry.ItemId = value.Id;
                    LogEntry.BatchId = value.BatchId;
                }
            }
        }

        public AuditType? AuditType
        {
            get => LogEntry.AuditType;
            set => LogEntry.AuditType = value;
        }

        /// <summary>
        /// The setter discards its value; the connection string comes only from the constructor.
        /// </summary>
        public string DBConnection
        {
            get => ConnectionString;
            set { }
        }

        public long? FileID
        {
            get => FileIdentifier;
            set => FileIdentifier = value;
        }

        /// <summary>
        /// Looks up the current user on every read; assigning does nothing.
        /// </summary>
        public string UserName
        {
            get => new UserManager().GetCurrentUser().Name;
            set { }
        }

        #endregion
    }
}
