/*
 * Helpers that truncate, extend, compare, parse, format and shift DateTime values, mostly measured
 * against the local clock from DateTime.Now. Several helpers build on each other: AtMidnight feeds
 * the yesterday, today and calendar start/end helpers, JustTime feeds TimeTicks and the stamp
 * string, and the nullable IsInRange underlies its non-nullable overload and IsTimeToRun.
 * IsTimeToRun keeps its state in a ref variable that the caller must hold across calls, so that a
 * daily refresh fires once per window. Any date up to and including EarliestDate counts as empty
 * for IsEmpty and DefaultIfEmpty.
 */
using System;

namespace MelsaRia.Internal.Extensions
{
    public static class DateTimeEx
    {
        public static TimeSpan JustTime(this DateTime dt)
        {
            // Subtracts the date's own midnight, so 14:30:15 gives a span of 14h30m15s; DateTime
            // subtraction ignores Kind, so the Unspecified midnight does not skew the result.
            return dt - new DateTime(dt.Year, dt.Month, dt.Day, 0, 0, 0, 0);
        }

        public static long TimeTicks(this DateTime dt)
        {
            // Ticks since midnight, e.g. 00:00:01 gives 10,000,000.
            return dt.JustTime().Ticks;
        }

        public static DateTime AtMidnight(this DateTime dt)
        {
            return new DateTime(dt.Year, dt.Month, dt.Day, 0, 0, 0, 0);
        }

        public static bool IsSameDay(this DateTime dt, DateTime dtCompare)
        {
            // Compares calendar fields only, ignoring time of day and Kind, so 00:00 and 23:59 on
            // one date match.
            return dt.Year == dtCompare.Year && dt.Month == dtCompare.Month && dt.Day == dtCompare.Day;
        }

        public static DateTime AtStartOfDay(this DateTime dt, TimeZoneInfo timeZone)
        {
            // Takes midnight of the day as seen in the target zone, then removes that zone's
            // offset, e.g. a zone at UTC-5 yields 05:00; the offset used is the one in effect at
            // dt, not at that midnight.
            return TimeZoneInfo.ConvertTime(dt, timeZone).Date - timeZone.GetUtcOffset(dt);
        }

        public static DateTime AtEndOfDay(this DateTime dt)
        {
            // Sets the time to 23:59:59.999; the constructor gives Kind Unspecified whatever dt's
            // Kind was.
            return new DateTime(dt.Year, dt.Month, dt.Day, 23, 59, 59, 999);
        }

        public static DateTime AtEndOfDay(this DateTime dt, TimeZoneInfo timeZone)
        {
            // Same shift as AtStartOfDay but onto the zone's 23:59:59.999; at UTC-5 this lands at
            // 04:59:59.999 of the next calendar day.
            return TimeZoneInfo.ConvertTime(dt, timeZone).AtEndOfDay() - timeZone.GetUtcOffset(dt);
        }

        public static DateTime AtStartOfMonth(this DateTime dt)
        {
            return new DateTime(dt.Year, dt.Month, 1, 0, 0, 0, 0);
        }

        public static DateTime AtEndOfMonth(this DateTime dateTime)
        {
            // Returns midnight of the last day, not its last moment; a leap-year February gives
            // day 29 at 00:00.
            return new DateTime(dateTime.Year, dateTime.Month, DateTime.DaysInMonth(dateTime.Year, dateTime.Month));
        }


        public static DateTime EarliestDate()
        {
            // Set falls back to this same value, so a failed parse reads as empty.
            return new DateTime(2000, 1, 1);
        }

        public static DateTime YesterdayAtMidnight()
        {
            return DateTime.Now.AddDays(-1).AtMidnight();
        }

        public static DateTime TodayAtMidnight()
        {
            return DateTime.Now.AtMidnight();
        }

        public static DateTime AtThisTime(this DateTime dt)
        {
            var now = DateTime.Now;
            // Keeps dt's hour, minute and second on today's date; milliseconds are dropped.
            return new DateTime(now.Year, now.Month, now.Day, dt.Hour, dt.Minute, dt.Second);
        }

