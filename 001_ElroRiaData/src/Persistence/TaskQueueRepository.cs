/*
 * Puts XML task messages onto a numbered database queue and takes them off again through two
 * stored procedures, with each call opening its own provider from the inherited connection string.
 * UseServiceBroker is passed to both procedures. When it is set, TaskSend first calls
 * IsServiceBrokerEnabled and throws if that reports false. TaskSend turns the procedure's return
 * code into a bool, while TaskReceive returns the parsed XML, or null when nothing came back.
 */
using MelsaRia.Tools.Extensions;
using System;
using System.Data;
using System.Xml.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Types;

namespace ElroRia.Data.Persistence
{
    public class TaskQueueRepository : BaseRepository
    {
        private const string SendTaskProcedure = "dbo.spTaskSend";
        private const string ReceiveTaskProcedure = "dbo.spTaskReceive";
        private const string IsServiceBrokerEnabledFunction = "fnIsServiceBrokerEnabled";

        /// <summary>
        /// The initializer only matters until the constructor runs, because the constructor always
        /// overwrites it with its argument.
        /// </summary>
        public bool UseServiceBroker { get; set; } = true;

        public TaskQueueRepository(bool useServiceBroker)
        {
            this.UseServiceBroker = useServiceBroker;
        }

        /// <summary>
        /// Success means the procedure's return value was 0. Any other return code gives false, and
        /// so does a command that could not be created, since rtn then stays null.
        /// </summary>
        public bool TaskSend(XElement _xTask, TaskQueueType eQueue = TaskQueueType.ExportQueue)
        {
            int? rtn = null;
            
            // if using service broker the make sure it's enabled
            if (this.UseServiceBroker && this.IsServiceBrokerEnabled() == false)
            {
                throw new Exception("Cannot queue task. Server broker is disabled.");
            }

            using (SqlDatabaseProvider db = new SqlDatabaseProvider(this.ConnectionString))
            {
                db.CreateCommand(TaskQueueRepository.SendTaskProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    // Send Queue
                    var sqlRTN = SqlParameterEx.CreateAsInt("@rtn", null, ParameterDirection.ReturnValue);
                    db.AddParameter(sqlRTN);

                    // The queue enum is sent as its integer value and the task as its XML text.
                    // The flag and queue number use the same parameter names that TaskReceive
                    // sends.
                    db.AddParameter("@useServiceBroker", DbType.Boolean, UseServiceBroker, ParameterDirection.Input);
                    db.AddParameter("@nQueue", DbType.Int32, (int)eQueue, ParameterDirection.Input);
                    db.AddParameter("@MessageXML", DbType.Xml, _xTask.ToString(), ParameterDirection.Input);

                    db.Command.ExecuteNonQuery();

                    rtn = sqlRTN.ValueAsInt();
                }
            }

            return (rtn == 0);
        }

        public XElement TaskReceive(TaskQueueType eQueue = TaskQueueType.ExportQueue)
        {
            XElement _xTask = null;
            string sMessageXML = "";

            using (SqlDatabaseProvider db = new SqlDatabaseProvider(this.ConnectionString))
            {
                db.CreateCommand(TaskQueueRepository.ReceiveTaskProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    // Receieve Queue
                    var sqlMessageXML = SqlParameterEx.CreateAsXml("@MessageXML", sMessageXML, ParameterDirection.InputOutput);
                    db.AddParameter("@nQueue", DbType.Int32, (int)eQueue, ParameterDirection.Input);
                    db.AddParameter("@useServiceBroker", DbType.Boolean, UseServiceBroker, ParameterDirection.Input);
                    db.AddParameter(sqlMessageXML);
                    db.Command.ExecuteNonQuery();

                    sMessageXML = sqlMessageXML.ValueAsString();
                }
            }

            // Did we recieve any task XML from the server?
            if (string.IsNullOrEmpty(sMessageXML) == false)
            {
                // Parse throws if the returned text is not well-formed XML. An empty or null
                // result skips this step, and the method returns null.
                _xTask = XElement.Parse(sMessageXML);
            }

            return _xTask;
        }

        public bool IsServiceBrokerEnabled()
        {
            // Starts as true, so if no command could be created the check passes and TaskSend goes
            // ahead.
            bool rtn = true;
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(this.ConnectionString))
            {
                // The function name is run as a stored procedure, and its result is read as a bit
                // from the @rtn return-value parameter.
                db.CreateCommand(TaskQueueRepository.IsServiceBrokerEnabledFunction, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    var sqlRtn = SqlParameterEx.CreateAsBit("@rtn", null, ParameterDirection.ReturnValue);
                    db.AddParameter(sqlRtn);
                    db.Command.ExecuteNonQuery();
                    rtn = sqlRtn.ValueAsBool();
                }
            }

            return rtn;
        }
    }
}
