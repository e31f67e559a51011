/*
 * Holds one monitoring rule from the rule file: whether it is an Ignore or an Expect rule, the
 * text and how to match it, and an optional daily time range kept as strings. The time properties
 * parse those strings on each read and give null on any failure. The LocalTime methods pass the
 * parsed time to ConvertToTimeZone with the display zone and then the local zone, and
 * LogMonitorBase uses the result to decide when an Expect rule applies.
 */
using Microsoft.VisualBasic.CompilerServices;
using MelsaRia.Tools.Extensions;
using System;
using System.Timers;

namespace ElroRia.Data
{
    class LogMonitorMessage
    {
        #region Properties

        /// <summary>How the log message should be handled.</summary>
        public LogMonitorMessageType MessageType { get; set; }

        /// <summary>The message to look for.</summary>
        public string Message { get; set; }
        /// <summary>
        /// StartsWith is the default when no match type is set.
        /// </summary>
        public LogMessageMatchType MatchType { get; set; } = LogMessageMatchType.StartsWith;

        /// <summary>If this is true, then look for the message only during a specific
        /// time range.</summary>
        public bool EnableTimeRange { get; set; } = false;

        public string StartTimeAsString { get; set; }
        public string EndTimeAsString { get; set; }

        /// <summary>
        /// Parsed on every read; DateTime.Parse of a time-only string such as "09:00" gives that
        /// time on today's date, and a null or unparseable string yields null.
        /// </summary>
        public DateTime? StartTime
        {
            get
            {
                try
                {
                    return DateTime.Parse(StartTimeAsString);
                }
                catch
                {
                    return null;
                }
            }
        }

        public DateTime? EndTime
        {
            get
            {
                try
                {
                    return DateTime.Parse(EndTimeAsString);
                }
                catch
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Any conversion failure also yields null, which LogMonitorBase treats as a rule without
        /// valid times.
        /// </summary>
        public DateTime? StartTimeLocalTime(TimeZoneInfo displayTimeZone)
        {
            try
            {
                return StartTime != null
                    ? StartTime.Value.ConvertToTimeZone(displayTimeZone, TimeZoneInfo.Local)
                    : (DateTime?)null;
            }
            catch
            {
                return null;
            }
        }

        public DateTime? EndTimeLocalTime(TimeZoneInfo displayTimeZone)
        {
            try
            {
                return EndTime != null
                    ? EndTime.Value.ConvertToTimeZone(displayTimeZone, TimeZoneInfo.Local)
                    : (DateTime?)null;
            }
            catch
            {
                return null;
            }
        }


        #endregion
    }
}