        public static int StaleMinutes(this DateTime? dt)
        {
            // A missing timestamp counts as zero minutes stale; a future one gives a negative
            // count.
            if (!dt.HasValue) return 0;
            return (int)(DateTime.Now - dt.Value).TotalMinutes;  // truncates to whole minutes
        }


        public static bool IsInRange(this DateTime? dt, DateTime dtCompare, int seconds)
        {
            if (!dt.HasValue) return false;

            // The window is one-sided and inclusive, from dtCompare up to dtCompare plus seconds:
            // with 09:00 and 60, 09:01:00 matches and 08:59:59 does not; a negative seconds value
            // matches nothing.
            return dt >= dtCompare && dt <= dtCompare.AddSeconds(seconds);
        }

        public static bool IsInRange(this DateTime dt, DateTime dtCompare, int seconds)
        {
            // Lifts to nullable so both overloads share one window rule.
            return ((DateTime?)dt).IsInRange(dtCompare, seconds);
        }

        public static bool IsAroundNow(this DateTime? dt, int seconds)
        {
            return dt.IsAround(DateTime.Now, seconds);
        }

        public static bool IsAround(this DateTime? dt, DateTime dtCompare, int seconds)
        {
            if (!dt.HasValue) return false;

            // Symmetric window: with seconds 30 around 12:00, anything from 11:59:30 to 12:00:30
            // matches.
            return dt >= dtCompare.AddSeconds(-seconds) && dt <= dtCompare.AddSeconds(seconds);
        }

        public static bool IsTimeToRun(this DateTime _dtRefreshTime, ref DateTime? _dtLastRefresh, int _nRangeInSeconds)
        {
            bool bIsTimeToRun = false;

            // The target is rebuilt on today's date from only the hour and minute of
            // _dtRefreshTime; its seconds are ignored.
            DateTime dtNow = DateTime.Now;

            // get refresh time relative to today's date
            DateTime dtRefresh = new DateTime(
                dtNow.Year,
                dtNow.Month,
                dtNow.Day,
                _dtRefreshTime.Hour,
                _dtRefreshTime.Minute,
                0,
                0);

            // don't send the same refresh command twice
            // only need last refresh time to be within range - 
            //   time cannot day go backwards
            if (_dtLastRefresh.HasValue)
            {
                // A last run already inside today's window suppresses a second run; with refresh
                // 06:00, range 120 and last run 06:00:30, later calls return false, and
                // yesterday's run falls outside tomorrow's window so it fires again.
                if (_dtLastRefresh.IsInRange(dtRefresh, _nRangeInSeconds))
                {
                    return false;
                }
            }

            bIsTimeToRun = dtNow.IsInRange(dtRefresh, _nRangeInSeconds);

            if (bIsTimeToRun)
            {
                // The timestamp is recorded only when the run fires, so the caller must keep the
                // same variable between calls.
                _dtLastRefresh = dtNow;
            }

            return bIsTimeToRun;
        }
        public static DateTime Set(this DateTime dt, int YYYYMMDD, int HHMMSS)
        {
            try
            {
                // Splits the packed integers by decimal division: HHMMSS 93015 gives hour 9,
                // minute 30, second 15, and YYYYMMDD splits the same way by 10000 and 100.
                int nYear = Convert.ToInt32(YYYYMMDD / 10000);
                int nMonth = Convert.ToInt32((YYYYMMDD - (nYear * 10000)) / 100);
                int nDay = Convert.ToInt32((YYYYMMDD - (nYear * 10000)) - (nMonth * 100));
                int nHour = Convert.ToInt32(HHMMSS / 10000);
                int nMinute = Convert.ToInt32((HHMMSS - (nHour * 10000)) / 100);
                int nSecond = Convert.ToInt32((HHMMSS - (nHour * 10000)) - (nMinute * 100));
                return new DateTime(nYear, nMonth, nDay, nHour, nMinute, nSecond);
            }
            catch
            {
                // Any out-of-range part, such as month 13, makes the constructor throw and yields
                // this fixed fallback.
                return new DateTime(2000, 1, 1, 0, 0, 0);
            }
        }

