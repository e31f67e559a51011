using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Common Database Access routines. Caller specifies connection
    /// information with primary data model interface.
    /// </summary>
    internal class DbChannel
    {
        /// <summary>
        /// Insert channel short name into table and return ID
        /// </summary>
        /// <param name="shortName">Channel Short Name</param>
        /// <param name="o">Sql and related options</param>        
        /// <returns>ChannelID or null</returns>
        public static int? ChannelInsert(SqlOptions o, string shortName)
        {
            // Stays null unless the insert completes.
            int? retval;
            retval = null;
            try
            {
                using (var cn = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_Channel_ShortName_INSERT", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cn.Open();
                        // Names longer than 8 characters are cut to the parameter size.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ShortName", shortName, 8, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                        cmd.Parameters.Add(SqlParameterEx.ErrParam());
                        retval = cmd.ExecuteNonQueryWithRetry(o);
                        // retval is number of elements
                        // ID has been set and is validated
                        if ((int)retval >= 0)
                        {
                            // Replaces the row count with the new ChannelID taken from the @nID
                            // output parameter.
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

    }
}
