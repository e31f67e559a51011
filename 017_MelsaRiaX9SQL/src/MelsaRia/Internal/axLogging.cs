/*
 * Writes log messages to the console with a timestamp. Errors, warnings and information messages
 * also go to the Windows Application event log. Overloads without a source use the fixed default
 * source, and techy messages go only to the console. Event log failures are swallowed, so no
 * logging call fails because of the event log.
 */
using System;
using System.Diagnostics;

namespace MelsaRia.Internal
{
    public class axLogging
    {
        #region CONSTANTS

        /// <summary>
        /// Default event source, used when a caller gives no source or an empty one.
        /// </summary>
        public const string m_cstrEventLogSource = "MelsaRia .NET";

        #endregion

        #region LOGGING

        /// <summary>
        /// Write Error Message to event viewer
        /// </summary>
        public static void LogErrorMessage(string strSource, Exception ex)
        {
            var strMessage = ex.Message;
            LogToConsole("ERROR  " + ex.Message);
            WriteToEventLog(strSource, strMessage, EventLogEntryType.Error);
        }

        public static void LogErrorMessage(Exception ex)
        {
            // Only the exception's message is logged; its type, stack trace and inner exceptions
            // are not.
            var strMessage = ex.Message;
            LogToConsole("ERROR  " + ex.Message);
            WriteToEventLog(strMessage, EventLogEntryType.Error);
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

        /// <summary>
        /// Write Warning Message to event viewer
        /// </summary>
        public static void LogWarningMessage(string strSource, string strMessage)
        {
            LogToConsole("WARNING  " + strMessage);
            WriteToEventLog(strSource, strMessage, EventLogEntryType.Warning);
        }

        public static void LogWarningMessage(string strMessage)
        {
            LogWarningMessage(m_cstrEventLogSource, strMessage);
        }

        /// <summary>
        /// Write Information Message to event viewer
        /// </summary>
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
            // strSource is not used, and the message goes only to the console.
            LogToConsole("TECHY  " + strMessage);
        }

        public static void LogTechyMessage(string strMessage)
        {
            LogTechyMessage(m_cstrEventLogSource, strMessage);
        }

        /// <summary>
        /// Write Message to console window
        /// </summary>
        public static void LogToConsole(string strMsg)
        {
            // The timestamp is local time to the second, in year-month-day order.
            Console.WriteLine(System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - " + strMsg);
        }

        /// <summary>
        /// Write a message to the Event Log
        /// </summary>
        public static void WriteToEventLog(string strMessage, EventLogEntryType eType)
        {
            WriteToEventLog(m_cstrEventLogSource, strMessage, eType);
        }

        public static void WriteToEventLog(string strSource, string strMessage, EventLogEntryType eType)
        {
            try
            {
                if (String.IsNullOrEmpty(strSource))
                {
                    strSource = m_cstrEventLogSource;
                }

                // Creating a source registers it under the Application log. This step and the
                // check can need administrative rights, and any failure here or in the write is
                // discarded by the empty catch.
                if (!EventLog.SourceExists(strSource))
                {
                    EventLog.CreateEventSource(strSource, "Application");
                }

                EventLog.WriteEntry(strSource, strMessage, eType);
            }
            catch { }
        }
        #endregion
    }
}