        public static DateTime SetTime(this DateTime dt, int HHMMSS)
        {
            try
            {
                int nYear = dt.Year;
                int nMonth = dt.Month;
                int nDay = dt.Day;
                int nHour = Convert.ToInt32(HHMMSS / 10000);
                int nMinute = Convert.ToInt32((HHMMSS - (nHour * 10000)) / 100);
                int nSecond = Convert.ToInt32((HHMMSS - (nHour * 10000)) - (nMinute * 100));
                return new DateTime(nYear, nMonth, nDay, nHour, nMinute, nSecond);
            }
            catch
            {
                // An invalid time such as 250000 leaves the input unchanged.
                return dt;
            }
        }

        public static string ToYYYYMMDD_HHMM_TimeTicks(this DateTime dt)
        {
            // The minute-resolution stamp gets ticks since midnight appended, which gives
            // sub-minute precision.
            return dt.ToString("yyyyMMdd_HHmm_") + dt.TimeTicks().ToString();
        }

        public static long YYYYMMDD(this DateTime dt)
        {
            return dt.ToYYYYMMDD().ToLong();
        }

        public static long YYYYMMDD(this DateTime? dt)
        {
            // A missing date becomes the string "0" before conversion.
            return dt.ToYYYYMMDD("0").ToLong();
        }

        public static string ToYYYYMMDD(this DateTime dt)
        {
            return dt.ToString("yyyyMMdd");
        }

        public static string ToYYYYMMDD(this DateTime? dt, string na)
        {
            if (!dt.HasValue) return na;
            return dt.Value.ToString("yyyyMMdd");
        }

        public static string ToYYMMDD(this DateTime dt)
        {
            return dt.ToString("yyMMdd");
        }

        public static long YYMMDD(this DateTime dt)
        {
            return dt.ToYYMMDD().ToLong();
        }

        public static string ToMMDDYYYY(this DateTime? dt, string na)
        {
            if (!dt.HasValue) return na;
            // In .NET format strings "/" and ":" are replaced by the current culture's separators,
            // so these display strings vary by culture.
            return dt.Value.ToString("MM/dd/yyyy");
        }

        public static string ToHHMMSS(this DateTime dt)
        {
            return dt.ToString("HHmmss");
        }

        public static long HHMMSS(this DateTime dt)
        {
            return dt.ToHHMMSS().ToLong();
        }

        public static string ToMMDDYY_HHMMSS_ForDisplay(this DateTime? dt, string na = "")
        {
            if (!dt.HasValue) return na;
            return dt.Value.ToString("MM/dd/yy HH:mm:ss");
        }

        public static string ToMMDDYYYY_HHMMSS_ForDisplay(this DateTime? dt, string na = "")
        {
            if (!dt.HasValue) return na;
            return dt.Value.ToString("MM/dd/yyyy HH:mm:ss");
        }

        public static string ToMMDDYY_HHMM_ForDisplay(this DateTime? dt, string na = "")
        {
            if (!dt.HasValue) return na;
            return dt.Value.ToString("MM/dd/yy HH:mm");
        }

        public static string ToyyyyMMdd_HHmmss(this DateTime dt)
        {
            return dt.ToString("yyyyMMdd_HHmmss");
        }

        public static string ToyyyyMMddDashHHmmss(this DateTime dt)
        {
            return dt.ToString("yyyyMMdd-HHmmss");
        }

        public static string ToHHmmss(this DateTime dt)
        {
            return dt.ToString("HHmmss");
        }


        public static string Tommssfff(this DateTime dt)
        {
            // Holds no hour, so the same value recurs every hour.
            return dt.ToString("mmssfff");
        }

