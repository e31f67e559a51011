using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Provides data persistence methods for the <see cref="ExportName"/> data model.
    /// </summary>
    public class ExportNameRepository : BaseRepository
    {
        private const string GetProcedure = "spExportNameGet";
        private const string SaveOrAddProcedure = "spExportNameAddOrUpdate";
        /// <summary>
        /// Loaded once when the repository is built; types added later by other code are not seen
        /// by this cache.
        /// </summary>
        List<ExportType> _exportTypes;
        ExportTypeRepository _exportTypeRepository;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExportNameRepository"/> class.
        /// </summary>
        /// <param name="connectionString">The connection string is use when initializing the repository.</param>
        public ExportNameRepository(string connectionString) : base(connectionString)
        {
            _exportTypeRepository = new ExportTypeRepository(connectionString);
            // The constructor queries the database, so building this repository needs a reachable
            // server.
            _exportTypes = _exportTypeRepository.GetAll();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ExportNameRepository"/> class.
        /// </summary>
        public ExportNameRepository()
        {
            _exportTypeRepository = new ExportTypeRepository();
            _exportTypes = _exportTypeRepository.GetAll();
        }

        /// <summary>
        /// Gets a specific instance of the <see cref="ExportName"/> data model.
        /// </summary>
        /// <param name="id">The Id of the data model to retrieve.</param>
        /// <returns>An instance of the <see cref="ExportName"/> data model.</returns>
        public ExportName Get(int id)
        {
            ExportName returnValue = null;
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    // Sends no other filter, so if several rows come back only the first is used.
                    instance.AddParameter("@id", DbType.Int32, id, ParameterDirection.Input);
                    using (IDataReader reader = instance.Command.ExecuteReader())
                    {
                        // Returns null when no row matches, unlike the zone repository.
                        if (reader.Read())
                        {
                            returnValue = Get(reader);
                        }
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Gets all instances of a <see cref="ExportName"/> data model.
        /// </summary>
        public List<ExportName> GetAll()
        {
            List<ExportName> returnValue = new List<ExportName>();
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

        /// <summary>
        /// Dictionary.Add throws if two rows share an Id, including two rows whose Id was null and
        /// so read as -1.
        /// </summary>
        public Dictionary<int, ExportName> GetDictionaryOf()
        {
            Dictionary<int, ExportName> returnValue = new Dictionary<int, ExportName>();
            List<ExportName> exportNames = GetAll();
            foreach (var item in exportNames)
            {
                returnValue.Add(item.Id, item);
            }
            return returnValue;
        }

        /// <summary>
        /// Gets all active instances of a <see cref="ExportName"/> data model.
        /// </summary>
        /// <returns>A <see cref="List{ExportName}"/> of all active data model instances.</returns>
        public List<ExportName> GetAllActive()
        {
            // Filtering happens in memory after all rows are loaded.
            return GetAll().Where(x => x.Inactive == false).ToList();
        }

        /// <summary>
        /// Gets all active instances of a <see cref="ExportName"/> data model
        /// filtered down to the specified type.
        /// </summary>
        /// <param name="type">The Type to filter by.</param>
        /// <returns>>A <see cref="List{ExportName}"/> of all active data model instances.</returns>
        public List<ExportName> GetAllActiveByType(string type)
        {
            // Type is matched with ordinal, case-sensitive equality here, while Save matches types
            // ignoring case.
            return GetAll().Where(x => x.Inactive == false && x.Type == type).ToList();
        }

        /// <summary>
        /// Saves the supplied instance of the export name data model.
        /// </summary>
        /// <param name="exportName">An instance of the export name data model to save.</param>
        /// <returns>The Id value from the saved export name data model.</returns>
        public int Save(ExportName exportName)
        {
            if (exportName == null)
            {
                throw new ArgumentNullException("exportName", "The export name object must be specified and cannot be null.");
            }
            string errorMessage = string.Empty;
            if (!exportName.IsValid(out errorMessage))
            {
                throw new ArgumentException(errorMessage);
            }
            // Compared ignoring case, so a type differing only in letter case from a cached one is
            // not registered again.
            if (!_exportTypes.Any(e => string.Equals(e.Type, exportName.Type, StringComparison.OrdinalIgnoreCase)))
            {
                // The new type is saved to the database but not added to _exportTypes, so each
                // later Save of the same new type on this instance calls the type save again.
                _exportTypeRepository.Save(new ExportType(exportName.Type, false));
            }
            bool isNew = false;
            // An Id of zero or less is treated as new, matching the -1 that Get(reader) gives a
            // row with a null Id.
            if (exportName.Id <= 0) { isNew = true; }
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    instance.AddParameter("@Id", DbType.Int32, exportName.Id, ParameterDirection.InputOutput);
                    instance.AddParameter("@Type", DbType.String, exportName.Type, ParameterDirection.Input);
                    instance.AddParameter("@Name", DbType.String, exportName.Name, ParameterDirection.Input);
                    instance.AddParameter("@Inactive", DbType.Boolean, exportName.Inactive, ParameterDirection.Input);
                    instance.Command.ExecuteNonQuery();

                    if (isNew)
                    {
                        IDataParameter pId = (IDataParameter)instance.Command.Parameters["@Id"];
                        int id = (int)pId.Value;
                        // The caller's object is not updated; the new Id reaches the caller only
                        // through the return value.
                        exportName = new ExportName(id, exportName.Type, exportName.Name, exportName.Inactive);
                    }
                }
            }

            // For an existing record this returns the Id passed in, not any value the procedure
            // wrote back.
            return exportName.Id;
        }

        /// <summary>
        /// Gets an instance of the <see cref="ExportName"/> data model from an
        /// <see cref="IDataReader"/> object.
        /// </summary>
        /// <param name="reader">The <see cref="IDataReader"/> instance the data model will be built from.</param>
        /// <returns>An instance of the <see cref="ExportName"/> data model.</returns>
        private static ExportName Get(IDataReader reader)
        {
            string type = string.Empty;
            bool inactive = false;
            string name = string.Empty;
            // -1 marks a row with no Id, which Save would treat as new.
            int id = -1;
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                id = Convert.ToInt32(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Type")))
            {
                type = reader["Type"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                name = reader["Name"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Inactive")))
            {
                inactive = Convert.ToBoolean(reader["Inactive"]);
            }
            return new ExportName(id, type, name, inactive);
        }
    }
}
