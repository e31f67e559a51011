/*
 * Records benchmark start, end or clear events for one item through the _ItemBenchmark_UPDATE
 * stored procedure. Start, End and Clear each call the private Update with exactly one of its
 * three flags set. Update opens its own connection from o.ConnectionString, adds the item key
 * parameters and runs the procedure with retry.
 */
namespace MelsaRia.X9SQL
{
    using MelsaRia.Internal.Extensions;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Odbc;
    using System.Data.SqlClient;

    static internal class DbItemBenchmark
    {

        static private bool Update(SqlOptions o, ItemIdentifier iid, EBenchmarkType benchType, bool start, bool end, bool clear)
        {
            bool retBool = true;
            try
            {
                using (SqlConnection con = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_ItemBenchmark_UPDATE", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    con.Open();
                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));
                    // The benchmark type enum is cast to int and sent as smallint, so its values
                    // must fit in -32768 to 32767.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@BenchmarkType", (int)benchType));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@Start", start, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@End", end, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@Clear", clear, ParameterDirection.Input));

                    // The call reports success only when exactly one row is affected. Zero rows,
                    // several rows, or a null from the retry helper all give false.
                    int? rows = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    int exRows = 1;
                    retBool = rows == exRows;
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return retBool;
        }

        /// <returns>Returns  true if successful</returns>
        static public bool Start(SqlOptions o, ItemIdentifier iid, EBenchmarkType benchType)
        {
            // The flags are passed in the order start, end, clear; Start sends true, false, false,
            // and End and Clear move the single true one place along.
            return Update(o, iid, benchType, true, false, false);
        }


        /// <returns>Returns true if successful</returns>
        static public bool End(SqlOptions o, ItemIdentifier iid, EBenchmarkType benchType)
        {
            return Update(o, iid, benchType, false, true, false);
        }



        /// <returns>Returns true if successful</returns>
        static public bool Clear(SqlOptions o, ItemIdentifier iid, EBenchmarkType benchType)
        {
            return Update(o, iid, benchType, false, false, true);
        }
    }
}