        public static DateTime AddBusinessDays(this DateTime dt, int businessDays)
        {
            if (businessDays == 0)      // like excel would do
                return dt;

            if (dt < new DateTime(2015, 1, 1))  // never. days only.
                return dt;

            var ret = dt;
            try
            {
                var numberOfAbsBusinessDays = Math.Abs(businessDays);
                int sign = businessDays > 0 ? 1 : -1;
                // Loops over calendar days in the sign's direction: Friday plus 1 steps to
                // Saturday and Sunday, which extend the count, then Monday after three steps.
                for (int i = 0; i < numberOfAbsBusinessDays; ++i)
                {
                    ret = ret.AddDays(sign);
                    // Each step landing on a Saturday or Sunday lengthens the loop by one, so
                    // weekend days do not use up the count.
                    if (ret.DayOfWeek == DayOfWeek.Saturday ||
                        ret.DayOfWeek == DayOfWeek.Sunday)
                    {
                        ++numberOfAbsBusinessDays;
                    }
                }

            }
            catch { }
            // If AddDays leaves the DateTime range it throws; the value reached before that is
            // returned.
            return ret;

        }

        public static bool IsWeekend(this DateTime dt)
        {
            var ret = false;
            try
            {
                if (dt < new DateTime(2015, 1, 1)) // never. days only.
                    return false;

                // Weekend means Saturday or Sunday only.
                ret = dt.DayOfWeek == DayOfWeek.Saturday ||
                     dt.DayOfWeek == DayOfWeek.Sunday;
            }
            catch
            {
            }
            return ret;
        }

        public static DateTime CalendarDate(int calendarDaysAgo, int maxDays = 7)
        {
            // A negative value or one beyond maxDays falls back to today, e.g. 10 with the default
            // 7 gives now.
            if (calendarDaysAgo < 0 || calendarDaysAgo > maxDays) calendarDaysAgo = 0;
            return DateTime.Now.AddDays(-1 * calendarDaysAgo);
        }

        public static DateTime CalendarStartDate(int calendarDaysAgo, int maxDays = 7)
        {
            return CalendarDate(calendarDaysAgo, maxDays).AtMidnight();
        }

        public static DateTime CalendarEndDate(int calendarDaysAgo, int maxDays = 7)
        {
            var dt = CalendarDate(calendarDaysAgo, maxDays).AtMidnight();
            dt = dt.AddDays(1);
            // One millisecond before the next midnight, 23:59:59.999.
            return dt.AddMilliseconds(-1);
        }

        public static bool IsEmpty(this DateTime? dt)
        {
            if (!dt.HasValue) return true;
            // Both null and any date on or before EarliestDate count as empty.
            if (dt <= DateTimeEx.EarliestDate()) return true;
            return false;
        }

        public static bool IsEmpty(this DateTime dt)
        {
            if (dt == DateTime.MinValue) return true;
            if (dt <= DateTimeEx.EarliestDate()) return true;
            return false;
        }

        public static string DefaultIfEmpty(this DateTime? dt, string na, string format = "G")
        {
            if (dt.IsEmpty()) return na;
            // The "G" default is the culture's general short date and long time.
            return dt.Value.ToString(format);
        }

        public static DateTime ConvertToTimeZone(this DateTime? dt, TimeZoneInfo zone)
        {
            // A null input throws from .Value.
            return TimeZoneInfo.ConvertTime(dt.Value, zone);
        }

        public static DateTime ConvertToTimeZone(this DateTime dt, TimeZoneInfo zone)
        {
            return TimeZoneInfo.ConvertTime(dt, zone);
        }

        public static DateTime ConvertToTimeZone(this DateTime dt, TimeZoneInfo fromZone, TimeZoneInfo toZone)
        {
            // Shifts by the offset difference, both offsets taken at dt, without changing Kind:
            // from UTC-5 to UTC+1 it adds 6 hours.
            return dt.Add(toZone.GetUtcOffset(dt) - fromZone.GetUtcOffset(dt));
        }

        public static DateTime NowInTimeZone(TimeZoneInfo zone)
        {
            // DateTime.Now has Local kind, so the source is the machine's local zone.
            return DateTime.Now.ConvertToTimeZone(zone);
        }

        public static bool IsNullOrMinimumDate(this DateTime? datetime)
        {
            // Only MinValue counts, unlike IsEmpty, which also treats everything up to
            // EarliestDate as empty.
            if (datetime == null || datetime == DateTime.MinValue)
                return true;
            return false;
        }
    }
}
