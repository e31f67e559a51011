/*
 * Holds a customer's spending limits alongside the running tallies counted against them for today,
 * thirty days and a custom window, plus when the today and thirty-day windows start. The two
 * Remaining properties subtract each tally from its limit, and ToString builds a one-line summary
 * of whichever tallies are present.
 */
using System;
using System.Text;

namespace ElroRia.Data.Models
{
    public class Customer
    {
        public long? Id { get; set; }

        public string CustomerIdentifier { get; set; }

        public string LastName { get; set; }

        public string FirstName { get; set; }

        public decimal? DailyLimit { get; set; }

        public decimal? ThirtyDayLimit { get; set; }

        public decimal? CheckLimit { get; set; }

        public decimal? CustomLimit { get; set; }

        public decimal? TodayTallyAmount { get; set; }

        public int TodayTallyCount { get; set; }

        public decimal? ThirtyDayTallyAmount { get; set; }

        public int ThirtyDayTallyCount { get; set; }

        public decimal? CustomTallyAmount { get; set; }

        public int CustomTallyCount { get; set; }

        public DateTime? StartTodayDateTime { get; set; }

        public DateTime? StartThirtyDayDateTime { get; set; }

        /// <summary>
        /// Returns -1 when no today tally is present, so callers can tell a missing tally from an
        /// exhausted limit, which returns 0; a null limit counts as 0. Example: limit 500 and tally
        /// 620 give -120, clamped to 0, while limit 500 and tally 120 give 380.
        /// </summary>
        public decimal RemainingDailyAmount
        {
            get
            {
                if (TodayTallyAmount == null)
                    return -1;
                var remainingAmount = (DailyLimit ?? 0) - (TodayTallyAmount ?? 0);
                if (remainingAmount < 0)
                    remainingAmount = 0;
                return remainingAmount;
            }
        }

        /// <summary>
        /// Same rule for the thirty-day window: -1 without a tally, otherwise limit minus tally
        /// floored at 0.
        /// </summary>
        public decimal RemainingThirtyDayAmount
        {
            get
            {
                if (ThirtyDayTallyAmount == null)
                    return -1;
                var remainingAmount = (ThirtyDayLimit ?? 0) - (ThirtyDayTallyAmount ?? 0);
                if (remainingAmount < 0)
                    remainingAmount = 0;
                return remainingAmount;
            }
        }

        /// <summary>
        /// A tally segment appears only when its amount is non-null and is formatted as currency
        /// for the current culture; both start times are always written, and come out blank when
        /// null.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.AppendFormat("Customer Identifier:{0} ", CustomerIdentifier);
            if (TodayTallyAmount != null)
                sb.AppendFormat("Today({0} items for {1:C}) ", TodayTallyCount, TodayTallyAmount);
            if (ThirtyDayTallyAmount != null)
                sb.AppendFormat("30 Days({0} items for {1:C}) ", ThirtyDayTallyCount, ThirtyDayTallyAmount);
            if (CustomTallyAmount != null)
                sb.AppendFormat("Custom({0} items for {1:C}) ", CustomTallyCount, CustomTallyAmount);
            sb.AppendFormat("StartTodayDateTime:{0} StartThirtyDayDateTime:{1} ", StartTodayDateTime, StartThirtyDayDateTime);
            return sb.ToString();
        }
    }
}
