/*
 * Runs database upkeep. ReIndex executes a stored procedure with logging switched on and reports
 * success as a bool. WaitForSQLServer retries opening a plain SqlConnection until it succeeds or
 * the tries run out.
 */
using System;
using System.Data;
using System.Threading;
using ElroRia.Data.DataAccess;
using System.Data.SqlClient;

namespace ElroRia.Data.Persistence
{

    public class DatabaseMaintenance : BaseRepository
    {
        private const string ReIndexProcedure = "spReIndex";

        public bool ReIndex()
        {
            bool fReIndex = false;

            Logger log = new Logger();

            // Any exception from creating or running the command goes to HandleException, and the
            // method returns false.
            try
            {
                using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.LogOn = true;
                    db.Log = log;

                    db.CreateCommand(ReIndexProcedure, CommandType.StoredProcedure, 900);
                    db.ExecuteNonQuery();
                    fReIndex = true;
                }
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, log, "");
            }

            return fReIndex;
        }

        public bool WaitForSQLServer(int maxTries)
        {
            bool fConnected = false;

            Logger log  = new Logger();

            // Each failed open prints the message and sleeps one second, even after the last try.
            // For example, maxTries 3 with every try failing returns false after about three
            // seconds; zero or less returns false without trying.
            for (int i = 0; i < maxTries; i++)
            {
                try
                {
                    using (var conn = new SqlConnection(ConnectionString))
                    {
                        conn.Open();
                        fConnected = true;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    fConnected = false;
                    Console.WriteLine(ex.Message);
                    Thread.Sleep(1000);
                }
            }

            return fConnected;
        }
    }
    
}
