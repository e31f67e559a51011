/*
 * Holds the counters from one item-processing run and renders them as a short multi-line summary.
 */
using ElroRia.Data.Extensions;
using System.Text;

namespace ElroRia.Data
{
    /// <summary>
    /// Holds the results of processing items
    /// </summary>
    public class ProcessResult
    {
        public int TotalItems { get; set; }
        public int CheckCount { get; set; }
        public int NonCheckCount { get; set; }
        public int CarCompleted { get; set; }
        public int CarRequests { get; set; }
        public int CarSuccess { get; set; }
        public int ExceptionCount { get; set; }
        public int MicrCompleted { get; set; }
        public int MicrSuccess { get; set; }
        public int CouponCount { get; set; }
        public int MicrCorrectCount { get; set; }
        
        /// <summary>
        /// The explicit zeroes match the int defaults.
        /// </summary>
        public ProcessResult()
        {
            TotalItems = 0;
            CheckCount = 0;
            NonCheckCount = 0;
            CarCompleted = 0;
            CarRequests = 0;
            CarSuccess = 0;
            ExceptionCount = 0;
            MicrCompleted = 0;
            MicrSuccess = 0;
            CouponCount = 0;
            MicrCorrectCount = 0;
        }

        /// <summary>
        /// The totals and Micr lines are always printed. Coupon, Car and Micr-corrected lines
        /// appear only when their count is above zero, with the Car line keyed on CarRequests.
        /// Example: 10 items with no coupons, no Car requests and no corrections give just the
        /// totals and Micr lines, each ending in a newline.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.AppendLine($"Total items processed: {TotalItems}. Checks: {CheckCount}, Non-Checks: {NonCheckCount}, Exceptions: {ExceptionCount}");
            if (CouponCount > 0)
                sb.AppendLine($"Coupons: {CouponCount}");

            if (CarRequests > 0)
                sb.AppendLine($"Car Requests: {CarRequests}, Car Completed: {CarCompleted}, Car Success: {CarSuccess}");

            sb.AppendLine($"Micr Completed: {MicrCompleted}, Micr Success: {MicrSuccess}");

            if (MicrCorrectCount > 0)
                sb.AppendLine($"Micr corrected: {MicrCorrectCount}");

            return sb.ToString();
        }
    }
}
