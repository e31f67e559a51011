using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.X9SQL.Settings;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Database commands dealing with item summary records
    /// </summary>
    class DbItemSummary
    {
        /// <summary>
        /// Generate the daily totals for item categories counting
        /// all historically prior dates to the maximum count
        /// </summary>
        /// <param name="o">The connection to the database</param>
        /// <param name="by">The date span to group the totals by</param>
        /// <param name="maxPreCalcCount">
        /// Max val < 0 = Re-Calculate all historic records
        /// Max val = 0 = Calculate Todays total only
        /// Max val > 0 = Calculate Today's total and this many previous days
        /// </param>
        /// <param name="fileID">
        /// If a value is supplied only cacluate summary records that
        /// contain the specified file id.
        /// </param>
        /// <param name="preCalcCount">
        /// The number of calendar periods ( day, month, ...) that were re-calculated
        /// as a result of this call.
        /// </param>
        static public int ItemSummaryCalc(
            SqlOptions o, 
            EGroupBy by, 
            Int32 maxPreCalcCount,
            Int64? fileID, 
            out Int32 preCalcCount)
        {
            // Stays 0 when the call fails, because HandleException is reached before a row count
            // is taken.
            int nRows = 0;
            // The out value has to be set on every path, so it is cleared first and only
            // overwritten after a successful execute.
            preCalcCount = 0;

            try
            {
                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_ItemSummary_Calc", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

					conn.Open();

                    // The enum travels as its integer value, so reordering EGroupBy members
                    // changes what the procedure receives.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@GroupBy", (int)by, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MaxPreCalcCount", maxPreCalcCount, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                    // Sent as InputOutput with 0 so the parameter already exists and is typed
                    // before the procedure writes the period count back into it.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@PreCalcCount", 0, ParameterDirection.InputOutput));

                    nRows = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    // A null output is read as 0, so a caller cannot tell "nothing recalculated"
                    // apart from "no value returned".
                    preCalcCount = SqlCommandEx.OutputAsInt(cmd, "@PreCalcCount") ?? 0;
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return nRows;
        }

        /// <summary>
        /// This should be done as a scheduled task
        /// </summary>
        static public bool ReCalcToday()
        {
            bool rtn = true;
            SqlOptions o = DbCommon.GetOptions();

            try
            {
                // Takes no parameters and gives no row count, so the only result a caller sees is
                // the true or false below.
                DbCommon.ExecuteStoredProc(o, "_ItemSummary_ReCalcToday");
            }
            catch (Exception ex)
            {
                // False only means an exception reached this catch, and what follows it depends on
                // HandleException.
                rtn = false;
                DbCommon.HandleException(ex, o);
            }

            return rtn;
        }

        /// <summary>
        /// This should be done after deleting a file
        /// </summary>
        static public bool ReCalcFile(Int64? fileID)
        {
            // A null id returns false without touching the database, the same result as a failed
            // call.
            if (!fileID.HasValue)
                return false;

            bool rtn = true;
            SqlOptions o = DbCommon.GetOptions();

            try
            {
				List<SqlParameter> parms = new List<SqlParameter>();
				parms.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));

                DbCommon.ExecuteStoredProc(o, "_ItemSummary_ReCalcFile", parms);
            }
            catch (Exception ex)
            {
                rtn = false;
                DbCommon.HandleException(ex, o);
            }

            return rtn;
        }

        /// <summary>
        /// Find the from date that will give this user their best
        /// user interface experience
        /// </summary>
        /// <param name="o"></param>
        /// <param name="nNumLinesOnUIPage"></param>
        /// <returns></returns>
        public static DateTime? SuggestFromDate(SqlOptions o, int nNumLinesOnUIPage)
        {
            DateTime? fromDate = null;

            try
            {
                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_fnMinRecordedDttm", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    conn.Open();
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@SuggestedTop", nNumLinesOnUIPage, ParameterDirection.Input));
                    // The procedure's return value is read back as a small date-time, so any time
                    // part finer than that type holds is not kept.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@Return", fromDate, ParameterDirection.ReturnValue));

                    SqlCommandEx.ExecuteScalarWithRetry(cmd, o);

                    // A database null comes back as DBNull, which is read here as null.
                    fromDate = cmd.Parameters["@Return"].Value as DateTime?;
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            // Null means either no date was returned or the call failed and HandleException did
            // not rethrow.
            return fromDate;
        }

        /// <summary>
        /// Cause the database to calculate item summary rollups.  Should be called
        /// after updating item metadata.
        /// </summary>
        /// <param name="o"></param>
        /// <param name="bundleID"></param>
        public static void TriggerRecalc(SqlOptions o, long bundleID)
        {
            try
            {
                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_UpdateItemSummary", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    conn.Open();
                    // Runs once for a single bundle, so callers that change several bundles must
                    // call it for each one.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@BundleID", bundleID, ParameterDirection.Input));
                    SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }
    }
}
