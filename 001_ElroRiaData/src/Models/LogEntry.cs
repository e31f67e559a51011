using MelsaRia.Tools.Extensions;
using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Log Entry Class
    /// </summary>
    public class LogEntry
    {
        public const string DefaultLogSource = "MelsaRia";

        private string DefaultSource => DefaultLogSource;

        public LogEntry()
        {
            // Runs a full reset, which also works out the default subject from the call stack.
            Reset(resetSubject: true, resetAudit: true);
        }

        public LogEntry(string message)
        {
            Reset(resetSubject: true, resetAudit: true);
            // Message is set after Reset, because Reset clears it.
            Message = message;
        }

        /// <summary>
        /// Resets the variable on the method call. 
        /// This is really for the entry page but is also called when inserting.
        /// </summary>
        public void Reset(bool resetSubject, bool resetAudit)
        {
            // LogType always returns to Information, but AuditType and Subject reset only when
            // asked, so they can carry over between entries.
            LogType = Data.LogType.Information;
            if( resetAudit )
            {
                AuditType = Data.AuditType.General;
            }
            
            if (resetSubject)
            {
                Subject = DefaultSubject;
            }
            
            // AuditBefore, AuditAfter, LogId and the id fields are not cleared here, so they keep
            // their values across a Reset.
            Message = "";
            Benchmark = "";
            TechyInfo = "";
            IncludeInAuditCount = false;
            Source = DefaultSource;
        }

        #region Properties

        public long? LogId { get; set; }

        public DateTime? LogDateTime { get; set; }

        /// <summary>
        /// type defined by the enumerated LogType 
        /// see View page resources for how it should be named.
        /// </summary>
        public LogType? LogType { get; set; }

        /// <summary>
        /// Audit type defined by AuditTypes table on the database.
        /// </summary>
        public AuditType? AuditType { get; set; }

        /// <summary>
        /// optional.  Only one of these can be populated.
        /// </summary>
        public long? ItemId { get; set; }

        /// <summary>
        /// optional.  Only one of these can be populated.
        /// </summary>
        public long? BatchId { get; set; }

        public int? UserId { get; set; }

        /// <summary>
        /// optional.  Only entered if file ops are involved.
        /// </summary>
        public long? FileId { get; set; }

        /// <summary>
        /// defaults to correct value.
        /// </summary>
        public string Subject { get; set; }
        
        private string _Message = "";
        /// <summary>
        /// Message can't be null or database errors will ensue.
        /// </summary>
        public string Message
        {
            get
            {
                // Null comes back as an empty string, so readers never see null even after null is
                // assigned.
                if(string.IsNullOrEmpty(_Message) )
                    return "";
                else
                    return _Message;
            }
            set
            {
                _Message = value;
            }
        }
        
        /// <summary>
        /// Source of the log defaults to what is at the top of this class but can be set to another value.
        /// </summary>
        public string Source { get; set; }
        
        /// <summary>
        /// Used to log a benchmark. Records found, calculation times or anything else you can think of.
        /// The screen won't include this data unless it's populated so a message becomes important even with a benchmark.  
        /// Include calculation details in the message field.
        /// We really didn't want to calculate anything so fields are optional. 
        /// logging is already slow enough. :)
        /// </summary>
        public string Benchmark { get; set; }

        public string TechyInfo { get; set; }
        
        /// <summary>
        /// When entry is audit, populate this to show something that was updated in a table.  
        /// We leave the formatting of this up to whomever calls the log object.
        /// </summary>
        public string AuditBefore { get; set; }
        
        /// <summary>
        /// When entry is audit, populate this to show something that was updated in a table.  
        /// We leave the formatting of this up to whomever calls the log object.
        /// </summary>
        public string AuditAfter { get; set; }

        /// <summary>
        /// flag in case it becomes useful to have a counter of some type of audit.
        /// </summary>
        public bool IncludeInAuditCount { get; set; }

        /// <summary>
        /// name of the active user running the app.
        /// </summary>
        public string UserName => System.Environment.UserName;

        private string _Computer;
        /// <summary>
        /// name of the server/client getting logged.
        /// </summary>
        public string Computer
        {
            get
            {
                // Falls back to the machine name lazily, on first read, whenever no value or an
                // empty value has been set.
                if(string.IsNullOrEmpty(_Computer) )
                    _Computer = System.Environment.MachineName;
                
                return _Computer;
            }
            set
            {
                _Computer = value;
            }
        }
        
        /// <summary>
        /// helps the log to be more useful by assigning context meaning even if the values are not populated in the subject or message.
        /// </summary>
        [ExcludeProperty()]
        public LogEntryContext Context { get; set; }

        #endregion

        /// <summary>
        /// generates a default subject entry based on a few clever rules.
        /// </summary>
        string DefaultSubject
        {
            get
            {
                string subject = "";
                try
                {
                    // File info is skipped; only the method and type names are needed, which keeps
                    // the stack walk cheaper.
                    StackTrace stackTrace = new StackTrace(fNeedFileInfo: false);
                    int FrameCount = stackTrace.FrameCount;

                    // Starts at 1 to skip frame 0, the getter itself, then walks outward until it
                    // reaches the first frame not filtered out as logging, base-class, constructor
                    // or framework code.
                    for (int i = 1; i < FrameCount; i++)
                    {
                        var sf = stackTrace.GetFrame(i);
                        // A frame with no declaring type throws here, and that lands in the catch,
                        // giving "System".
                        string ParentClassname = sf.GetMethod().DeclaringType.FullName;
                        string MethodName = sf.GetMethod().Name;
                        if ((ParentClassname != null) &&
                                 (ParentClassname.Contains("Base") == false) &&
                                 (ParentClassname.Contains("LogEntry") == false) &&
                                 (ParentClassname.Contains("DefaultSubject") == false) &&
                                 (MethodName.Contains("Log") == false) &&
                                 (MethodName.Contains("ctor") == false) &&
                                 (ParentClassname.Contains("System.") == false))
                        {
                            // Converts a click handler name into readable words, for example
                            // "buttonSaveBatch_Click" becomes "Save Batch".
                            subject = MethodName.Replace("button", "").Replace("_Click", "").InsertSpacesBeforeCaps();
                            break;
                        }
                    }
                }
                catch
                {
                    // On any failure during the stack walk the subject becomes "System"; if no
                    // frame matches, it stays empty.
                    subject = "System";
                }
                return subject;
            }
        }

    } // class LogEntry        

} // namespace ElroRia.Data.Models
