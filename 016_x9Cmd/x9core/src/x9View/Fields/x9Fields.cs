using System;
using System.Globalization;

namespace x9View.Fields
{
    /// <summary>
    /// An amount field: the digits are cents, so "0000012345" is 123.45.
    /// </summary>
    public class x9Amount : IComparable
    {
        private readonly decimal m_value;

        public x9Amount(decimal value)
        {
            m_value = value;
        }

        public static x9Amount FromText(string text)
        {
            long cents;
            return new x9Amount(long.TryParse((text ?? "").Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out cents) ? cents / 100m : 0m);
        }

        public static explicit operator decimal(x9Amount amount)
        {
            return amount == null ? 0m : amount.m_value;
        }

        public int CompareTo(object obj)
        {
            return m_value.CompareTo((decimal)(obj as x9Amount));
        }

        public override string ToString()
        {
            return m_value.ToString("0.00", CultureInfo.InvariantCulture);
        }
    }

    /// <summary>
    /// A date field in YYYYMMDD form; a blank or invalid date is DateTime.MinValue.
    /// </summary>
    public class x9Date
    {
        private readonly DateTime m_value;

        public x9Date(string text)
        {
            DateTime.TryParseExact((text ?? "").Trim(), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out m_value);
        }

        public static explicit operator DateTime(x9Date date)
        {
            return date == null ? DateTime.MinValue : date.m_value;
        }
    }

    /// <summary>
    /// A time field in HHMM form; a blank or invalid time is DateTime.MinValue.
    /// </summary>
    public class x9Time
    {
        private readonly DateTime m_value;

        public x9Time(string text)
        {
            DateTime.TryParseExact((text ?? "").Trim(), "HHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, out m_value);
        }

        public static explicit operator DateTime(x9Time time)
        {
            return time == null ? DateTime.MinValue : time.m_value;
        }
    }
}
