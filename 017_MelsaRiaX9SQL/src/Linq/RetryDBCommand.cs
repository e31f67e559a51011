/*
 * Runs database calls in a retry loop that waits and tries again when DbCommon.DatabaseIsBusy says
 * an exception is a busy condition. NumberOfRetries is the total number of attempts, and
 * WaitBetweenRetriesMs is the pause after each busy failure. Any other exception, or a busy one on
 * the last attempt, is logged through Log and rethrown. The three methods cover running a LINQ
 * DataContext command, opening a data reader and advancing a reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Threading;

namespace MelsaRia.X9SQL.Linq
{
    public class RetryDBCommand
    {
        /// <summary>
        /// Counts attempts, not extra retries: 3 means at most three tries. With 0 or less the
        /// loops never run, so ExcuteCommandWithRetry returns -1, GetReader returns null and Read
        /// returns false, all without touching the database.
        /// </summary>
        public int NumberOfRetries { get; set; }
        public int WaitBetweenRetriesMs { get; set; }
        public DBLogger Log { get; set; }
        
        public delegate int SQLCommandDelegate(object o);

        internal static bool DatabaseIsBusy(Exception ex)
        {
            return DbCommon.DatabaseIsBusy(ex);
           
        }


        /// <summary>
        /// This is a wrapper for executing a database command through linq.  How linq actually executes the
        /// command is not known.  So by wrapping it in a delegate this then allows you to re-execute.
        /// </summary>
        /// <param name="strSQL"></param>
        /// <param name="dc"></param>
        /// <returns></returns>
        public int ExcuteCommandWithRetry(string strSQL, DataContext dc)
        {
            // Log is required here and in GetReader because busy retries and final errors are
            // written through it.
            if (Log == null)
            {
                throw new Exception("Logger object is not set");
            }
           
            // This value is never updated, so the method returns -1 on every path that does not
            // throw; the count from ExecuteCommand is not passed back.
            int result = -1;

             try
            {
                
                    
                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {
                         dc.ExecuteCommand(strSQL);
                         break;
                        
                    }
                    catch (Exception ex)
                    {

                        // Example with NumberOfRetries 3 and WaitBetweenRetriesMs 500: a busy
                        // first try logs attempt 1 and sleeps 500ms, and a busy second try logs
                        // attempt 2 and sleeps again. A third busy failure meets i equal to 2 and
                        // rethrows, and the outer catch logs it and rethrows.
                        if (DatabaseIsBusy(ex))
                        {
                            if (i >= NumberOfRetries-1)
                            {
                                //exceeded number of retries
                                throw;
                            }

                            Log.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", i+1, WaitBetweenRetriesMs));
                            Thread.Sleep(this.WaitBetweenRetriesMs);
                        }
                        else
                        {
                            //some other exception - this we cannot efficiently handle
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
              
                Log.LogErrorMessage(ex);
                throw;

            }

             return result;

        }


        /// <summary>
        /// Returns an open reader created with CommandBehavior.CloseConnection, so closing the
        /// reader is what closes the connection created here, and the caller must close it. The
        /// loop repeats opening and ExecuteReader on busy failures. The outer catch logs the SQL
        /// text with the error before rethrowing.
        /// </summary>
        public SqlDataReader GetReader(string strConn, string strSQL, CommandType eType, List<SqlParameter> arParams )
        {
            if (Log == null)
            {
                throw new Exception("Logger object is not set");
            }

            SqlConnection cn = new SqlConnection(strConn);
            SqlCommand cm = new SqlCommand(strSQL, cn);
            SqlDataReader reader = null;

            try
            {
                 
                    
                for (int i = 0; i < this.NumberOfRetries; i++)
                {
                    try
                    {
                        // Runs inside the loop, so the parameters are cleared before a retry adds
                        // them again.
                        cm.CommandType = eType;

                        if (arParams != null)
                        {
                            cm.Parameters.Clear();

                            foreach (SqlParameter p in arParams)
                            {
                                cm.Parameters.Add(p);
                            }

                        }

                        if (cn.State != ConnectionState.Open)
                        {
                            cn.Open();
                        }
                        reader = cm.ExecuteReader(CommandBehavior.CloseConnection);
                        break;
                        
                    }
                    catch (Exception ex)
                    {

                        if (DatabaseIsBusy(ex))
                        {
                            if (i >= NumberOfRetries - 1)
                            {
                                //exceeded number of retries
                                throw;
                            }

                            // The first busy failure sleeps without a log entry; messages start
                            // from the second attempt.
                            if (i > 0)
                            {
                                Log.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", i + 1, WaitBetweenRetriesMs));
                            }
                            Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                        {
                            //some other exception - this we cannot efficiently handle
                            throw;
                        }
                    }
                    finally
                    {
                        // Runs after every attempt, including the one that succeeds, so the
                        // command is disposed before the reader is returned and before any retry
                        // uses it again.
                        cm.Dispose();
                    }
                }


               }
            catch (Exception ex)
            {
                string strMessage = string.Format("Error getting data reader for {0}. {1}", strSQL, ex.Message);
                Log.LogErrorMessage(strMessage);
                throw;

            }

            return reader;
        }


        /// <summary>
        /// Advances the reader and retries busy failures; Log is not checked here. Only the first
        /// attempt calls dr.Read. A retry instead sets the result from HasRows and, when that is
        /// true, reads column 0 of the current row and discards the value. For example, with
        /// NumberOfRetries 2, a busy failure in Read is followed by a sleep, and then a reader that
        /// has rows returns true.
        /// </summary>
        public bool Read(SqlDataReader dr)
        {

            bool b = false;

              try
            {
                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {

                        if (i == 0)
                        {
                            b = dr.Read();
                        }
                        else
                        {
                            b = dr.HasRows;
                            if (b)
                            {
                                dr.GetSqlValue(0);
                            }

                        }
                        break;

                    }
                    catch (Exception ex)
                    {

                        if (DatabaseIsBusy(ex))
                        {
                            if (i >= NumberOfRetries - 1)
                            {
                                //exceeded number of retries
                                throw;
                            }
                            if (i > 0)
                            {
                                Log.LogTechyMessage(string.Format("Database is busy for DataReader. Attempt {0} failed.  Trying again in {1}ms...", i + 1, WaitBetweenRetriesMs));
                            }
                            Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                        {
                            //some other exception - this we cannot efficiently handle
                            throw;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                string strMessage = string.Format("Error getting reading data reader. {0}", ex.Message);
                Log.LogErrorMessage(strMessage);
                throw;

            }

              return b;



        }
    }
}
