/*
 * Writes messages at error, warning, information and techy levels. Each goes to the console behind
 * a timestamp and level prefix, and all but techy messages also go to the Windows event log.
 * Overloads without a source use m_cstrEventLogSource. The event-log write creates a missing
 * source in the Application log first and drops any failure there, so an event-log problem does
 * not reach the caller.
 */
using System;
using System.Diagnostics;

namespace MelsaRia.Internal
{
    public class axLogging
    {
        /// <summary>
        /// Default event-log source, also substituted when a null or empty source reaches
        /// WriteToEventLog.
        /// </summary>
        public const string m_cstrEventLogSource = "MelsaRia .NET";
        public static void LogErrorMessage(string strSource, Exception ex)
        {
            string message = ex.Message;
            
            LogToConsole("ERROR  " + ex.Message);

            WriteToEventLog(strSource, message, EventLogEntryType.Error);
        }

        /// <summary>
        /// Only ex.Message is logged; the inner exception and stack trace are not.
        /// </summary>
        public static void LogErrorMessage(Exception ex)
        {
            string message = ex.Message;

            LogToConsole("ERROR  " + ex.Message);

            WriteToEventLog(message, EventLogEntryType.Error);
        }

        public static void LogErrorMessage(string strSource, string strMessage)
        {
            LogToConsole("ERROR  " + strMessage);

            WriteToEventLog(strSource, strMessage, EventLogEntryType.Error);
        }

        public static void LogErrorMessage(string strMessage)
        {
            LogErrorMessage(m_cstrEventLogSource, strMessage);
        }

        public static void LogWarningMessage(string strSource, string strMessage)
        {
            LogToConsole("WARNING  " + strMessage);

            WriteToEventLog(strSource, strMessage, EventLogEntryType.Warning);
        }

        public static void LogWarningMessage(string strMessage)
        {
            LogWarningMessage(m_cstrEventLogSource, strMessage);
        }

        public static void LogInformationMessage(string strSource, string strMessage)
        {
            LogToConsole("INFO  " + strMessage);

            WriteToEventLog(strSource, strMessage, EventLogEntryType.Information);
        }

        public static void LogInformationMessage(string strMessage)
        {
            LogInformationMessage(m_cstrEventLogSource, strMessage);
        }

        /// <summary>
        /// Goes to the console only; strSource is not used and nothing reaches the event log.
        /// </summary>
        public static void LogTechyMessage(string strSource, string strMessage)
        {
            LogToConsole("TECHY  " + strMessage);
        }

        public static void LogTechyMessage(string strMessage)
        {
            LogTechyMessage(m_cstrEventLogSource, strMessage);
        }

        public static void LogToConsole(string strMsg)
        {
            // The timestamp is local time in year-month-day hour:minute:second form, followed by "
            // - " and the message.
            Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - " + strMsg);
        }


        public static void WriteToEventLog(string strMessage, EventLogEntryType eType)
        {
            WriteToEventLog(m_cstrEventLogSource, strMessage, eType);
        }

        public static void WriteToEventLog(string strSource, string strMessage, EventLogEntryType eType)
        {
            try
            {
                if  (System.String.IsNullOrEmpty(strSource))
                    strSource = m_cstrEventLogSource;

                // SourceExists and CreateEventSource can fail without administrative rights; the
                // empty catch then drops the entry silently, and the console line is the only
                // record.
                if (!EventLog.SourceExists(strSource))
                {
                    EventLog.CreateEventSource(strSource, "Application");
                }
                EventLog.WriteEntry(strSource, strMessage, eType);
            }
            catch { } //ignored
        }
    }
}
