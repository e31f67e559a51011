/*
 * Reads, saves and deletes system settings through three stored procedures, with each call opening
 * its own SqlDatabaseProvider. Get and GetAll call the same procedure, with and without @Id, and
 * map rows with the private Get. Save writes the id that comes back from the procedure onto the
 * setting, and Delete returns the procedure's deleted count.
 */
using ElroRia.Data.Models;
using ElroRia.Data.DataAccess;
using System.Data;
using System;
using System.Collections.Generic;
using ElroRia.Data.Types;
using System.Runtime.CompilerServices;

namespace ElroRia.Data.Persistence
{
    public class SystemSettingsRepository : BaseRepository
    {
        private const string GetProcedure = "spSystemSettingsGet";
        private const string UpdateProcedure = "spSystemSettingsAddOrUpdate";
        private const string DeleteProcedure = "spSystemSettingsDelete";

        public SystemSettingsRepository(string connectionString) : base(connectionString)
        { }
        public SystemSettingsRepository()
        { }

        /// <summary>
        /// Unlike SectionRepository.Get, a missing row yields a new, empty SystemSetting rather
        /// than null, so an absent setting shows only as default field values.
        /// </summary>
        public SystemSetting Get(int id)
        {
            SystemSetting ss = new SystemSetting();

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (sq.Command != null)
                {
                    sq.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);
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

        public List<SystemSetting> GetAll()
        {
            List<SystemSetting> SystemSettings = new List<SystemSetting>();

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // No @Id is passed here, so every row the procedure returns is collected; the list
                // is empty, not null, when none come back.
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure); if (sq.Command != null)
                {
                    using (var reader = sq.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            SystemSettings.Add(Get(reader));
                        }
                    }
                }
            }

            return SystemSettings;
        }

        /// <summary>
        /// Sends Id, Name, Type and Value through one add-or-update procedure and refreshes ss.Id
        /// from the output afterwards.
        /// </summary>
        public void Save(SystemSetting ss)
        {
            if (ss == null)
            {
                throw new ArgumentNullException("SystemSetting", "The service state must be specified and cannot be null.");
            }

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(UpdateProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    // @Id is InputOutput, so new and existing settings both go through this same
                    // call.
                    sq.AddParameter("@Id", DbType.Int32, ss.Id, ParameterDirection.InputOutput);
                    sq.AddParameter("@Name", DbType.String, ss.Name, ParameterDirection.Input);
                    sq.AddParameter("@Type", DbType.Int32, ss.Type, ParameterDirection.Input);
                    sq.AddParameter("@Value", DbType.String, ss.Value, ParameterDirection.Input);

                    sq.Command.ExecuteNonQuery();
                    // ss.Id is passed to OutputAsInt as the fallback value, and the result
                    // replaces the setting's id.
                    ss.Id = sq.OutputAsInt("@Id", ss.Id);
                }
            }
        }

        public int Delete(int id)
        {
            int iCount = 0;
          
            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(DeleteProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    sq.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    // Output-only parameter; after execution its value is cast straight to int, so
                    // the procedure has to set it to a number for the cast to succeed.
                    sq.AddParameter("@deletedCount", DbType.Int32, iCount, ParameterDirection.Output);
                    sq.Command.ExecuteNonQuery();
                    iCount = (int)((IDataParameter)sq.Command.Parameters["@deletedCount"]).Value;
                }
            }

            return iCount;
        }

        /// <summary>
        /// Null columns leave the SystemSetting defaults in place, and each named column must exist
        /// for GetOrdinal to succeed.
        /// </summary>
        private static SystemSetting Get(IDataReader reader)
        {
            var ss = new SystemSetting();

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                ss.Id = Convert.ToInt32(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                ss.Name = reader["Name"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Type")))
            {
                // Type is stored as an int and cast to SettingDataType without a range check, so
                // an unknown number yields an undefined enum value rather than an error.
                ss.Type = (SettingDataType)Convert.ToInt32(reader["Type"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Value")))
            {
                ss.Value = reader["Value"].ToString();
            }

            return ss;
        }

    }
}
