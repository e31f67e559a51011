/*
 * Loads and saves check type records through two stored procedures, creating a new
 * SqlDatabaseProvider inside a using block for every call. Get, GetByName and GetAll all run the
 * same get procedure and differ only in which parameter they pass: @Id, @Name or none. Every row
 * read is turned into a model by the private static Get(IDataReader) mapper. The active-only lists
 * are filtered in memory on top of GetAll. Save sends every model field to the add-or-update
 * procedure and copies a new key back into the model.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;

namespace ElroRia.Data.Persistence
{
    public class CheckTypesRepository : BaseRepository
    {
        private const string GetProcedure = "spCheckTypesGet";
        private const string SaveOrAddProcedure = "spCheckTypesAddOrUpdate";

        public CheckTypesRepository(string connectionString) : base(connectionString)
        {
        }

        public CheckTypesRepository()
        {
        }

        /// <summary>
        /// Returns the first row the procedure yields for this id, or null when it yields none or
        /// no command could be created.
        /// </summary>
        public CheckTypes Get(int id)
        {
            CheckTypes ct = null;

            //  Get from DB.
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                //  Create stored procedure.
                db.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                // When CreateCommand leaves Command null, nothing is executed and the null ct is
                // returned, so callers must handle null as well as a missing row.
                if (db.Command != null)
                {
                    //  Add parameters.
                    db.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);

                    using (var reader = db.Command.ExecuteReader())
                    {
                        // Only the first row is mapped; any further rows in the result are
                        // ignored.
                        if (reader.Read())
                        {
                            ct = Get(reader);
                        }
                    }
                }
            }

            return ct;
        }

        public CheckTypes GetByName(string name)
        {
            CheckTypes ct = null;

            //  Get from DB.
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                //  Create stored procedure.
                db.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    //  Add parameters.
                    db.AddParameter("@Name", DbType.String, name, ParameterDirection.Input);

                    using (var reader = db.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            ct = Get(reader);
                        }
                    }
                }
            }

            return ct;
        }

        /// <summary>
        /// Runs the get procedure with no parameters and maps every row in reader order. The result
        /// is an empty list, not null, when there are no rows or no command.
        /// </summary>
        public List<CheckTypes> GetAll()
        {
            List<CheckTypes> list = new List<CheckTypes>();

            //  Get from DB.
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                //  Create stored procedure.
                db.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    using (var reader = db.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            list.Add(Get(reader));
                        }
                    }
                }
            }

            return list;
        }

        /// <summary>
        /// Loads all rows and then drops the inactive ones in memory, keeping GetAll's order. A row
        /// whose Inactive column is NULL keeps whatever Inactive value a new model starts with.
        /// </summary>
        public List<CheckTypes> GetAllActive()
        {
            return GetAll().Where(x => !x.Inactive).ToList();
        }

        /// <summary>
        /// Applies the same filter, then sorts by Name with the default string comparer, which puts
        /// null names first. OrderBy is stable, so equal names keep GetAll's order.
        /// </summary>
        public List<CheckTypes> GetAllActiveOrderByName()
        {
            return GetAll().Where(x => !x.Inactive)
                .OrderBy(c => c.Name)
                .ToList();
        }

        /// <summary>
        /// Inserts or updates one record and returns its Id; a null model throws
        /// ArgumentNullException before any database work.
        /// </summary>
        public int Save(CheckTypes checkTypes)
        {
            if (checkTypes == null)
            {
                throw new ArgumentNullException(nameof(checkTypes),
                    "The check type must be specified and cannot be null.");
            }

            bool addNew = false;
            // Only decides whether the key is read back afterwards, since the procedure receives
            // the same @Id either way. For example, Id 0 or -1 counts as new, while 7 does not.
            if (checkTypes.Id <= 0)
            {
                addNew = true;
            }


            //  Save in the database.
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                //  Create stored procedure.
                db.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    //  Add all parameters.
                    db.AddParameter("@Id", DbType.Int32, checkTypes.Id, ParameterDirection.InputOutput);
                    db.AddParameter("@Name", DbType.String, checkTypes.Name, ParameterDirection.Input);
                    // The DbType chosen for each field matches the Convert call the mapper uses
                    // for the same column. For example, Int32 for IclFormatType and Int64 for the
                    // custom integers, so a saved value reads back as the same type.
                    db.AddParameter("@SuspenseAccount", DbType.String, checkTypes.SuspenseAccount,
                        ParameterDirection.Input);
                    db.AddParameter("@DepositAccount", DbType.String, checkTypes.DepositAccount,
                        ParameterDirection.Input);
                    db.AddParameter("@Description", DbType.String, checkTypes.Description, ParameterDirection.Input);
                    db.AddParameter("@Inactive", DbType.Boolean, checkTypes.Inactive, ParameterDirection.Input);
                    db.AddParameter("@ProfitCenter", DbType.String, checkTypes.ProfitCenter, ParameterDirection.Input);
                    db.AddParameter("@GeneralLedgerAccount", DbType.String, checkTypes.GeneralLedgerAccount,
                        ParameterDirection.Input);
                    db.AddParameter("@IsAgent", DbType.Boolean, checkTypes.IsAgent, ParameterDirection.Input);
                    db.AddParameter("@Company", DbType.String, checkTypes.Company, ParameterDirection.Input);
                    db.AddParameter("@ExportType", DbType.String, checkTypes.ExportType, ParameterDirection.Input);
                    db.AddParameter("@IclFormatType", DbType.Int32, checkTypes.IclFormatType, ParameterDirection.Input);
                    db.AddParameter("@DeskCode", DbType.String, checkTypes.DeskCode, ParameterDirection.Input);
                    db.AddParameter("@CustomString1", DbType.String, checkTypes.CustomString1, ParameterDirection.Input);
                    db.AddParameter("@CustomString2", DbType.String, checkTypes.CustomString2, ParameterDirection.Input);
                    db.AddParameter("@CustomString3", DbType.String, checkTypes.CustomString3, ParameterDirection.Input);
                    db.AddParameter("@CustomString4", DbType.String, checkTypes.CustomString4, ParameterDirection.Input);
                    db.AddParameter("@CustomAmount1", DbType.Decimal, checkTypes.CustomAmount1, ParameterDirection.Input);
                    db.AddParameter("@CustomAmount2", DbType.Decimal, checkTypes.CustomAmount2, ParameterDirection.Input);
                    db.AddParameter("@CustomBool1", DbType.Boolean, checkTypes.CustomBool1, ParameterDirection.Input);
                    db.AddParameter("@CustomBool2", DbType.Boolean, checkTypes.CustomBool2, ParameterDirection.Input);
                    db.AddParameter("@CustomInteger1", DbType.Int64, checkTypes.CustomInteger1,
                        ParameterDirection.Input);
                    db.AddParameter("@CustomInteger2", DbType.Int64, checkTypes.CustomInteger2,
                        ParameterDirection.Input);
                    db.AddParameter("@CustomDateTime1", DbType.DateTime, checkTypes.CustomDateTime1,
                        ParameterDirection.Input);
                    db.AddParameter("@CustomDateTime2", DbType.DateTime, checkTypes.CustomDateTime2,
                        ParameterDirection.Input);

                    //  Execute the save stored procedure.
                    db.Command.ExecuteNonQuery();

                    // For an update the caller's Id is left as it was; only a new record takes its
                    // key from @Id.
                    if (addNew)
                    {
                        //  Get any added id.
                        IDataParameter parameter = ((IDataParameter) db.Command.Parameters["@Id"]);
                        // The unboxing cast needs an Int32 in @Id after execution; any other type,
                        // or DBNull, throws.
                        checkTypes.Id = (int) parameter.Value;
                    }
                    
                }
            }
            // If no command was created, nothing was saved and the Id passed in is returned
            // unchanged, for example 0 for a new record.
            return checkTypes.Id;
        }

        /// <summary>
        /// Builds one model from the reader's current row, checking each column with IsDBNull first
        /// so that NULL leaves that property at the model's initial value. GetOrdinal throws
        /// IndexOutOfRangeException when a column is absent, so every result set read here must
        /// contain all the columns named below.
        /// </summary>
        private static CheckTypes Get(IDataReader reader)
        {
            CheckTypes ct = new CheckTypes();

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                // Convert is used instead of typed getters, so the column only has to be
                // convertible to Int32; a value outside Int32 range throws OverflowException.
                ct.Id = Convert.ToInt32(reader["Id"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                ct.Name = reader["Name"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("SuspenseAccount")))
            {
                ct.SuspenseAccount = reader["SuspenseAccount"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DepositAccount")))
            {
                ct.DepositAccount = reader["DepositAccount"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Description")))
            {
                ct.Description = reader["Description"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Inactive")))
            {
                // Convert.ToBoolean accepts a bit value, a number (non-zero is true) or the
                // strings "True" and "False".
                ct.Inactive = Convert.ToBoolean(reader["Inactive"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ProfitCenter")))
            {
                ct.ProfitCenter = reader["ProfitCenter"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("GeneralLedgerAccount")))
            {
                ct.GeneralLedgerAccount = reader["GeneralLedgerAccount"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IsAgent")))
            {
                ct.IsAgent = Convert.ToBoolean(reader["IsAgent"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Company")))
            {
                ct.Company = reader["Company"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ExportType")))
            {
                ct.ExportType = reader["ExportType"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IclFormatType")))
            {
                ct.IclFormatType = Convert.ToInt32(reader["IclFormatType"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DeskCode")))
            {
                ct.DeskCode = reader["DeskCode"].ToString();
            }

            //  Custom
            if (!reader.IsDBNull(reader.GetOrdinal(CustomString1ColumnName)))
            {
                // The custom columns are named through the public constants below, so other code
                // can use the same column names.
                ct.CustomString1 = reader[CustomString1ColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomString2ColumnName)))
            {
                ct.CustomString2 = reader[CustomString2ColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomString3ColumnName)))
            {
                ct.CustomString3 = reader[CustomString3ColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomString4ColumnName)))
            {
                ct.CustomString4 = reader[CustomString4ColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomAmount1ColumnName)))
            {
                ct.CustomAmount1 = Convert.ToDecimal(reader[CustomAmount1ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomAmount2ColumnName)))
            {
                ct.CustomAmount2 = Convert.ToDecimal(reader[CustomAmount2ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomBool1ColumnName)))
            {
                ct.CustomBool1 = Convert.ToBoolean(reader[CustomBool1ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomBool2ColumnName)))
            {
                ct.CustomBool2 = Convert.ToBoolean(reader[CustomBool2ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomInteger1ColumnName)))
            {
                // Read as Int64 to match the Int64 parameters Save sends for these columns.
                ct.CustomInteger1 = Convert.ToInt64(reader[CustomInteger1ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomInteger2ColumnName)))
            {
                ct.CustomInteger2 = Convert.ToInt64(reader[CustomInteger2ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomDateTime1ColumnName)))
            {
                ct.CustomDateTime1 = Convert.ToDateTime(reader[CustomDateTime1ColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(CustomDateTime2ColumnName)))
            {
                ct.CustomDateTime2 = Convert.ToDateTime(reader[CustomDateTime2ColumnName]);
            }
            
            return ct;
        }

        /// <summary>
        /// Each constant equals the matching Save parameter name without the @ sign.
        /// </summary>
        public const string CustomString1ColumnName = "CustomString1";
        public const string CustomString2ColumnName = "CustomString2";
        public const string CustomString3ColumnName = "CustomString3";
        public const string CustomString4ColumnName = "CustomString4";
        public const string CustomAmount1ColumnName = "CustomAmount1";
        public const string CustomAmount2ColumnName = "CustomAmount2";
        public const string CustomBool1ColumnName = "CustomBool1";
        public const string CustomBool2ColumnName = "CustomBool2";
        public const string CustomInteger1ColumnName  = "CustomInteger1";
        public const string CustomInteger2ColumnName  = "CustomInteger2";
        public const string CustomDateTime1ColumnName  = "CustomDateTime1";
        public const string CustomDateTime2ColumnName  = "CustomDateTime2";
	}
}
