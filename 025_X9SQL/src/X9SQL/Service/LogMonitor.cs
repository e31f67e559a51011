/*
 * Supplies the pieces LogMonitorBase needs from this service. Notifications go through
 * Notification and the business-day test through X9Calendar. Both log lookups query the activity
 * log with X9Query and reduce each entry to its time and message.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using ElroRia.Data;

using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

namespace X9SQL.Service
{
    internal class LogMonitor : LogMonitorBase
    {
        public LogMonitor()
        {
            Logger = new AMCLogger();
        }

        protected override void OnNotifyErrors(string errorsFilename, string msg)
        {
            // Unlike the missing-expected notice below, this notice also passes the name of the
            // errors file.
            Notification.Errors("Log Monitor Found", msg, "Please review the errors in the Activity Log", errorsFilename);
        }

        protected override void OnNotifyMissingExpected(string msg)
        {
            Notification.Error("Log Monitor Found", msg, "Please review the errors in the Activity Log");
        }

        protected override bool IsBusinessDay()
        {
            return X9Calendar.IsBusinessDay(DateTime.Now);
        }

        protected override List<LogEntry> OnGetErrorMessages(DateTime startDateTime)
        {
            var queryOptions = new QueryOptions();
            // Error entries are taken from startDateTime up to the current time. Both bounds are
            // passed as strings made by DateTime.ToString, so they follow the current culture's
            // format.
            var criteria = new List<LogEntryCriteria>
            {
                new LogEntryCriteria(ELogEntryField.LogDateTime, startDateTime.ToString(), DateTime.Now.ToString(), EFieldOrder.NoOrder),
                new LogEntryCriteria(ELogEntryField.LogType, ((int)ELogType.Error).ToString(), EFieldOrder.NoOrder)
            };

            var errorEntries = new X9Query(X9Settings.ConnectionString).GetLogEntries(queryOptions, criteria);

            return errorEntries.Select(l => new ElroRia.Data.LogMonitorBase.LogEntry(l.LogDateTime, l.Message)).ToList();
        }

        protected override List<LogEntry> OnGetExpectedMessages(DateTime startDateTime, DateTime endDateTime, string msgPiece)
        {
            var queryOptions = new QueryOptions();
            var criteria = new List<LogEntryCriteria>();

            criteria.Add(new LogEntryCriteria(ELogEntryField.LogDateTime, startDateTime.ToString(), endDateTime.ToString(), EFieldOrder.NoOrder));
            var log = new List<string>();
            log.Add(((int)ELogType.Information).ToString());
            log.Add(((int)ELogType.ItemInformation).ToString());
            // Expected entries are those of either informational type within the given window
            // whose message matches msgPiece under a Like comparison.
            criteria.Add(new LogEntryCriteria(ELogEntryField.LogType, log, EFieldOrder.NoOrder));
            criteria.Add(new LogEntryCriteria(ELogEntryField.Message, msgPiece, EFieldCompareMethod.Like, EFieldOrder.NoOrder));

            var successEntries = new X9Query(X9Settings.ConnectionString).GetLogEntries(queryOptions, criteria);

            return successEntries.Select(l => new ElroRia.Data.LogMonitorBase.LogEntry(l.LogDateTime, l.Message)).ToList();
        }
    }
}
