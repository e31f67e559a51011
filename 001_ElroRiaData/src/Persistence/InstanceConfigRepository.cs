/*
 * Reads and writes instance configuration rows in a SQL Server table and maps each row to and from
 * an InstanceConfig. Each database call opens its own SqlDatabaseProvider in a using block, builds
 * a stored procedure or text command, and returns early with an empty list, null or the unchanged
 * Id when the provider yields no command. All read paths share the private Get(IDataReader)
 * mapper, so every procedure's result set must carry the columns it asks for. Save handles both
 * insert and update through one add-or-update procedure and learns a new key from an input/output
 * @Id. CreateNewFromTemplate chains name lookup, the default row and Add, and Delete first checks
 * whether any user still references the configuration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;

namespace ElroRia.Data.Persistence
{
    public class InstanceConfigRepository : BaseRepository
    {
        private const string GetInstanceProcedure = "spInstanceGet";
        private const string SaveOrAddInstanceProcedure = "spInstanceAddOrUpdate";
        private const string GetInstanceByNameProcedure = "spInstanceGetByName";
        private const string DeleteInstanceProcedure = "spInstanceDelete";

        /// <summary>
        /// Passes the connection string to the base class, and every method below reads it from
        /// ConnectionString.
        /// </summary>
        public InstanceConfigRepository(string connectionString) : base(connectionString)
        {
        }

        /// <summary>
        /// Calls the base parameterless constructor implicitly, so ConnectionString is whatever
        /// that constructor leaves.
        /// </summary>
        public InstanceConfigRepository()
        {
        }

        /// <summary>
        /// Returns every row the procedure yields, each mapped through Get(IDataReader). The result
        /// is never null: when no command can be created, the caller gets an empty list.
        /// </summary>
        public List<InstanceConfig> Get()
        {
            var list = new List<InstanceConfig>();
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(GetInstanceProcedure, System.Data.CommandType.StoredProcedure);
                if (dp.Command == null) return list;
                using (var reader = dp.Command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var instanceConfig = Get(reader);
                        list.Add(instanceConfig);
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Sorts all rows by Id ascending and drops the lowest one, which is treated as the
        /// template row. For Ids 1, 4 and 7 it returns 4 and 7. The Count check keeps an empty
        /// table from throwing in RemoveAt.
        /// </summary>
        public List<InstanceConfig> GetWithoutDefault()
        {
            var list = Get().OrderBy(x => x.Id).ToList();
            if (list.Count > 0) list.RemoveAt(0);
            return list;
        }

        /// <summary>
        /// Returns null both when no row matches and when no command can be created. If the
        /// procedure yields several rows, only the first is mapped.
        /// </summary>
        public InstanceConfig Get(int id)
        {
            InstanceConfig instanceConfig = null;
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(GetInstanceProcedure, System.Data.CommandType.StoredProcedure);
                if (dp.Command == null) return null;
                dp.AddParameter("@Id", System.Data.DbType.Int32, id);
                using (var reader = dp.Command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        instanceConfig = Get(reader);
                    }
                }
            }
            return instanceConfig;
        }

        /// <summary>
        /// Null here means "no configuration with this name", and IsDuplicateName and
        /// CreateNewFromTemplate both rely on that meaning. Only the first matching row is used.
        /// </summary>
        public InstanceConfig GetByName(string name)
        {
            InstanceConfig instanceConfig = null;
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(GetInstanceByNameProcedure, System.Data.CommandType.StoredProcedure);
                if (dp.Command == null) return null;
                dp.AddParameter("@Name", System.Data.DbType.String, name);
                using (var reader = dp.Command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        instanceConfig = Get(reader);
                    }
                }
            }

            return instanceConfig;
        }

        /// <summary>
        /// Returns the first row in the configuration table.  This represents the default configuration
        /// that is copied when a new configuration is created for a user.
        /// </summary>
        public InstanceConfig GetDefault()
        {
            InstanceConfig instanceConfig = null;
            // This is plain text rather than a stored procedure, and it has no ORDER BY. The row
            // returned is whichever one SQL Server yields first.
            string sqlString = "SELECT TOP 1 * FROM [dbo].[Instance]";
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(sqlString, System.Data.CommandType.Text);
                // InstanceConfig is a reference type, so default(InstanceConfig) is null, the same
                // as the "no row" result.
                if (dp.Command == null) return default(InstanceConfig);
                using (var reader = dp.Command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        instanceConfig = Get(reader);
                    }
                }
            }
            return instanceConfig;
        }

        /// <summary>
        /// Forces an insert by setting the caller's Id to -1, because Save treats any Id of zero or
        /// below as new. The caller's object is changed in place, and Save also writes the
        /// generated key back into it.
        /// </summary>
        public int Add(InstanceConfig instanceConfig)
        {
            instanceConfig.Id = -1;
            return Save(instanceConfig);
        }

        public int Save(InstanceConfig instanceConfig)
        {
            if (instanceConfig == null) throw new ArgumentNullException("The configuration settings are empty and cannot be saved to the database.");
            // Captured before the call because Save later overwrites Id for inserts. An Id of 0 or
            // -1 inserts, and an Id of 5 updates row 5.
            var isNewRecord = instanceConfig.Id <= 0;
            // Validation runs before any connection is opened, so an invalid object never reaches
            // the database, and its ErrorMessage is carried in the exception text.
            if (!instanceConfig.IsValid()) throw new Exception(string.Format("Cannot save settings to the database.  \n\nError: {0}.", instanceConfig.ErrorMessage));
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(SaveOrAddInstanceProcedure, System.Data.CommandType.StoredProcedure);
                // With no command, nothing is written and the Id is returned unchanged, which is
                // -1 when called from Add.
                if (dp.Command == null) return instanceConfig.Id;
                // InputOutput lets the add-or-update procedure write back the generated key for
                // inserts. It is read again after ExecuteNonQuery.
                dp.AddParameter("@Id", System.Data.DbType.Int32, instanceConfig.Id, System.Data.ParameterDirection.InputOutput);
                dp.AddParameter("@Name", System.Data.DbType.String, instanceConfig.Name);
                dp.AddParameter("@ImageFolder", System.Data.DbType.String, instanceConfig.ImageFolder);
                dp.AddParameter("@OutputFolder", System.Data.DbType.String, instanceConfig.OutputFolder);
                dp.AddParameter("@UseExternProcess", System.Data.DbType.Boolean, instanceConfig.UseExternProcess);
                dp.AddParameter("@ViewerLocation", System.Data.DbType.String, instanceConfig.ViewerLocation);
                dp.AddParameter("@ViewerOption", System.Data.DbType.Int32, instanceConfig.ViewerOption);
                // Enum properties are sent as their integer values. Get(IDataReader) casts the
                // same integers back to the enum types, so the two mappings must stay in step.
                dp.AddParameter("@ImageInputType", System.Data.DbType.Int32, Convert.ToInt32(instanceConfig.ImageInputType));
                dp.AddParameter("@FrontTextString", System.Data.DbType.String, instanceConfig.FrontTextString);
                dp.AddParameter("@RearTextString", System.Data.DbType.String, instanceConfig.RearTextString);
                dp.AddParameter("@RecoOptionString", System.Data.DbType.String, instanceConfig.RecoOptionString);
                dp.AddParameter("@RecognitionMode", System.Data.DbType.Int32, Convert.ToInt32(instanceConfig.RecognitionMode));
                dp.AddParameter("@ImageExt", System.Data.DbType.String, instanceConfig.ImageExt);
                dp.AddParameter("@GenerateViews", System.Data.DbType.Boolean, instanceConfig.GenerateViews);
                dp.AddParameter("@GenerateGrayViews", System.Data.DbType.Boolean, instanceConfig.GenerateGrayViews);
                dp.AddParameter("@CaptureAmounts", System.Data.DbType.Boolean, instanceConfig.CaptureAmounts);
                dp.AddParameter("@ScannerAddress", System.Data.DbType.String, instanceConfig.ScannerAddress);
                dp.AddParameter("@ScannerTimeout", System.Data.DbType.Int32, instanceConfig.ScannerTimeout);
                dp.AddParameter("@ImageInputSource", System.Data.DbType.Int32, Convert.ToInt32(instanceConfig.ImageInputSource));
                dp.AddParameter("@CouponsMode", System.Data.DbType.Boolean, instanceConfig.CouponsMode);
                dp.AddParameter("@MatchPays", System.Data.DbType.Boolean, instanceConfig.MatchPays);
                dp.AddParameter("@GeneratePostingFile", System.Data.DbType.Boolean, instanceConfig.GeneratePostingFile);
                dp.AddParameter("@CarConfidenceThreshold", System.Data.DbType.Int32, instanceConfig.CarConfidenceThreshold);
                dp.AddParameter("@MicrConfidenceThreshold", System.Data.DbType.Int32, instanceConfig.MicrConfidenceThreshold);
                dp.AddParameter("@MergeConvertOutputFolder", System.Data.DbType.String, instanceConfig.MergeConvertOutputFolder);
                dp.AddParameter("@CompanionDocument", System.Data.DbType.String, instanceConfig.CompanionDocument);
                dp.AddParameter("@ExternalProcess", System.Data.DbType.String, instanceConfig.ExternalProcess);
                dp.AddParameter("@ProcessArguments", System.Data.DbType.String, instanceConfig.ProcessArguments);
                dp.AddParameter("@IncludeCar", System.Data.DbType.Boolean, instanceConfig.IncludeCar);
                dp.AddParameter("@IncludeCheckDate", System.Data.DbType.Boolean, instanceConfig.IncludeCheckDate);
                dp.AddParameter("@IncludeImageQuality", System.Data.DbType.Boolean, instanceConfig.IncludeImageQuality);
                dp.AddParameter("@IncludeLar", System.Data.DbType.Boolean, instanceConfig.IncludeLar);
                dp.AddParameter("@IncludeMicr", System.Data.DbType.Boolean, instanceConfig.IncludeMicr);
                dp.AddParameter("@IncludePayee", System.Data.DbType.Boolean, instanceConfig.IncludePayee);
                dp.AddParameter("@IncludePayor", System.Data.DbType.Boolean, instanceConfig.IncludePayor);
                dp.AddParameter("@IncludeSerial", System.Data.DbType.Boolean, instanceConfig.IncludeSerial);
                dp.AddParameter("@IncludeSignatureExists", System.Data.DbType.Boolean, instanceConfig.IncludeSignatureExists);
                dp.AddParameter("@MicrCorrect", System.Data.DbType.Boolean, instanceConfig.MicrCorrect);
                dp.AddParameter("@TransactionDefinedBy", System.Data.DbType.Int32, Convert.ToInt32(instanceConfig.TransactionDefinedBy));
                // A null MarkAccountExceptions is stored as false, so a saved null reads back as
                // false rather than null.
                dp.AddParameter("@MarkAccountExceptions", System.Data.DbType.Boolean, instanceConfig.MarkAccountExceptions ?? false);

                dp.Command.ExecuteNonQuery();
                // Updates return the Id they were given and skip reading the output parameter.
                if (!isNewRecord) return instanceConfig.Id;
                // For inserts the key comes from the @Id output parameter, and the caller's object
                // is updated so it carries the new Id.
                var result = (System.Data.IDataParameter)dp.Command.Parameters["@Id"];
                instanceConfig.Id = (int)result.Value;
            }
            return instanceConfig.Id;
        }

        /// <summary>
        /// Returns the existing configuration when the name is already taken, so a repeated call
        /// does not create a duplicate. Otherwise the default row is copied under the new name and
        /// inserted.
        /// </summary>
        public InstanceConfig CreateNewFromTemplate(string name)
        {
            try
            {
                var getIfExists = GetByName(name);
                if (getIfExists != null) return getIfExists;
                // The copy keeps every setting of the default row. If the table is empty,
                // GetDefault returns null and the next line throws, which reaches the caller as
                // the wrapped exception below.
                var newInstance = GetDefault();
                newInstance.Name = name;
                // Add sets Id to -1, and Save then replaces it with the generated key, so this
                // assignment stores the same value Save already wrote.
                newInstance.Id = Add(newInstance);
                return newInstance;
            }
            catch (Exception e)
            {
                // Every failure, including validation errors from Save, is rethrown as a plain
                // Exception. Its text carries the requested name and the original message.
                throw new Exception(string.Format("Cannot create new configuration settings for user {0} (table name is Instance).  Check SQL database connection and verify database is at current version.  Detailed error: {1}", name, e.Message));
            }
        }

        /// <summary>
        /// Costs one full row read through GetByName, and any configuration with this name counts,
        /// whatever its Id.
        /// </summary>
        public bool IsDuplicateName(string name)
        {
            return GetByName(name) != null;
        }

        /// <summary>
        /// Refuses to delete while any user references the configuration, and the exception text
        /// states how many users do. A null or empty user list lets the delete go ahead.
        /// </summary>
        public void Delete(int id)
        {
            // Uses the same connection string, so the user check and the delete run against the
            // same database, but on separate connections.
            var userRepo = new UserRepository(ConnectionString);
            var usersWithConfig = userRepo.GetUsersWithInstanceConfigEqualTo(id);
            if ((usersWithConfig != null) && (usersWithConfig.Count > 0)) throw new InvalidOperationException(string.Format("Cannot delete instance configuration because there are {0} users currently using it.", usersWithConfig.Count));
            using (var dp = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                dp.CreateCommand(DeleteInstanceProcedure, System.Data.CommandType.StoredProcedure);
                // With no command, the method returns silently and nothing is deleted.
                if (dp.Command == null) return;
                dp.AddParameter("@Id", System.Data.DbType.Int32, id);
                dp.Command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Converts <see cref="System.Data.IDataReader"/> row into a <see cref="InstanceConfig"/> object.
        /// </summary>
        /// <param name="reader">The row of data.</param>
        /// <returns>A <see cref="InstanceConfig"/> object.</returns>
        private InstanceConfig Get(System.Data.IDataReader reader)
        {
            // Each column is checked for DBNull before conversion, so a null column leaves the
            // property at whatever InstanceConfig initialises it to. GetOrdinal throws if a column
            // is absent from the result set.
            var instanceConfig = new InstanceConfig();
            // A scratch variable reused by the three folder columns, which get an extra blank
            // check.
            var format = string.Empty;
            if (!reader.IsDBNull(reader.GetOrdinal("Id"))) instanceConfig.Id = Convert.ToInt32(reader["Id"]);
            if (!reader.IsDBNull(reader.GetOrdinal("Name"))) instanceConfig.Name = reader["Name"].ToString();
            // Folder columns holding only whitespace are ignored as well as nulls. A value of "  "
            // leaves ImageFolder at its default instead of overwriting it with blanks.
            if (!reader.IsDBNull(reader.GetOrdinal("ImageFolder")))
            {
                format = reader["ImageFolder"].ToString();
                if (!string.IsNullOrWhiteSpace(format)) instanceConfig.ImageFolder = format;
            }
            if (!reader.IsDBNull(reader.GetOrdinal("OutputFolder")))
            {
                format = reader["OutputFolder"].ToString();
                if (!string.IsNullOrWhiteSpace(format)) instanceConfig.OutputFolder = format;
            }
            if (!reader.IsDBNull(reader.GetOrdinal("UseExternProcess"))) instanceConfig.UseExternProcess = Convert.ToBoolean(reader["UseExternProcess"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ViewerLocation"))) instanceConfig.ViewerLocation = reader["ViewerLocation"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("ViewerOption"))) instanceConfig.ViewerOption = Convert.ToInt32(reader["ViewerOption"]);
            // The stored integer is cast directly to the enum with no range check, so a value
            // outside the defined members still becomes an ImageInputTypes value.
            if (!reader.IsDBNull(reader.GetOrdinal("ImageInputType"))) instanceConfig.ImageInputType = (ElroRia.Data.Types.ImageInputTypes)Convert.ToInt32(reader["ImageInputType"]);
            if (!reader.IsDBNull(reader.GetOrdinal("FrontTextString"))) instanceConfig.FrontTextString = reader["FrontTextString"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("RearTextString"))) instanceConfig.RearTextString = reader["RearTextString"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("RecoOptionString"))) instanceConfig.RecoOptionString = reader["RecoOptionString"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("RecognitionMode"))) instanceConfig.RecognitionMode = (ElroRia.Data.Types.RecognitionModes)Convert.ToInt32(reader["RecognitionMode"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ImageExt"))) instanceConfig.ImageExt = reader["ImageExt"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("GenerateViews"))) instanceConfig.GenerateViews = Convert.ToBoolean(reader["GenerateViews"]);
            if (!reader.IsDBNull(reader.GetOrdinal("GenerateGrayViews"))) instanceConfig.GenerateGrayViews = Convert.ToBoolean(reader["GenerateGrayViews"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CaptureAmounts"))) instanceConfig.CaptureAmounts = Convert.ToBoolean(reader["CaptureAmounts"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ScannerAddress"))) instanceConfig.ScannerAddress = reader["ScannerAddress"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("ScannerTimeout"))) instanceConfig.ScannerTimeout = Convert.ToInt32(reader["ScannerTimeout"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ImageInputSource"))) instanceConfig.ImageInputSource = (ElroRia.Data.Types.ImageSource)Convert.ToInt32(reader["ImageInputSource"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CouponsMode"))) instanceConfig.CouponsMode = Convert.ToBoolean(reader["CouponsMode"]);
            if (!reader.IsDBNull(reader.GetOrdinal("MatchPays"))) instanceConfig.MatchPays = Convert.ToBoolean(reader["MatchPays"]);
            if (!reader.IsDBNull(reader.GetOrdinal("GeneratePostingFile"))) instanceConfig.GeneratePostingFile = Convert.ToBoolean(reader["GeneratePostingFile"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CarConfidenceThreshold"))) instanceConfig.CarConfidenceThreshold = Convert.ToInt32(reader["CarConfidenceThreshold"]);
            if (!reader.IsDBNull(reader.GetOrdinal("MicrConfidenceThreshold"))) instanceConfig.MicrConfidenceThreshold = Convert.ToInt32(reader["MicrConfidenceThreshold"]);
            // Treated like the other folder columns: a blank value keeps the default.
            if (!reader.IsDBNull(reader.GetOrdinal("MergeConvertOutputFolder")))
            {
                format = reader["MergeConvertOutputFolder"].ToString();
                if (!string.IsNullOrWhiteSpace(format)) instanceConfig.MergeConvertOutputFolder = format;
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CompanionDocument"))) instanceConfig.CompanionDocument = reader["CompanionDocument"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("ExternalProcess"))) instanceConfig.ExternalProcess = reader["ExternalProcess"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("ProcessArguments"))) instanceConfig.ProcessArguments = reader["ProcessArguments"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCar"))) instanceConfig.IncludeCar = Convert.ToBoolean(reader["IncludeCar"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCheckDate"))) instanceConfig.IncludeCheckDate = Convert.ToBoolean(reader["IncludeCheckDate"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeImageQuality"))) instanceConfig.IncludeImageQuality = Convert.ToBoolean(reader["IncludeImageQuality"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeLar"))) instanceConfig.IncludeLar = Convert.ToBoolean(reader["IncludeLar"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeMicr"))) instanceConfig.IncludeMicr = Convert.ToBoolean(reader["IncludeMicr"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludePayee"))) instanceConfig.IncludePayee = Convert.ToBoolean(reader["IncludePayee"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludePayor"))) instanceConfig.IncludePayor = Convert.ToBoolean(reader["IncludePayor"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeSerial"))) instanceConfig.IncludeSerial = Convert.ToBoolean(reader["IncludeSerial"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeSignatureExists"))) instanceConfig.IncludeSignatureExists = Convert.ToBoolean(reader["IncludeSignatureExists"]);
            if (!reader.IsDBNull(reader.GetOrdinal("MicrCorrect"))) instanceConfig.MicrCorrect = Convert.ToBoolean(reader["MicrCorrect"]);
            if (!reader.IsDBNull(reader.GetOrdinal("TransactionDefinedBy"))) instanceConfig.TransactionDefinedBy = (ElroRia.Data.Types.TransactionDefinedByType)Convert.ToInt32(reader["TransactionDefinedBy"]);
            // A null column leaves MarkAccountExceptions unset, while Save always stores a
            // concrete true or false.
            if (!reader.IsDBNull(reader.GetOrdinal("MarkAccountExceptions"))) instanceConfig.MarkAccountExceptions = Convert.ToBoolean(reader["MarkAccountExceptions"]);
            return instanceConfig;
        }
    }
}
