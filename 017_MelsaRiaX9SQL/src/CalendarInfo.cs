using System;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Record for a day in the calendar table.  Depreciated reference
    /// Use CalendarDay instead. These attributes aren't all the same
    /// data type as the sql table.  You should use CalendarDay instead.
    /// </summary>
    public class CalendarInfo
    {
        /// <summary>Identifier</summary>
        public long? CalendarID { get; set; }

        /// <summary>calendar date</summary>
        public DateTime? Day { get; set; }

        /// <summary>True if business day</summary>
        public bool? IsBusinessDay { get; set; }

        /// <summary>Has been verified</summary>
        public bool? IsVerified { get; set; }

        /// <summary>
        /// Day as YYYYMMDD
        /// </summary>
        public long YYYYMMDD { get { return Day.YYYYMMDD(); } }

    }

}
