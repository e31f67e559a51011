/*
 * Reads and writes rows of the _Branch table, mapping each row to a Branch through ReadBranch.
 * Each call opens its own SqlConnection from SqlOptions.ConnectionString and runs through the
 * retry-aware ExecuteReaderWithRetry or ExecuteNonQueryWithRetry extensions. The connection is
 * disposed before the method returns. Any exception goes to DbCommon.HandleException, which ends
 * by throwing an X9Exception, so the return after each catch block is reached only on success.
 * GetDefaultBranchID builds on GetDefaultBranch, which picks the row with the lowest BranchID.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;

namespace MelsaRia.X9SQL
{
    internal static class DbBranch
    {
        public static int DeleteBranches(SqlOptions o)
        {
            // A null result from ExecuteStoredProc becomes 0, so the int return has no null case
            // to handle.
            return DbCommon.ExecuteStoredProc(o, "_Branch_DELETE") ?? 0;
        }

        /// <summary>
        /// AddBranch into table from branch element
        /// </summary>
        /// <param name="p"></param>
        /// <param name="o"></param>
        public static int AddBranch(SqlOptions o, Branch p)
        {
            int retval = 0;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_Branch_INSERT", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        // The connection only has to be open before the execute call. Adding
                        // parameters after Open does not affect the command.
                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@BranchID", p.BranchID, ParameterDirection.Input));
                        // The 50 and 10 are the declared varchar lengths sent with the FullName
                        // and ShortName parameters.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@FullName", p.FullName, 50, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ShortName", p.ShortName, 10, ParameterDirection.Input));
                        retval = cmd.ExecuteNonQueryWithRetry(o);
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return retval;
        }

        public static List<Branch> GetBranches(SqlOptions o)
        {
            var retval = new List<Branch>();
            try
            {
                // There is no filter and no ORDER BY, so the list holds every row in whatever
                // order the server returns them.
                string cmdText = "SELECT * FROM _Branch";
                using (var cn = new System.Data.SqlClient.SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new System.Data.SqlClient.SqlCommand(cmdText, cn))
                    {
                        cn.Open();
                        using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (rdr.Read())
                            {
                                Branch p = ReadBranch(rdr);
                                retval.Add(p);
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

        public static Branch GetBranch(SqlOptions o, int? id)
        {
            Branch retval = null;
            try
            {
                // A null id returns null at once, without opening a connection.
                if (!id.HasValue)
                {
                    return null;
                }
                string cmdText = "SELECT * FROM _Branch where BranchID = @BranchID";
                using (var cn = new System.Data.SqlClient.SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new System.Data.SqlClient.SqlCommand(cmdText, cn))
                    {
                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@BranchID", id, ParameterDirection.Input));
                        using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                        {
                            // If more than one row matched, retval would end up holding the last
                            // row read. If no row matched, it stays null.
                            while (rdr.Read())
                            {
                                retval = ReadBranch(rdr);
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

        public static Branch GetDefaultBranch(SqlOptions o)
        {
            Branch retval = null;
            try
            {
                // TOP 1 with ascending order makes the default branch the one with the smallest
                // BranchID. An empty table leaves retval null.
                string cmdText = "SELECT top 1 * FROM _Branch order by BranchID asc";
                using (var cn = new System.Data.SqlClient.SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new System.Data.SqlClient.SqlCommand(cmdText, cn))
                    {
                        cn.Open();
                        using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (rdr.Read())
                            {
                                retval = ReadBranch(rdr);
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

        public static int? GetDefaultBranchID(SqlOptions o)
        {
            Branch branch = GetDefaultBranch(o);
            // Returns null when the table has no rows. Otherwise it returns the BranchID of the
            // lowest-numbered branch.
            return branch == null ? null : (int?)branch.BranchID;
        }

        /// <summary>
        /// Utility to read values once cursor is current
        /// </summary>
        /// <param name="rdr">Reader</param>
        /// <returns>Branch read from the current row</returns>
        private static Branch ReadBranch(SqlDataReader rdr)
        {
            // GetInt and GetString here are extensions keyed by column name. They read BranchID,
            // FullName and ShortName from the row the caller has already advanced to with Read.
            Branch retval = new Branch
            {
                BranchID = rdr.GetInt("BranchID"),
                FullName = rdr.GetString("FullName"),
                ShortName = rdr.GetString("ShortName")
            };
            return retval;
        }
    }

}
