/*
 * Loads and updates one server-state record through two stored procedures, with each call using
 * its own SqlDatabaseProvider. Get maps only the first row returned, and Save writes ActiveServer,
 * IsBusy and Servers.
 */
using System;
using ElroRia.Data.Models;
using ElroRia.Data.DataAccess;
using System.Data;

namespace ElroRia.Data.Persistence
{
    public class ServerStateRepository : BaseRepository
    {
        private const string GetProcedure = "spServerStateGet";
        private const string UpdateProcedure = "spServerStateUpdate";

        public ServerStateRepository(string connectionString) : base(connectionString)
        { }

        public ServerStateRepository()
        { }

        /// <summary>
        /// Never returns null: when there is no row or no command, the caller gets a new, empty
        /// ServerState.
        /// </summary>
        public ServerState Get()
        {
            ServerState ss = new ServerState();

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null )
                {
                    using (var reader = sq.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            ss = Get(reader);
                        }
                    }
                }
            }

            return ss;
        }

        public void Save(ServerState ss)
        {
            if (ss == null )
            {
                throw new ArgumentNullException("ServerState", "The service state must be specified and cannot be null.");
            }

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(UpdateProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    // Heartbeat is read back by Get but is not among the values sent here.
                    sq.AddParameter("@ActiveServer", DbType.String, ss.ActiveServer, ParameterDirection.Input);
                    sq.AddParameter("@IsBusy", DbType.Boolean, ss.IsBusy, ParameterDirection.Input);
                    sq.AddParameter("@Servers", DbType.String, ss.Servers, ParameterDirection.Input);

                    sq.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Null columns leave the ServerState defaults in place; the Heartbeat value is converted
        /// with Convert.ToDateTime.
        /// </summary>
        private static ServerState Get(IDataReader reader)
        {
            var ss = new ServerState();
            if (!reader.IsDBNull(reader.GetOrdinal("ActiveServer")))
            {
                ss.ActiveServer = reader["ActiveServer"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Heartbeat")))
            {
                ss.Heartbeat = Convert.ToDateTime(reader["Heartbeat"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsBusy")))
            {
                ss.IsBusy = Convert.ToBoolean(reader["IsBusy"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Servers")))
            {
                ss.Servers = reader["Servers"].ToString();
            }

            return ss;
        }
    }
}
