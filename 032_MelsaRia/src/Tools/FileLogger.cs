/*
 * Collects the fields of one log entry in instance properties, set directly or through the typed
 * Log methods, and appends them as one comma-separated line to a .log file in LogDirectory. Every
 * public entry point ends in LogMessage(), which replaces empty fields with empty strings and
 * hands them to the private static LogMessage. That method fills a missing techy trail from the
 * call stack for non-information entries and calls LogMessageToFile, which formats the row and
 * appends it under a process-wide lock. Benchmark and TechyInfo are cleared after each entry,
 * while LogType, Subject and SetName stay until overwritten. Failures while writing are swallowed,
 * so the write itself does not throw to the caller.
 */
using MelsaRia.Interfaces;
using MelsaRia.Internal.Extensions;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;

namespace MelsaRia.Tools
{
    /// <summary>
    /// File Logger
    /// </summary>
    public class FileLogger : ILogger
    {
        #region Properties 

        public string LogDirectory { get; set; }

        /// <summary>
        /// Written into the row's fifth column; -1 is turned into null downstream, which prints as
        /// an empty column.
        /// </summary>
        public long ContextHandle { get; set; }  //user something to track what part of the code we are in ... log handle, session handle?

        public ELogType LogType { get; set; }

        public string Subject { get; set; }

        public string Message { get; set; }

        public string Benchmark { get; set; }

        public string SetName { get; set; }

        public string TechyInfo { get; set; }

        public string DBConnection { get; set; }

        public long? FileID { get; set; }

        public long? ItemID { get; set; }

        public string UserName { get; set; }

        public double BenchmarkMs { get; set; }

        #endregion

        #region Constructor
        /// <summary>
        /// With an empty LogDirectory, Path.Combine yields a bare file name, so the log lands in
        /// the process's current working directory.
        /// </summary>
        public FileLogger()
        {
            Init("");
        }
        public FileLogger(string _LogDirectory)
        {
            Init(_LogDirectory);
        }

        public FileLogger(string _LogDirectory, string _Subject)
        {
            Init(_LogDirectory);
            Subject = _Subject;
        }

        #endregion

        //we must lock to ensure the file is not accessed simultaneously 
        public static object m_FileSyncLock = new Object();

        /// <summary>
        /// Init() initializes variable values
        /// </summary>
        public void Init(string _LogDirectory)
        {
            LogDirectory = _LogDirectory;
            // LogType starts as Error, so a plain LogMessage() call that never sets it writes an
            // error row; ContextHandle is not reset here and keeps its value.
            LogType = ELogType.Error;
            Subject = "";
            Message = "";
            TechyInfo = "";
            Benchmark = "";
            SetName = "";
        }

        /// <summary>
        /// Turns a null techy string into an empty one so the formatting below always receives a
        /// string.
        /// </summary>
        private static void ImproveTechyInfo(ref string _TechyInfo)
        {
            if (String.IsNullOrEmpty(_TechyInfo))
            {
                _TechyInfo = "";
            }
        }
        private static void ImproveSubject(ref string _Subject)
        {
            try
            {
                // Only an empty subject is replaced. The stack is walked from the caller outward,
                // and the first method whose declaring type's full name contains none of "Base",
                // "Logger" or "System." becomes the subject, which skips this class's own frames.
                if ((String.IsNullOrEmpty(_Subject)))
                {
                    //method where error occured
                    var stackTrace = new StackTrace();

                    //Start at 1 because 0 is LogMessage function call
                    for (int i = 1; i < stackTrace.FrameCount; i++)
                    {
                        var stackFrame = stackTrace.GetFrame(i);
                        // If no frame qualifies, the subject stays empty; any exception, such as a
                        // frame with no declaring type, ends the walk with the subject unchanged.
                        if (stackFrame.GetMethod().DeclaringType.FullName == null || (((stackFrame.GetMethod().DeclaringType.FullName.Contains("Base") ||
                                                                                        (stackFrame.GetMethod().DeclaringType.FullName.Contains("Logger")) ||
                                                                                        (stackFrame.GetMethod().DeclaringType.FullName.Contains("System.")))))) continue;
                        _Subject = stackFrame.GetMethod().Name;
                        break;
                    }
                }
            }
            catch
            {
                // ignored
            }
        }


