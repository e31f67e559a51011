/*
 * Scans recent log entries on a timer for two things: errors that no Ignore rule excuses, and
 * Expect messages that did not appear. Start stores the logger and work folder, loads the rule
 * list from an XML file into MonitorList, then starts a repeating timer. Each tick checks the
 * static IsStopping and IsActive switches, then runs MonitorErrors followed by
 * MonitorExpectedMessages. A subclass supplies the log queries, the business-day test and the two
 * notification hooks, so this class only decides what counts as unexpected or missing. Each stage
 * catches its own exceptions and routes them through HandleException, so a failing tick does not
 * stop later ones.
 */
using ElroRia.Data.Imports;
using MelsaRia.Interfaces;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Timers;
using static System.String;

namespace ElroRia.Data
{
    public abstract class LogMonitorBase
    {
        #region Properties

        /// <summary>
        /// Replaced wholesale by Start with the imported rules; both monitoring passes read it on
        /// each tick.
        /// </summary>
        private List<LogMonitorMessage> MonitorList = new List<LogMonitorMessage>();

        /// <summary>If set to false, will not monitor log messages.</summary>
        public bool EnableLogMonitor { get; set; } = true;

        /// <summary>How often to check the log messages.</summary>
        public int IntervalMinutes { get; set; } = 30;

        /// <summary>How far back we should check the log messages.</summary>
        public int LookBackMinutes { get; set; } = 60;

        /// <summary>Use this to display times in a local time zone</summary>
        public TimeZoneInfo DisplayTimeZone { get; set; } = TimeZoneInfo.Local;

        /// <summary>Set to false if you don't want to monitor.</summary>
        public static bool IsActive { get; set; } = true;

        /// <summary>Set to true if you want this to grind to a halt.</summary>
        public static bool IsStopping { get; set; } = false;

        public IElroRiaLogger Logger { get; set; }

        /// <summary>Where we should store our reports and stuff.</summary>
        public string WorkFolder { get; set; }

        /// <summary>
        /// Timer period in milliseconds; the default 30 minutes gives 30 * 60 * 1000 = 1,800,000
        /// ms, computed in int before widening to double.
        /// </summary>
        public double IntervalMs => IntervalMinutes * 60 * 1000;

        #endregion

        /// <summary>
        /// The logger must be set first, because the null check and every later failure path report
        /// through it. When EnableLogMonitor is false, the rules are never loaded and no timer is
        /// created. Calling Start again reloads the rules and starts a further timer.
        /// </summary>
        public void Start(string logMonitorMessageFilename, IElroRiaLogger logger, string workFolder)
        {
            try
            {
                Logger = logger;
                WorkFolder = workFolder;

                // The throw lands in the catch below, where HandleException falls back to the
                // console because Logger is still null.
                if (Logger == null)
                    throw new Exception("Logger is not set");

                if (!EnableLogMonitor)
                {
                    Logger.LogTechyMessage("Log Monitor is not enabled");
                    return;
                }

                // If the rule file cannot be imported, the exception skips the timer setup, so
                // monitoring never starts.
                var importer = new LogMonitorMessagesXmlImporter(logMonitorMessageFilename, Logger);
                MonitorList = importer.ImportXml();

                // System.Timers.Timer repeats by default and raises Elapsed on a thread-pool
                // thread, so ticks run off the caller's thread. A zero or negative IntervalMinutes
                // makes this constructor throw, which the catch reports.
                var timer = new Timer(IntervalMs);
                timer.Elapsed += LogMonitorTimer_Elapsed;
                timer.Enabled = true;
                timer.Start();

                Logger.LogTechyMessage($"Started log monitor with {IntervalMinutes} minute interval ({IntervalMs}ms)");
            }
            catch (Exception ex)
            {
                HandleException(ex, "Error starting Log Monitor");
            }
        }


