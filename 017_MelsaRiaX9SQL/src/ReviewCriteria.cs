/*
 * Groups the filters for a review query, using nullable members for filters that can be left
 * without a value and two flags that default to false.
 */
using System;

namespace MelsaRia.X9SQL
{
    public class ReviewCriteria
    {
        public EReservation Reservation { get; set; }
        public EItemStatus? ItemStatus { get; set; }
        public int? ItemCategoryID { get; set; }
        public long? FileID { get; set; }
        public long? CLID { get; set; }
        public long? BundleID { get; set; }
        public Boolean CurrentUser { get; set; }
        /// <summary>
        /// The setter is internal, so code outside this assembly can read UserID but never assign
        /// it.
        /// </summary>
        public int? UserID { get; internal set; }
        public long? LastReviewOrder { get; set; }
        public Boolean DuplicatesOnly { get; set; }
        public DateTime? Day { get; set; }

        public ReviewCriteria()
            : base()
        {
            Reservation = EReservation.NoRequirement;
            DuplicatesOnly = false;
        }
    }
}
