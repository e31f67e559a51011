/*
 * Gives typed reads of a named column of the current row. Every getter goes through Value, which
 * turns DBNull into null. The OrNull variants return that null, while the others replace it with
 * 0, false, DateTime.MinValue or the default passed. Values are converted with Convert, so a
 * non-null value of the wrong form throws instead of falling back.
 */
using System;
using System.Data;

namespace MelsaRia.Internal.Extensions
{
    /// <summary>
    /// Reads a column of the current row by name. A DBNull gives null, the default passed, or the
    /// type's default. Works on SqlDataReader and any other IDataReader.
    /// </summary>
    public static class SqlDataReaderEx
    {
        private static object Value(IDataRecord rdr, string name)
        {
            // An unknown column name is not caught here; HasColumn lets a caller test for it
            // first.
            var value = rdr[name];
            return value == DBNull.Value ? null : value;
        }

        public static bool HasColumn(this IDataRecord rdr, string name)
        {
            for (int i = 0; i < rdr.FieldCount; i++)
            {
                // Uses a case-insensitive ordinal match, so "ItemId" finds a column named
                // "ITEMID".
                if (string.Equals(rdr.GetName(i), name, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        public static string GetString(this IDataRecord rdr, string name)
        {
            return Value(rdr, name)?.ToString();
        }

        public static string GetStringOrEmpty(this IDataRecord rdr, string name)
        {
            return GetString(rdr, name) ?? "";
        }

        public static char? GetChar(this IDataRecord rdr, string name)
        {
            var s = GetString(rdr, name);
            // Only the first character is kept: "AB" gives 'A', and both null and "" give null.
            return string.IsNullOrEmpty(s) ? (char?)null : s[0];
        }

        public static int GetInt(this IDataRecord rdr, string name, int defaultValue = 0)
        {
            return GetIntOrNull(rdr, name) ?? defaultValue;
        }

        public static int? GetIntOrNull(this IDataRecord rdr, string name)
        {
            var value = Value(rdr, name);
            // Convert.ToInt32 rounds a fractional value to the nearest even integer, so 2.5 gives
            // 2. It throws OverflowException when the value is outside int's range.
            return value == null ? (int?)null : Convert.ToInt32(value);
        }

        public static long GetLong(this IDataRecord rdr, string name)
        {
            return GetLongOrNull(rdr, name) ?? 0;
        }

        public static long? GetLongOrNull(this IDataRecord rdr, string name)
        {
            var value = Value(rdr, name);
            return value == null ? (long?)null : Convert.ToInt64(value);
        }

        public static decimal GetDecimal(this IDataRecord rdr, string name, decimal defaultValue = 0m)
        {
            return GetDecimalOrNull(rdr, name) ?? defaultValue;
        }

        public static decimal? GetDecimalOrNull(this IDataRecord rdr, string name)
        {
            var value = Value(rdr, name);
            return value == null ? (decimal?)null : Convert.ToDecimal(value);
        }

        public static DateTime GetDateTime(this IDataRecord rdr, string name)
        {
            return GetDateTimeOrNull(rdr, name) ?? DateTime.MinValue;
        }

        public static DateTime? GetDateTimeOrNull(this IDataRecord rdr, string name)
        {
            var value = Value(rdr, name);
            return value == null ? (DateTime?)null : Convert.ToDateTime(value);
        }

        public static bool GetBoolean(this IDataRecord rdr, string name, bool defaultValue = false)
        {
            var value = Value(rdr, name);
            // From a string, Convert.ToBoolean accepts only "True" or "False" text; a number gives
            // true when it is nonzero.
            return value == null ? defaultValue : Convert.ToBoolean(value);
        }
    }
}
