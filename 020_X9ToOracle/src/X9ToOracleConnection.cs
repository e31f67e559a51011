/*
 * Starts a database archive run in the background. The connection string and file ID list are
 * packed into one object and queued on the thread pool, so the launching method returns before the
 * database work runs. The worker unpacks that object and calls the X9ToOracle stored procedure
 * with the list as its only parameter. It logs the start, any error and the elapsed time.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Threading;
using MelsaRia.X9SQL;

namespace X9ToOracle
{
    public class X9ToOracleConnection
    {
        /// <summary>
        /// Returns an empty string on both paths, so a caller learns whether queuing worked only
        /// through the log; errors inside the queued work never reach this method.
        /// </summary>
        public string StartX9ToOracleSSISPackage(string FileIDList, string connString)
        {
            DBLogger dbLogger = new DBLogger("X9ToOracle");
            dbLogger.LogMessage(ELogType.Information, "Launching X9ToOracle archive process", "");

            try
            {
                OracleArchiveInfo oracleArchiveInfo = new OracleArchiveInfo(connString, FileIDList);
                System.Threading.ThreadPool.QueueUserWorkItem(X9ToOracleArchive, oracleArchiveInfo);
            }
            catch (Exception exc)
            {
                dbLogger.LogMessage(ELogType.Error, exc.Message, exc.StackTrace);
                return "";
            }

            dbLogger.LogMessage(ELogType.Information, "X9ToOracle archive process successfully launched", "");
            return "";
        }

        /// <summary>
        /// Does nothing when state is not an OracleArchiveInfo, including when it is null.
        /// </summary>
        public static void X9ToOracleArchive(object state)
        {
            OracleArchiveInfo oracleArchiveInfo = state as OracleArchiveInfo;
            if (oracleArchiveInfo != null)
            {
                // Given in seconds and used as the command timeout, so 3600 allows the procedure
                // one hour.
                const int timeout = 3600;
                DateTime start = DateTime.Now;
                DBLogger dbLogger = new DBLogger("X9ToOracle");
                dbLogger.Subject = "X9ToOracle";
                dbLogger.LogInformationMessage(String.Format("Begin Oracle archive; timeout = {0} seconds.", timeout));

                SqlConnection conn = new SqlConnection(oracleArchiveInfo.ConnString);

                SqlCommand exportCmd = new SqlCommand("X9ToOracle", conn);
                exportCmd.CommandTimeout = timeout;
                exportCmd.CommandType = CommandType.StoredProcedure;

                SqlParameter paramFileIDList = new SqlParameter("@FileIDList", SqlDbType.VarChar);
                paramFileIDList.Direction = ParameterDirection.Input;
                paramFileIDList.Value = oracleArchiveInfo.FileIDList;
                exportCmd.Parameters.Add(paramFileIDList);

                TimeSpan elapsed;

                try
                {
                    conn.Open();
                    exportCmd.ExecuteNonQuery();
                    conn.Close();
                }
                catch (Exception exc)
                {
                    dbLogger.LogErrorMessage(exc);
                    // Returning here skips the completion message, so a failed run logs only the
                    // error.
                    return;
                }

                elapsed = DateTime.Now - start;
                dbLogger.LogInformationMessage(String.Format("Oracle archive complete; elapsed time = {0} seconds.", elapsed.TotalSeconds));
            }
        }

    }
}
