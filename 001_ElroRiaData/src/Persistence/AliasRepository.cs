/*
 * Reads and writes Alias rows through two stored procedures: spAliasGet for reads and
 * spAliasAddOrUpdate for writes. Every public method opens its own SqlDatabaseProvider in a using
 * block with the ConnectionString inherited from BaseRepository, so calls share no connection or
 * command. Both read paths hand each row to the private static Get(IDataReader), which copies the
 * non-NULL columns onto a new Alias. Save sends every Alias property as a parameter and copies the
 * returned @Id back onto the object.
 */
using ElroRia.Data.Models;
using ElroRia.Data.DataAccess;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ElroRia.Data.Persistence
{
    public class AliasRepository : BaseRepository
    {
        private const string GetProcedure = "spAliasGet";
        private const string UpdateProcedure = "spAliasAddOrUpdate";

        /// <summary>
        /// Use this form to point the repository at a specific database; the parameterless form
        /// looks the connection string up by name in BaseRepository.
        /// </summary>
        public AliasRepository(string connectionString) : base(connectionString)
        {
        }

        public AliasRepository() : base()
        {
        }

        /// <summary>
        /// Returns the mapped first row for the id. When no row comes back or no command was
        /// created, it returns a default-constructed Alias rather than null, so callers tell "not
        /// found" apart by the object's own default values.
        /// </summary>
        public Alias Get(int id)
        {
            Alias alias = new Alias();

            using (SqlDatabaseProvider databaseProvider = new SqlDatabaseProvider(ConnectionString))
            {
                databaseProvider.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                // If CreateCommand left Command null, nothing runs and the method falls through to
                // return its initial value.
                if (databaseProvider.Command != null)
                {
                    databaseProvider.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);

                    using (IDataReader reader = databaseProvider.Command.ExecuteReader())
                    {
                        // Only the first row is read; any further rows returned for the id are
                        // ignored.
                        if (reader.Read())
                        {
                            alias = Get(reader);
                        }
                    }
                }
            }
            return alias;
        }

        /// <summary>
        /// Retrieves a list of Aliases from database
        /// </summary>
        /// <returns></returns>
        public List<Alias> GetAll(bool enabledOnly)
        {
            // enabledOnly is never sent to the procedure: all rows are read and mapped, then
            // filtered in memory, so 5 rows with 2 disabled return 3. An empty list, not null,
            // comes back when there are no rows or no command.
            List<Alias> aliasList = new List<Alias>();

            using (SqlDatabaseProvider databaseProvider = new SqlDatabaseProvider(ConnectionString))
            {
                databaseProvider.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (databaseProvider.Command != null)
                {
                    using (IDataReader reader = databaseProvider.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            aliasList.Add(Get(reader));
                        }
                    }
                }
            }

            if (enabledOnly)
            {
                return aliasList.Where(s => s.IsEnabled == true).ToList();
            }

            return aliasList;
        }

        public void Save(Alias alias)
        {
            if (alias == null)
            {
                throw new ArgumentNullException("Alias", "The service state must be specified and cannot be null.");
            }

            using (SqlDatabaseProvider databaseProvider = new SqlDatabaseProvider(ConnectionString))
            {
                databaseProvider.CreateCommand(UpdateProcedure, CommandType.StoredProcedure);
                if (databaseProvider.Command != null)
                {
                    // @Id is InputOutput for an add-or-update, and its output value is read
                    // back into alias.Id after the call.
                    databaseProvider.AddParameter("@Id", DbType.Int32, alias.Id, ParameterDirection.InputOutput);
                    // Every Alias field is sent on each call, so the row is written with whatever
                    // values the object holds, unset ones included.
                    databaseProvider.AddParameter("@AliasName", DbType.String, alias.AliasName, ParameterDirection.Input);
                    databaseProvider.AddParameter("@AliasType", DbType.Int32, alias.AliasType, ParameterDirection.Input);
                    databaseProvider.AddParameter("@IsEnabled", DbType.Boolean, alias.IsEnabled, ParameterDirection.Input);
                    databaseProvider.AddParameter("@ShowOnBatchScreen", DbType.Boolean, alias.ShowOnBatchScreen, ParameterDirection.Input);
                    databaseProvider.AddParameter("@EnableEditOnBatchScreen", DbType.Boolean, alias.EnableEditOnBatchScreen, ParameterDirection.Input);
                    databaseProvider.AddParameter("@ShowOnDetailSceen", DbType.Boolean, alias.ShowOnDetailSceen, ParameterDirection.Input);
                    databaseProvider.AddParameter("@EnableEditOnDetailSceen", DbType.Boolean, alias.EnableEditOnDetailSceen, ParameterDirection.Input);
                    databaseProvider.AddParameter("@ShowOnItemList", DbType.Boolean, alias.ShowOnItemList, ParameterDirection.Input);
                    databaseProvider.AddParameter("@IncludeInReports", DbType.Boolean, alias.IncludeInReports, ParameterDirection.Input);
                    databaseProvider.AddParameter("@IncludeInCSV", DbType.Boolean, alias.IncludeInCSV, ParameterDirection.Input);
                    databaseProvider.AddParameter("@ValidationRegex", DbType.String, alias.ValidationRegex, ParameterDirection.Input);
                    databaseProvider.AddParameter("@InputOnCaptureScreen", DbType.Boolean, alias.InputOnCaptureScreen, ParameterDirection.Input);
                    databaseProvider.AddParameter("@InputFromFileName", DbType.Boolean, alias.InputFromFileName, ParameterDirection.Input);
                    databaseProvider.AddParameter("@FileNameRegex", DbType.String, alias.FileNameRegex, ParameterDirection.Input);

                    // ExecuteNonQuery must run before @Id is read back, because ADO.NET fills
                    // output parameter values only after the command executes.
                    databaseProvider.Command.ExecuteNonQuery();
                    alias.Id = databaseProvider.OutputAsInt("@Id", alias.Id);
                }
            }
        }

        /// <summary>
        /// Maps the reader's current row, so callers must call Read() first. GetOrdinal fails for a
        /// name the result set lacks, so spAliasGet must return all fifteen columns. A NULL column
        /// leaves that property at its constructor default instead of failing the conversion.
        /// </summary>
        private static Alias Get(IDataReader reader)
        {
            Alias alias = new Alias();

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                alias.Id = Convert.ToInt32(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("AliasName")))
            {
                alias.AliasName = reader["AliasName"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("AliasType")))
            {
                // The int is cast to Types.AliasType without a range check, so a stored number
                // with no matching member still becomes an AliasType holding that number.
                alias.AliasType = (Types.AliasType)Convert.ToInt32(reader["AliasType"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsEnabled")))
            {
                alias.IsEnabled = Convert.ToBoolean(reader["IsEnabled"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ShowOnBatchScreen")))
            {
                alias.ShowOnBatchScreen = Convert.ToBoolean(reader["ShowOnBatchScreen"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("EnableEditOnBatchScreen")))
            {
                alias.EnableEditOnBatchScreen = Convert.ToBoolean(reader["EnableEditOnBatchScreen"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ShowOnDetailSceen")))
            {
                alias.ShowOnDetailSceen = Convert.ToBoolean(reader["ShowOnDetailSceen"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("EnableEditOnDetailSceen")))
            {
                alias.EnableEditOnDetailSceen = Convert.ToBoolean(reader["EnableEditOnDetailSceen"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ShowOnItemList")))
            {
                alias.ShowOnItemList = Convert.ToBoolean(reader["ShowOnItemList"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeInReports")))
            {
                alias.IncludeInReports = Convert.ToBoolean(reader["IncludeInReports"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeInCSV")))
            {
                alias.IncludeInCSV = Convert.ToBoolean(reader["IncludeInCSV"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ValidationRegex")))
            {
                alias.ValidationRegex = reader["ValidationRegex"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("InputOnCaptureScreen")))
            {
                alias.InputOnCaptureScreen = Convert.ToBoolean(reader["InputOnCaptureScreen"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("InputFromFileName")))
            {
                alias.InputFromFileName = Convert.ToBoolean(reader["InputFromFileName"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("FileNameRegex")))
            {
                alias.FileNameRegex = reader["FileNameRegex"].ToString();
            }
            return alias;
        }
    }
}