        private static void LogMessageToFile(string _Source,
                               string _LogDirectory,
                               long? _ContextHandle,
                               ELogType _LogType,
                               string _Subject,
                               string _SetName,
                               long _ContactHandle,
                               string _Message,
                               string _Benchmark,
                               string _TechyInfo)
        {
            /* Build Row
             * Date, Source, Log Type, Set Name, 
             * Contact,
             * Message,
             * MSec,
             * Techy Info*/
            char[] charsToTrim = { '\n', '\t', '\r', ',' };

            try
            {
                ImproveTechyInfo(ref _TechyInfo);
                // The derived subject changes only this parameter, not the Subject property, so an
                // empty Subject is looked up again from the stack on every entry.
                ImproveSubject(ref _Subject);

                var sb = new StringBuilder();
                // Column order is timestamp, subject, log type, set name, context handle, message,
                // benchmark, techy info. charsToTrim holds newline, tab, carriage return and
                // comma, the characters that would split a one-line comma-separated row.
                sb.Append(DateTime.Now.ToString("u"));
                sb.Append(", ");
                sb.Append(_Subject.StripAndPad(charsToTrim, 12));
                sb.Append(", ");
                sb.Append(_LogType.ToString().StripAndPad(charsToTrim, 11));
                sb.Append(", ");
                sb.Append(_SetName.StripAndPad(charsToTrim, 15));
                sb.Append(", ");
                // A null handle prints as an empty string through Nullable ToString.
                sb.Append(_ContextHandle.ToString().StripAndPad(charsToTrim, 7));
                sb.Append(", ");
                // Replace works on non-overlapping pairs in one pass, so four spaces in a row
                // become two, not one.
                sb.Append(_Message.Strip(charsToTrim).Replace("  "," "));
                sb.Append(", ");
                sb.Append(_Benchmark.Strip(charsToTrim));
                sb.Append(", ");
                sb.AppendLine(_TechyInfo.Strip(charsToTrim));

                // The file name is built from the current date plus .log inside _LogDirectory.
                var logFileName = Path.Combine(_LogDirectory, $"{DateTime.Now.ToYYYYMMDD()}.log");

                // Up to five attempts, with a 10 ms pause after each failure, including the last.
                // The lock covers only threads of this process, so these retries are what wait out
                // a file held elsewhere; after the fifth failure the row is dropped.
                for (int i = 0; i < 5; i++)
                {
                    try
                    {
                        // m_FileSyncLock is static, so all FileLogger instances in the process
                        // share it and their appends through this method do not interleave; the
                        // pause below sits outside it so other threads can write meanwhile.
                        lock (m_FileSyncLock)
                        {
                            File.AppendAllText(logFileName, sb.ToString());
                        }
                        break; //end loop
                    }
                    catch
                    {
                        //ignored
                    }
                    Thread.Sleep(10);
                }
            }
            catch (Exception)
            {
                //ignored
            }
        }

        private static void LogMessage(string _LogDirectory,
                              long? _ContextHandle,
                              ELogType _LogType,
                              string _Subject,
                              string _SetName,
                              long _ContactHandle,
                              string _Message,
                              string _Benchmark,
                              string _TechyInfo)
        {
            var eventLogSource = "";
            try
            {
                // GetEntryAssembly can return null, for instance when called from unmanaged code;
                // the resulting exception is caught and the calling assembly is tried instead.
                eventLogSource = Assembly.GetEntryAssembly().GetName().Name;
            }
            catch
            {
                //ignored
            }

            try
            {
                if (string.IsNullOrEmpty(eventLogSource))
                {
                    eventLogSource = Assembly.GetCallingAssembly().GetName().Name;
                }
            }
            catch
            {
                //ignored
            }

            try
            {
                //Can't accept null values fro parameters

                if (string.IsNullOrEmpty(_Subject))
                    _Subject = "";

                if (string.IsNullOrEmpty(_Benchmark))
                    _Benchmark = "";

                // -1 is treated as no handle, giving an empty context column.
                if ((_ContextHandle == -1))
                    _ContextHandle = null;

                //add stuff if nothing is set
                if (String.IsNullOrEmpty(_TechyInfo))
                {
                    // Only warnings and errors get a stack trail; information entries, including
                    // those from LogTechyMessage, stay without one.
                    if (_LogType != ELogType.Information)
                    {
                        var stackTrace = new StackTrace();
                        var serrInfo = new StringBuilder();
                        var techyInfoIndex = 0;
                        foreach (var stackFrame in stackTrace.GetFrames())
                        {
                            //This is a stack of this method (and other methods in this file) used for logging errors....
                            // we are making it a little shorter by skipping the logging methods
                            if ((!((stackFrame.GetMethod().Name.Contains("Log")) && ((stackFrame.GetMethod().Name.Contains("Message"))))))
                            {
                                serrInfo.AppendFormat("at {0} ", stackFrame.GetMethod().Name);
                                techyInfoIndex++;
                            }

                            if (techyInfoIndex >= 5)
                                break;
                        }

                        _TechyInfo = serrInfo.ToString();
                    }
                }

                if (String.IsNullOrEmpty(_Message))
                    _Message = "";

                var machine = Environment.MachineName;
                var windowsUser = Environment.UserName;

                LogMessageToFile(eventLogSource, _LogDirectory, _ContextHandle, _LogType, _Subject, _SetName, _ContactHandle,
                    _Message, _Benchmark, _TechyInfo);

                _TechyInfo = null;
                _Message = null;
                _Benchmark = null;
            }
            catch (Exception)
            {
                //ignored
            }
        }

