using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Linq;
using System.Web;

using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Static class for calendar functions
    /// </summary>
    public static class X9Calendar
    {
        /// <summary>
        /// How many days from today do we want the calendar preloaded?
        /// </summary>
        public static int CalendarMarginDays { get; set; }
        /// <summary>
        /// Guards the writes to _LastLoad and to the cached list and its bounds. The checks that
        /// read those fields are not taken under this lock.
        /// </summary>
        private static object lockCalendar = new object();

        /// <summary>
        /// Every day in the calendar that is a business day
        /// </summary>
        static List<CalendarInfo> _BusinessDays = null;
        /// <summary>
        /// Every read goes through LoadBusinessDays, which only hits the database when the cache is
        /// null or empty, so a loaded cache stays put until a forced reload.
        /// </summary>
        private static List<CalendarInfo> BusinessDays
        {
            get
            {
                LoadBusinessDays(false, DateTime.Now);

                return _BusinessDays;
            }
        }
        static DateTime? _EarliestBusinessDay = null;
        static DateTime? _LatestBusinessDay = null;
        static DateTime? _LastLoad = null;

        /// <summary>
        /// The current business day (Today if today is a business day.  Earlier if today is not a business day.)
        /// </summary>
        public static DateTime? CurrentBusinessDay
        {
            get
            {
                return GetBusinessDate(DateTime.Now,0);
            }
        }

        /// <summary>
        /// Load the business days from the database
        /// </summary>
        /// <param name="bForce"></param>
        public static void LoadBusinessDays(bool bForce, DateTime anchorDate)
        {
            DBLogger logger = new DBLogger();
            logger.AuditType = EAuditType.Server;

            try
            {
                // A forced reload comes from GetBusinessDate when a date falls outside the loaded
                // range. Otherwise an already filled list is reused as is.
                if (bForce || _BusinessDays == null || _BusinessDays.Count == 0)
                {
                    //Benchmark the entire function
                    Benchmark bm = new Benchmark();

                    //Get the options
                    SqlOptions options = DbCommon.GetOptions();

                    // Only code outside a web request fills in missing days around the anchor
                    // date. Web requests just reread what is already in the database.
                    if (HttpContext.Current == null)
                    {
                        //Don't load if we just did this recently...we don't need it that often
                        if (_BusinessDays != null && _LastLoad.HasValue && DateTime.Now < _LastLoad.Value.AddSeconds(10))
                        {
                            logger.LogTechyMessage(string.Format("Business days were just loaded at {0} and were not loaded again", _LastLoad.Value));
                            return;
                        }

                        //Don't load again
                        lock (lockCalendar)
                        {
                            // The timestamp is set before the work starts, so a failing fill still
                            // holds off retries for 10 seconds.
                            _LastLoad = DateTime.Now;
                        }

                        //Go a few weeks into the future and past and load any missing or unverified days
                        try
                        {
                            //Get the accounting service...the server will keep the accounting service current with holidays
                            AccountingServicesWithRetry accountingService = null;
                            if (X9Settings.EnableSOA)
                            {
                                accountingService = X9ServerGlobals.AccountingService;
                                if (accountingService == null)
                                    throw new Exception("Accounting services not available");
                            }

                            //Fix the CalendarMarginDays
                            if (CalendarMarginDays <= 0)
                                CalendarMarginDays = 12;

                            //Get all the business days
                            List<CalendarInfo> calendarDays = DbCalendar.GetCalendarDays(options);

                            //Get the goods
                            for (int loop = 0 - CalendarMarginDays; loop < CalendarMarginDays; loop++)
                            {
                                DateTime dt = anchorDate.AddDays(loop).AtMidnight();

                                //Find it in the list
                                bool? isBusinessDay = null;
                                CalendarInfo ci = calendarDays.Find(x => x.Day == dt);

                                //Only look in the database if we don't already know it's a business day
                                if (ci != null && ci.IsVerified == true)
                                    continue;

                                //Determine if it's a business date
                                Benchmark bmSub = new Benchmark();

                                //Ask the accounting service if we're running
                                if (X9Settings.EnableSOA)
                                    isBusinessDay = accountingService.IsBusinessDay(dt);
                                else    //If we are not running the accounting services, then we know that non-weedends are business days
                                    isBusinessDay = !dt.IsWeekend();

                                //Save to the database
                                CalendarInfo newCI = new CalendarInfo() { Day = dt, IsBusinessDay = isBusinessDay == true, IsVerified = isBusinessDay != null };
                                DbCalendar.CalendarUpdate(options, newCI);

                                //Log the results
                                logger.Benchmark = bmSub.Duration;
                                if (newCI.IsBusinessDay == true)
                                    logger.LogTechyMessage(string.Format("Added {0} to business days", newCI.Day.Value.ToShortDateString()));
                                else
                                    logger.LogTechyMessage(string.Format("{0} is not a business day", newCI.Day.Value.ToShortDateString()));
                            }
                        }
                        catch (Exception ex)
                        {
                            // This failure is swallowed so that the reload below still runs with
                            // whatever the database already holds.
                            logger.LogErrorMessage(ex, "Error determining new business days.  Existing business days will still be recognized.");
                        }
                    }

                    //Load from the database...everyting waws updated above
                    try
                    {
                        Benchmark bmSub = new Benchmark();
                        lock (lockCalendar)
                        {
                            // Code below expects the list newest first: index 0 is the latest day
                            // and the last index is the earliest. Each index step counts one
                            // business day back in time.
                            _BusinessDays = DbCalendar.GetBusinessDays(options);
                            if (_BusinessDays.Count > 0)
                            {
                                _EarliestBusinessDay = _BusinessDays[_BusinessDays.Count - 1].Day;
                                _LatestBusinessDay = _BusinessDays[0].Day;
                            }
                        }


                        logger.Benchmark = string.Format("Overall:{0} Db:{1}", bm.Duration, bmSub.Duration);
                        logger.LogTechyMessage(string.Format("Loaded {0} business days", _BusinessDays.Count));
                    }
                    catch (Exception ex)
                    {
                        logger.LogErrorMessage(ex, "Error loading business days from database");
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, "General error loading business days");
            }
        }

        /// <summary>
        /// How many business days have we processed in all history?
        /// </summary>
        public static int ProcessedBusinessDayCount
        {
            get
            {
                LoadBusinessDays(false, DateTime.Now);
                // The index is taken against today, so the count covers business days from the
                // earliest loaded day up to the current business day.
                int? businessIndex = GetBusinessIndex(DateTime.Now, 0);
                if (businessIndex == null || businessIndex >= BusinessDays.Count())
                    return 0;
                // Example: with 100 days loaded and today's index at 3, 97 business days have been
                // processed.
                return BusinessDays.Count() - businessIndex.Value;
            }
        }

        /// <summary>
        /// Earliest day in the calendar with business days
        /// </summary>
        public static DateTime? EarliestBusinessDay
        {
            get
            {
                LoadBusinessDays(false, DateTime.Now);

                return _EarliestBusinessDay;
            }
        }

        /// <summary>
        /// Latest day in the calendar with business days
        /// </summary>
        public static DateTime? LatestBusinessDay
        {
            get
            {
                LoadBusinessDays(false, DateTime.Now);

                return _LatestBusinessDay;
            }
        }

        public static string EarliestBusinessDayText
        {
            get { return EarliestBusinessDay == null ? "NA" : EarliestBusinessDay.Value.ToString("MM/dd/yyyy"); }
        }
        public static string LatestBusinessDayText
        {
            get { return LatestBusinessDay == null ? "NA" : LatestBusinessDay.Value.ToString("MM/dd/yyyy"); }
        }
        public static string CurrentBusinessDayText
        {
            get { return CurrentBusinessDay == null ? "NA" : CurrentBusinessDay.Value.ToString("MM/dd/yyyy"); }
        }

        /// <summary>
        /// Determine if the input date is a business date we know about.  Always returns false if the input date is outside the range of the dates in the database.
        /// </summary>
        /// <param name="calendarDate"></param>
        /// <returns></returns>
        public static bool IsBusinessDay(DateTime? calendarDate)
        {
            //It's not a business day if the date is not supplied or we did not load the list above
            if (calendarDate == null || BusinessDays == null)
                return false;

            //Search for this date in the list
            CalendarInfo ci = BusinessDays.Find(x => x.Day == calendarDate.Value.AtMidnight());
            // Business days are matched on the midnight of the input, so any time of day maps to
            // the same entry.
            if (ci != null)
                return ci.IsBusinessDay.GetValueOrDefault(false);

            //Nothing found, so it's not a business day
            return false;
        }

        /// <summary>
        /// Get the current business date N business days ago (Eg 2 most recent business day ago)
        /// </summary>
        /// <param name="Days"></param>
        /// <returns></returns>
        public static DateTime? BusinessDaysAgo(int days)
        {
            // A positive count goes into the past. For example, 2 gives two business days before
            // the current one.
            return GetBusinessDate(DateTime.Now, -1 * days);
        }

        /// <summary>
        /// Get the most recent business date (counting from the input date)
        /// </summary>
        /// <param name="dt">Base date</param>
        /// <param name="day">Business day offset (negative is past, positive is future)</param>
        /// <returns></returns>
        public static DateTime? GetBusinessDate(DateTime? dt, int day)
        {
            if (dt == null)
                return null;

            return GetBusinessDate(dt.Value, day);
        }

        /// <summary>
        /// Get the business date offset by a number of business days from a base date
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="day">Business day offset (negative is past, positive is future)</param>
        /// <returns></returns>
        public static DateTime? GetBusinessDate(DateTime dt, int day)
        {
            DateTime? result = null;
            DBLogger logger = new DBLogger();
            int? index = 0;

            try
            {
                logger.ForceTechyInfo = true;

                //Remember the day
                logger.TechyInfo = string.Format("Day:{0}", day);

                //Make sure we're dealing with valid dates
                if (dt.IsEmpty())
                    throw new Exception("Date not set.");
                logger.TechyInfo = string.Format("Day:{0} Date:{1}", day, dt);

                //Get the index 
                index = GetBusinessIndex(dt, day);

                //If the inxex is null, then the base date is out of range of known dates.  try reloading from the database...There may be new info.
                if (index == null || index >= BusinessDays.Count || index < 0)
                {
                    LoadBusinessDays(true, dt);
                    index = GetBusinessIndex(dt, day);
                }

                //If after extending the calaendar, index is still null, then raise an error
                if (index == null)
                    throw new Exception("Cannot get business date");

                //If we found a business day within range, then use it.
                if (index < BusinessDays.Count)
                    result = BusinessDays[index.Value].Day;

                 //Otherwise, just factor the difference in days to the base date.
                else
                    result = dt.AddBusinessDays(day);
            }
            catch (Exception ex)
            {
                // Every failure ends here and the method returns null, so callers must handle a
                // null result.
                logger.LogErrorMessage(ex, string.Format("Unable to determine business date. Index={0}", index.GetValueOrDefault(-999)));
            }

            return result;
        }

        /// <summary>
        /// Identify the index into BusinessDays that is a specified number of business days from a base date
        /// </summary>
        /// <param name="dt">Base day</param>
        /// <param name="day">Bank day (negative is past, positive is future)</param>
        /// <returns></returns>
        public static int? GetBusinessIndex(DateTime dt, int day)
        {
            int? result = null;
            DBLogger logger = new DBLogger();

            try
            {
                logger.ForceTechyInfo = true;

                //Remember the day
                logger.TechyInfo = string.Format("Day:{0}", day);

                //Make sure we're dealing with valid dates
                if (dt.IsEmpty())
                    throw new Exception("Date not set.");
                if (BusinessDays == null)
                    throw new Exception("Cannot get business index because business days not loaded");

                logger.TechyInfo = string.Format("Day:{0} Date:{1} NumBusinessDays:{2}", day, dt, BusinessDays.Count);
                //Find the index based on the days that have been loaded
                if (X9Settings.UseLINQForBusinessDay)
                {
                    //See how many days from beginning
                    int baseIndex = BusinessDays.FindIndex(a => a.Day <= dt.AtMidnight());
                    result = baseIndex < 0 ? (int?)null : baseIndex - day;

                    //Reindex
                    if(result==null || result <= 0)
                    {
                        int? index0 = BusinessDays.FindIndex(a => a.Day == dt.AtMidnight());
                        int? index1 = null;
                        for (int loop = 0; loop < BusinessDays.Count; loop++)
                        {
                            if (BusinessDays[loop].Day == dt.AtMidnight())
                            {
                                index1 = loop;
                                break;
                            }
                        }
                        logger.LogWarningMessage(string.Format("Index is null or 0. BaseDateIndex:{0}  BaseDateIndexByLoop:{1}", index0.GetValueOrDefault(-999), index1.GetValueOrDefault(-999)));
                    }
                }
                else
                {
                    for (int loop = 0; loop < BusinessDays.Count; loop++)
                    {
                        // Since the list runs newest first, the first entry on or before the date
                        // is the nearest business day at or before it. A non-business date
                        // therefore rolls back to the prior business day.
                        if (BusinessDays[loop].Day <= dt.AtMidnight())
                        {
                            // Subtracting the offset moves toward newer entries for future days.
                            // For example, with the base at index 5 and day +2, the result is
                            // index 3.
                            result = loop - day;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage( ex, "Unable to determine business date index." );
            }

            // A negative index means the target lies beyond the latest loaded day, and it is
            // reported as null.
            if (result < 0)
                result = null;

            return result;
        }

        /// <summary>
        /// Remove calendar days that are before the oldest item.
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static int Purge(SqlOptions o)
        {
            int result = 0;

            try
            {
                // The margin keeps calendar days within CalendarMarginDays+1 days before the
                // oldest received file. For example, with a margin of 12 a row is deleted when
                // Day+13 is still before that file date.
                string sql = string.Format("DELETE FROM _Calendar WHERE Day+1+{0} < (select min(RecdDttm) from _X937_01_File)", CalendarMarginDays);
                result = DbCommon.ExecuteSQL(o, "PurgeCalendar", sql) ?? 0;
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o, "");
            }

            return result;
        }
    }
}
