/*
 * Every public builder goes through Create, which marks the parameter nullable and sends a null
 * value as DBNull. After a command has run, the ValueAs extensions read DBNull back as null, or as
 * false for a bit.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace ElroRia.Data
{
    /// <summary>
    /// Builds typed SqlParameters for the repositories; a null value is sent as DBNull. Same helpers as X9SQL's,
    /// with ElroRia's output id parameter named @Id.
    /// </summary>
    internal static class SqlParameterEx
    {
        private static SqlParameter Create(string param, SqlDbType type, object value, ParameterDirection d, int size = 0)
        {
            // With a size of 0, SqlClient infers the size from the value; only the VarChar
            // overloads pass an explicit size.
            return new SqlParameter(param, type, size) { IsNullable = true, Direction = d, Value = value ?? DBNull.Value };
        }

        public static SqlParameter IDParamAsLong()
        {
            // This parameter starts as DBNull and is InputOutput, so the value the procedure sets
            // for @Id can be read with ValueAsLong after execution.
            return Create("@Id", SqlDbType.BigInt, null, ParameterDirection.InputOutput);
        }

        public static SqlParameter CreateAsBigInt(string param, long? value, ParameterDirection d = ParameterDirection.Input)
        {
            return Create(param, SqlDbType.BigInt, value, d);
        }

        public static SqlParameter CreateAsInt(string param, int? value, ParameterDirection d = ParameterDirection.Input)
        {
            return Create(param, SqlDbType.Int, value, d);
        }

        public static SqlParameter CreateAsMoney(string param, decimal? value, ParameterDirection d = ParameterDirection.Input)
        {
            return Create(param, SqlDbType.Money, value, d);
        }

        public static SqlParameter CreateAsBit(string param, bool? value, ParameterDirection d = ParameterDirection.Input)
        {
            return Create(param, SqlDbType.Bit, value, d);
        }

        public static SqlParameter CreateAsDateTime(string param, DateTime? value)
        {
            return Create(param, SqlDbType.DateTime, value, ParameterDirection.Input);
        }

        public static SqlParameter CreateAsVarChar(string param, string value)
        {
            // A size of -1 declares varchar(max), so no declared length limits the string.
            return Create(param, SqlDbType.VarChar, value, ParameterDirection.Input, -1);
        }

        public static SqlParameter CreateAsVarChar(string param, string value, int maxlen, ParameterDirection d = ParameterDirection.Input)
        {
            // A string longer than maxlen is cut to maxlen, which is also the declared size. For
            // example, "ABCDEFGH" with maxlen 5 is sent as "ABCDE". Null stays null and is sent as
            // DBNull.
            return Create(param, SqlDbType.VarChar, value != null && value.Length > maxlen ? value.Substring(0, maxlen) : value, d, maxlen);
        }

        public static SqlParameter CreateAsXml(string param, string value, ParameterDirection d = ParameterDirection.Input)
        {
            return Create(param, SqlDbType.Xml, value, d);
        }

        public static string ValueAsString(this SqlParameter p)
        {
            return p.Value == DBNull.Value ? null : (string)p.Value;
        }

        public static int? ValueAsInt(this SqlParameter p)
        {
            // This unboxes directly, so the value must already be an int; a parameter holding a
            // long or a string throws InvalidCastException.
            return p.Value == DBNull.Value ? null : (int?)p.Value;
        }

        public static long? ValueAsLong(this SqlParameter p)
        {
            return p.Value == DBNull.Value ? null : (long?)p.Value;
        }

        public static bool ValueAsBool(this SqlParameter p)
        {
            // DBNull reads as false, so an unset bit output looks the same as false.
            return p.Value != DBNull.Value && (bool)p.Value;
        }
    }
}
