using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Static read and write helpers for calendar days. Errors always go through HandleException,
    /// which throws.
    /// </summary>
    internal static class DbCalendar
    {
        #region GetDays
        /// <summary>
        /// General routine to retrieve days based on the sproc specified.
        /// </summary>
        /// <param name="o">SQL and related Options</param>
        /// <param name="proc">Stored procedure name</param>
        /// <returns>List of CalendarInfo for each day in the proc returned result</returns>
        internal static List<CalendarInfo> GetDays(SqlOptions o, string proc)
        {
            var retval = new List<CalendarInfo>();
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand(proc, cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cn.Open();
                        using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (rdr.Read())
                            {
                                // Rows with a null Day are skipped, so the result can hold fewer
                                // items than the procedure returned.
                                var day = rdr.GetDateTimeOrNull("Day");
                                if (day.HasValue)
                                {
                                    var item = new CalendarInfo();
                                    item.Day = day;
                                    item.CalendarID = rdr.GetLong("CalendarID");
                                    item.IsBusinessDay = rdr.GetBoolean("IsBusinessDay");
                                    item.IsVerified = rdr.GetBoolean("IsVerified");
                                    retval.Add(item);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return retval;
        }
        #endregion

        #region GetBusinessDays GetCalendarDays

        /// <summary>
        /// Returns all days flagged as business days
        /// </summary>
        /// <param name="o">SQL and related Options</param>
        /// <returns>List of business days</returns>
        internal static List<CalendarInfo> GetBusinessDays(SqlOptions o)
        {
            return GetDays(o, "_BusinessDay_SelectAll");
        }

        /// <summary>
        /// Returns all days flagged with expanded info
        /// </summary>
        /// <param name="o">SQL and related Options</param>
        /// <returns>List all CalendarInfo data</returns>
        internal static List<CalendarInfo> GetCalendarDays(SqlOptions o)
        {
            return GetDays(o, "_Calendar_SelectAllDays");
        }

        #endregion

        #region CalendarAdd CalendarUpdate

        /// <summary>
        /// Add or Update day in calendar table
        /// </summary>
        /// <param name="info">CalendarDay to add or update</param>
        /// <param name="o">SQL and related options</param>
        /// <returns>identifier if successful</returns>
        public static long? CalendarUpdate(SqlOptions o, CalendarInfo info)
        {
            // Stays null unless the update succeeds.
            long? retval;
            retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_Caliendar_UPDATE", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cn.Open();
                        // When Day is null, @Day is left out and the procedure's default for that
                        // parameter applies.
                        if (info.Day.HasValue)
                        {
                            // AtMidnight drops the time of day before the value goes to the
                            // smalldatetime parameter.
                            cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@Day", info.Day.Value.AtMidnight(), ParameterDirection.Input));
                        }
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsBusinessDay", info.IsBusinessDay, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsVerified", info.IsVerified, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                        cmd.Parameters.Add(SqlParameterEx.ErrParam());
                        retval = cmd.ExecuteNonQueryWithRetry(o);
                        // "retval" is set to number of rows affected
                        // ID is set to the new CalendarID
                        if (retval >=0)
                        {
                            // Replaces the affected-row count with the @nID output value. A
                            // negative count, which SET NOCOUNT ON gives, keeps that count as the
                            // result.
                            retval = (int?)cmd.Parameters["@nID"].Value;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return retval;
        }

        #endregion
    }

}
