/*
 * Static logging helpers write each message to the console with a timestamp. Error, warning and
 * information messages also go to the Application event log under a source name, which defaults to
 * m_cstrEventLogSource. Techy messages reach the console only.
 */
using System;
using System.Diagnostics;

namespace MelsaRia.Internal
{
    public class axLogging
    {

        public const string m_cstrEventLogSource = "MelsaRia .NET";

        public static void LogErrorMessage(string strSource, Exception ex)
        {
            // Only the exception's Message is logged, not its type or stack trace.
            string strMsg = ex.Message;
            LogToConsole("ERROR  " + strMsg);

            WriteToEventLog(strSource, strMsg, EventLogEntryType.Error);
           
        }
        public static void LogErrorMessage(Exception ex)
        {
            string strMsg = ex.Message;
            LogToConsole("ERROR  " + strMsg);

            WriteToEventLog(strMsg, EventLogEntryType.Error);
            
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

        public static void LogTechyMessage(string strSource, string strMessage)
        {
            LogToConsole("TECHY  " + strMessage);
        }
        public static void LogTechyMessage(string strMessage)
        {
            LogTechyMessage(m_cstrEventLogSource, strMessage);
        }

        
        public static void LogToConsole( string strMsg)
        {
            // Timestamps use local time in a 24-hour format, for example "2000-01-01 13:00:00 -
            // INFO  text".
            Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - " + strMsg);
        }


        public static void WriteToEventLog(string strMessage, EventLogEntryType eType)
        {
            WriteToEventLog(m_cstrEventLogSource, strMessage, eType);
        }
        /// <summary>
        /// Creates the event source under the Application log if it is not registered, which
        /// normally needs administrative rights. Every failure is swallowed so logging never throws
        /// into the caller; when the event log cannot be written, only the console copy remains.
        /// </summary>
        public static void WriteToEventLog(string strSource, string strMessage, EventLogEntryType eType)
        {
            try
            {
                // A null or empty source falls back to the default source name.
                if (string.IsNullOrEmpty(strSource)) { strSource = m_cstrEventLogSource; }

                if (!EventLog.SourceExists(strSource))
                {
                    EventLog.CreateEventSource(strSource, "Application");
                }

               EventLog.WriteEntry(strSource, strMessage, eType);
            }
            catch { }
        }
    }
}
