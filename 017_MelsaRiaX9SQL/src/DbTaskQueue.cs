/*
 * Passes service task messages through the database on numbered queues. TaskSend hands an XML
 * message to the _TaskSend procedure, and TaskReceive asks _TaskReceive for the next message,
 * reading it back from an input-output XML parameter. Both methods send the EnableServiceBroker
 * setting as a bit, open their own connection, run the call through the retry helper and pass any
 * exception to DbCommon.HandleException.
 */
using System;
using System.Data;
using System.Data.SqlClient;


namespace MelsaRia.X9SQL
{
    static class DbTaskQueue
    {
        /// <summary>
        /// Ask for the next service task
        /// </summary>
        static public string TaskReceive(SqlOptions o, int nQueue)
        {
            // This empty string is sent as the initial value of the input-output parameter, and it
            // is also what is returned if an exception is raised before the output is read,
            // provided HandleException does not rethrow.
            string messageReceived = "";

            try
            {
                string user = DbUser.CurrentUserName;
	            using (SqlConnection conn = new SqlConnection(o.ConnectionString))
	            using (SqlCommand cmd = new SqlCommand("_TaskReceive", conn))
	            {
		            cmd.CommandType = CommandType.StoredProcedure;

                    // The message parameter is input-output so the procedure can write the
                    // received message back into it, and it is kept in a local so its value can be
                    // read after execution.
                    SqlParameter taskMessage = SqlParameterEx.CreateAsXml("@MessageXML", messageReceived, ParameterDirection.InputOutput);
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@nQueue", nQueue, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@useServiceBroker", X9Settings.EnableServiceBroker, ParameterDirection.Input));
                    cmd.Parameters.Add(taskMessage);

                    conn.Open();
                    SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    // The received message is read from the parameter only after the command has
                    // run, because that is when the procedure's output has been written to it.
                    messageReceived = SqlParameterEx.ValueAsString(taskMessage);
                }
            }
            catch (System.Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return messageReceived;
        }

        /// <summary>
        /// Send a service task
        /// </summary>
        static public Boolean TaskSend(SqlOptions o, string taskMsg, int nQueue)
        {
            int? nRtn = 0;

            try
            {
                string user = DbUser.CurrentUserName;
	            using (SqlConnection conn = new SqlConnection(o.ConnectionString))
	            using (SqlCommand cmd = new SqlCommand("_TaskSend", conn))
	            {
		            cmd.CommandType = CommandType.StoredProcedure;

                    // The procedure's return code comes back through this ReturnValue parameter,
                    // which is created with no initial value.
                    SqlParameter rtn = SqlParameterEx.CreateAsInt("@rtn", null, ParameterDirection.ReturnValue);
		            cmd.Parameters.Add(rtn);
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@nQueue", nQueue, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@useServiceBroker", X9Settings.EnableServiceBroker, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@MessageXML", taskMsg, ParameterDirection.Input));

                    conn.Open();

                    SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    nRtn = SqlParameterEx.ValueAsInt(rtn);
                }
            }
            catch (System.Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            // Only a return code of 0 counts as success. If ValueAsInt gives null, the lifted
            // comparison with 0 is false, so the method returns false.
            return (nRtn == 0);
        }
    }
}