        /// <summary>
        /// Error sink for every stage: it writes to the console when no logger was supplied,
        /// otherwise it logs an error carrying the exception.
        /// </summary>
        private void HandleException(Exception ex, string msg)
        {
            if (Logger == null)
#pragma warning disable S2228 // Console logging should not be used
                Console.WriteLine("Error in Log Monitor - no logger. " + msg + ". " + ex.Message);
#pragma warning restore S2228 // Console logging should not be used
            else
                Logger.LogErrorMessage(ex, msg);
        }

        /// <summary>
        /// IsStopping is checked before IsActive, and both are static, so setting either affects
        /// every monitor instance in the process. The catch keeps an exception from escaping the
        /// timer callback.
        /// </summary>
        private void LogMonitorTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                if (IsStopping)
                    return;

                if (!IsActive)
                {
                    Console.WriteLine("Monitoring log messages skipped.  Not active server");
                    return;
                }

                Console.WriteLine("Monitoring log messages...");
                MonitorErrors();
                MonitorExpectedMessages();
            }
            catch (Exception ex)
            {
                HandleException(ex, "Error in Log Monitor");
            }
        }

        /// <summary>
        /// Asks the subclass for errors since LookBackMinutes ago, drops those matching an Ignore
        /// rule, then writes the rest to a timestamped text file before notifying. A null result
        /// from OnGetErrorMessages ends the pass quietly, and an empty list produces no file and no
        /// notification.
        /// </summary>
        private void MonitorErrors()
        {
            try
            {
                var startDateTime = DateTime.Now.AddMinutes(-LookBackMinutes);
                var errors = OnGetErrorMessages(startDateTime);
                var reportList = new List<string>();

                if (errors == null)
                    return;

                if (errors.Count > 0)
                    foreach (var e in errors)
                    {
                        var isMatch = false;

                        // Only Ignore entries from the monitor list are compared, without regard to
                        // case; the first match stops the search.
                        foreach (var m in MonitorList)
                            if (m.MessageType == LogMonitorMessageType.Ignore)
                            {
                                // Both sides are upper-cased so the comparison ignores case; a
                                // null message on the entry or the rule throws here, and this
                                // method's catch ends the whole pass without a report.
                                var msgToMatch = e.Message.ToUpper();
                                var msgInList = m.Message.ToUpper();

                                switch (m.MatchType)
                                {
                                    case LogMessageMatchType.Full:
                                        isMatch = msgToMatch == msgInList;
                                        break;
                                    case LogMessageMatchType.Contains:
                                        isMatch = msgToMatch.Contains(msgInList);
                                        break;
                                    case LogMessageMatchType.StartsWith:
                                    // StartsWith is also the fallback for any other MatchType
                                    // value; a rule "TIMEOUT" matches "Timeout after 30s" this way
                                    // but not "Request timeout".
                                    default:
                                        isMatch = msgToMatch.StartsWith(msgInList);
                                        break;
                                }

                                if (isMatch)
                                    break;
                            }

                        // Each report line is the entry time, a tab, then the message with
                        // numerics replaced by X, so lines that differ only in ids or amounts read
                        // alike.
                        if (!isMatch)
                            reportList.Add($"{e.LogDateTime}\t{e.Message.ReplaceNumerics('X')}");
                    }


                if (reportList.Count > 0)
                {
                    // The yyMMdd_HHmmss stamp gives a two-digit year, month and day, an
                    // underscore, then 24-hour time to the second; a null WorkFolder makes
                    // Path.Combine throw, and the catch reports it.
                    var mrFile = Path.Combine(WorkFolder, "MonitorErrors_" + DateTime.Now.ToString("yyMMdd_HHmmss") + ".txt");
                    File.WriteAllLines(mrFile, reportList);

                    var msg = $"{reportList.Count} errors found in the last {LookBackMinutes} minutes. Numbers have been replaced with Xs.";

                    OnNotifyErrors(mrFile, msg);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, "Error in Monitor Errors");
            }
        }

        /// <summary>
        /// Runs only on business days, as the subclass defines them. For each Expect rule it picks
        /// a search window, asks the subclass for matching entries, and notifies when none are
        /// found. Rules without a time range are searched over the lookback window on every tick.
        /// </summary>
        private void MonitorExpectedMessages()
        {
            try
            {
                if (!IsBusinessDay())
                    return;

                var endDateTime = DateTime.Now;
                var startDateTime = endDateTime.AddMinutes(-LookBackMinutes);

                foreach (var m in MonitorList)
                    if (m.MessageType == LogMonitorMessageType.Expect)
                    {
                        var searchStart = startDateTime;  // by default uses the lookback minutes 
                        var searchEnd = endDateTime; // by default uses the lookback minutes
                        // Starts true only for rules without a time range; ranged rules must earn
                        // it below.
                        var doSearch = !m.EnableTimeRange;

                        // if enabletimerange is true and there is a start time
                        if (m.EnableTimeRange)
                        {
                            var start = m.StartTimeLocalTime(DisplayTimeZone);
                            var end = m.EndTimeLocalTime(DisplayTimeZone);
                            if (start != null && end != null)
                            {
                                // A ranged rule is searched only when its end time, in local time,
                                // falls inside the current lookback window, and then the search
                                // covers the rule's own start-to-end range. Example: with lookback
                                // 60 and end 09:00, a tick at 09:30 (window 08:30 to 09:30)
                                // searches, and a tick at 10:15 (window 09:15 to 10:15) does not.
                                if (!doSearch)
                                    if (end >= startDateTime && end <= endDateTime)
                                    {
                                        doSearch = true;
                                        searchStart = start.Value;
                                        searchEnd = end.Value;
                                    }
                            }
                            else
                            {
                                // Missing or unparseable times leave doSearch false, so the rule
                                // is skipped with this warning on every tick.
                                Logger.LogWarningMessage("LogMonitorMessages.xml has an Expect message with EnableTimeRange=true without correct start and end times");
                            }
                        }

                        if (doSearch)
                        {
                            // Only the count is used: any single match in the window satisfies the
                            // rule.
                            var errors = OnGetExpectedMessages(searchStart, searchEnd, m.Message);

                            if (errors.Count == 0)
                            {
                                // The window is converted from local time back to DisplayTimeZone
                                // for the message, the reverse of the zone order used when reading
                                // the rule's times.
                                OnNotifyMissingExpected($"Expected logs for \"{m.Message}\" not found between {searchStart.ConvertToTimeZone(TimeZoneInfo.Local, DisplayTimeZone)} and {searchEnd.ConvertToTimeZone(TimeZoneInfo.Local, DisplayTimeZone)} (display time)");
                            }
                        }
                    }

            }
            catch (Exception ex)
            {
                HandleException(ex, "Error in Monitor Expected Messages");
            }
        }

        /// <summary>
        /// Hooks a subclass must supply: notifications for the error report and for a missing
        /// expected message, the two log queries, and the business-day test that gates the
        /// expected-message check.
        /// </summary>
        protected abstract void OnNotifyErrors(string errorsFilename, string msg);
        protected abstract void OnNotifyMissingExpected(string msg);
        protected abstract List<LogEntry> OnGetErrorMessages(DateTime startDateTime);
        protected abstract List<LogEntry> OnGetExpectedMessages(DateTime startDateTime, DateTime endDateTime, string msgPiece);
        protected abstract bool IsBusinessDay();

        /// <summary>
        /// Log row the subclass returns from its queries; the monitor reads only LogDateTime and
        /// Message.
        /// </summary>
        public class LogEntry
        {
            public DateTime? LogDateTime { get; set; }
            public string Message { get; set; }

            public LogEntry()
            {
            }

            public LogEntry(DateTime? logDateTime, string message)
            {
                LogDateTime = logDateTime;
                Message = message;
            }
        }
    }
}