        #region Public ILog

        /// <summary>
        /// Null or empty fields become empty strings before the static path, so nothing downstream
        /// sees null.
        /// </summary>
        public void LogMessage()
        {
            //Add empty strings if null
            if (String.IsNullOrEmpty(LogDirectory))
                LogDirectory = "";

            if (String.IsNullOrEmpty(Subject))
                Subject = "";

            if (String.IsNullOrEmpty(SetName))
                SetName = "";

            if (String.IsNullOrEmpty(Message))
                Message = "";

            if (String.IsNullOrEmpty(Benchmark))
                Benchmark = "";

            if (String.IsNullOrEmpty(TechyInfo))
                TechyInfo = "";


            // ContextHandle fills both handle parameters.
            LogMessage(LogDirectory, ContextHandle, LogType, Subject, SetName, ContextHandle, Message, Benchmark, TechyInfo);

            //reset after use
            Benchmark = "";
            // Clearing these keeps one entry's benchmark and techy text out of the next; a later
            // error without techy info therefore gets a fresh stack trail.
            TechyInfo = "";

        }



        public void LogMessage(ELogType _LogType, string _Message, string _TechyInfo)
        {
            LogType = _LogType;
            Message = _Message;
            TechyInfo = _TechyInfo;

            LogMessage();
        }

        public void LogInformationMessage(string _Message)
        {
            LogType = ELogType.Information;
            Message = _Message;
            LogMessage();
        }

        public void LogWarningMessage(string _Message)
        {
            LogType = ELogType.Warning;
            Message = _Message;
            LogMessage();
        }

        public void LogErrorMessage(string _Message, string _TechyInfo)
        {
            LogType = ELogType.Error;
            Message = _Message;
            TechyInfo = _TechyInfo;
            LogMessage();
        }


        public void LogErrorMessage(string _Message)
        {
            LogType = ELogType.Error;
            Message = _Message;
            LogMessage();
        }


        public void LogErrorMessage(Exception ex, string _MoreMessage)
        {
            LogType = ELogType.Error;
            // With _MoreMessage null and no inner exception, the text is the exception message
            // with a leading and a trailing space; only the first inner exception's message is
            // added, not deeper ones.
            Message = $"{_MoreMessage} {ex.Message} {(ex.InnerException != null ? ex.InnerException.Message : "")}";
            // Techy info is always set here, so the stack-frame trail in the static LogMessage is
            // not built for exception entries; its newlines reach the Strip step along with the
            // other characters in charsToTrim.
            TechyInfo = $"Source:{ex.Source}\nMethod:{ex.TargetSite}\nStack:{ex.StackTrace}";
            LogMessage();
        }


        public void LogErrorMessage(Exception ex)
        {
            // Null extra text interpolates as empty, leaving just the spacing described above.
            LogErrorMessage(ex, null);
        }

        public void LogTechyMessage(string _Message)
        {
            // Techy messages are written as Information entries, so no stack trail is added.
            LogInformationMessage(_Message);
        }

        #endregion

    }
}
