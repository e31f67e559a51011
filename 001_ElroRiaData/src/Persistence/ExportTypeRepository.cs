using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Provides data persistence methods for the <see cref="ExportType"/> data model.
    /// </summary>
    public class ExportTypeRepository : BaseRepository
    {
        private const string GetProcedure = "spExportTypeGet";
        private const string SaveOrAddProcedure = "spExportTypeAddOrUpdate";

        /// <summary>
        /// Initializes a new instance of the <see cref="ExportTypeRepository"/> class.
        /// </summary>
        /// <param name="connectionString">The connection string to use when initializing the repository.</param>
        public ExportTypeRepository(string connectionString) : base(connectionString) { }

        /// <summary>
        /// Relies on the base class's parameterless constructor for ConnectionString.
        /// </summary>
        public ExportTypeRepository() { }

        /// <summary>
        /// Gets a specific instance of the <see cref="ExportType"/> data model.
        /// </summary>
        /// <param name="type">The Type of <see cref="ExportType"/> to retrieve.</param>
        /// <returns><see cref="ExportType"/></returns>
        public ExportType Get(string type)
        {
            ExportType returnValue = null;
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    // Returns null when no row matches; if several rows return, only the first is
                    // used.
                    instance.AddParameter("@type", DbType.String, type, ParameterDirection.Input);
                    using (IDataReader reader = instance.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            returnValue = Get(reader);
                        }
                    }
                }
            }
            return returnValue;
        }

        public List<ExportType> GetAll()
        {
            List<ExportType> returnValue = new List<ExportType>();
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    using (IDataReader reader = instance.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            returnValue.Add(Get(reader));
                        }
                    }
                }
            }
            return returnValue;
        }

        public List<ExportType> GetAllActive()
        {
            // Filtering is done in memory after loading every type.
            return GetAll().Where(x => x.Inactive == false).ToList();
        }

        /// <summary>
        /// Saves the supplied instance of the export type data model.
        /// </summary>
        /// <param name="exportType">The instance of the data model to save.</param>
        public void Save(ExportType exportType)
        {
            if (exportType == null)
            {
                throw new ArgumentNullException("exportType", "The export type object must be specified and cannot be null.");
            }
            string errorMessage = string.Empty;
            // Validation runs before any connection is opened, so an invalid type never reaches
            // the database.
            if (!exportType.IsValid(out errorMessage))
            {
                throw new ArgumentException(errorMessage);
            }
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    // Only the type name and flag are sent; there is no Id, so the procedure must
                    // tell insert from update by the name alone.
                    instance.AddParameter("@Type", DbType.String, exportType.Type, ParameterDirection.Input);
                    instance.AddParameter("@Inactive", DbType.Boolean, exportType.Inactive, ParameterDirection.Input);
                    instance.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Gets an instance of the <see cref="ExportType"/> data model from an
        /// <see cref="IDataReader"/> object.
        /// </summary>
        /// <param name="reader">The <see cref="IDataReader"/> instance the data model will be built from.</param>
        /// <returns>An instance of the <see cref="ExportType"/> data model.</returns>
        private static ExportType Get(IDataReader reader)
        {
            string type = string.Empty;
            bool inactive = false;
            // Null columns fall back to an empty type and active; both columns must still be in
            // the result set or GetOrdinal throws.
            if (!reader.IsDBNull(reader.GetOrdinal("Type")))
            {
                type = reader["Type"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Inactive")))
            {
                inactive = Convert.ToBoolean(reader["Inactive"]);
            }
            return new ExportType(type, inactive);
        }
    }
}
