/*
 * Loads, saves, deletes and clones cash letter record field rows by running stored procedures
 * through SqlDatabaseProvider. Each public method opens its own provider in a using block, builds
 * a stored procedure command, binds parameters and executes it. If the provider yields no command,
 * the method skips all database work and returns its empty or unchanged result. Get and
 * GetRequiredFields stream rows through the private Get(IDataReader) mapper, while GetDataset
 * fills a typed table through a data adapter instead. Save validates before touching the database
 * and copies the id back from an input/output parameter.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Holds no fields of its own; every call depends only on the ConnectionString supplied through
    /// BaseRepository.
    /// </summary>
    public class CashLetterRecordFieldRepository : BaseRepository
    {
        #region Constants 

        /// <summary>
        /// Get and GetDataset both run this same procedure, so the list and the dataset they return
        /// are built from the same rows.
        /// </summary>
        private const string GetInstanceProcedure = "spCashLetterRecordFieldGet";

        private const string SaveOrAddInstanceProcedure = "spCashLetterRecordFieldAddOrUpdate";

        private const string DeleteInstanceProcedure = "spCashLetterRecordFieldDelete";

        private const string CloneProcedure = "spCashLetterRecordFieldClone";

        private const string GetRequiredProcedure = "spCashLetterRecordFieldGetRequired";

        #endregion

        #region Constructor

        /// <summary>
        /// Passes the connection string to the base class, which every method reads back through
        /// ConnectionString.
        /// </summary>
        public CashLetterRecordFieldRepository(string connectionString) : base(connectionString)
        {
        }

        /// <summary>
        /// Leaves ConnectionString to whatever the base class's parameterless constructor sets.
        /// </summary>
        public CashLetterRecordFieldRepository()
        {
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns a list with one element per row, in reader order. The list is empty when the
        /// procedure returns no rows or no command was created.
        /// </summary>
        public List<CashLetterRecordField> Get(int cashLetterFormatId)
        {
            var cashLetterRecordFields = new List<CashLetterRecordField>();

            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);

                // A null command means nothing is run, so the caller cannot tell this case apart
                // from a format that has no fields.
                if (db.Command != null)
                {
                    db.AddParameter("@CashLetterFormatId", DbType.Int32, cashLetterFormatId, ParameterDirection.Input);

                    using (var reader = db.Command.ExecuteReader())
                    {

                        while (reader.Read())
                        {
                            cashLetterRecordFields.Add(Get(reader));
                        }
                    }
                }
            }

            return cashLetterRecordFields;
        }

        /// <summary>
        /// Same procedure and parameter as Get, but the rows go into the typed table instead of
        /// mapped objects. The table stays empty when no command was created.
        /// </summary>
        public CashLetterRecordFieldsDataset GetDataset(int cashLetterFormatId)
        {
            var cashLetterRecordFieldsDataset = new CashLetterRecordFieldsDataset(); 
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    db.AddParameter("@CashLetterFormatId", DbType.Int32, cashLetterFormatId, ParameterDirection.Input);

                    var dataAdapter = db.CreateDataAdapter();

                    dataAdapter.Fill(cashLetterRecordFieldsDataset.CashLetterRecordFieldsDataTable);
                }
            }
            return cashLetterRecordFieldsDataset; 
        }

        /// <summary>
        /// Returns the row's id after the write. Invalid input throws ArgumentException carrying
        /// the model's ErrorMessage, before any connection is opened.
        /// </summary>
        public int Save(CashLetterRecordField cashLetterRecordField)
        {
            if (!cashLetterRecordField.IsValid())
            {
                throw new ArgumentException(cashLetterRecordField.ErrorMessage);
            }

            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(SaveOrAddInstanceProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    // Bound as InputOutput so the procedure can write an id back into this
                    // parameter, which is read once the command has run.
                    db.AddParameter("@Id", DbType.Int32, cashLetterRecordField.Id, ParameterDirection.InputOutput);

                    db.AddParameter("@CashLetterFormatId", DbType.Int32, cashLetterRecordField.CashLetterFormatId, ParameterDirection.Input);
                    
                    db.AddParameter("@RecordNumber", DbType.Int32, cashLetterRecordField.RecordNumber, ParameterDirection.Input);

                    db.AddParameter("@Field", DbType.Int32, cashLetterRecordField.Field, ParameterDirection.Input);

                    // Each nullable value is left out as a parameter when it has no value, instead
                    // of being sent as NULL. The stored procedure's own default for that parameter
                    // then applies.
                    if (cashLetterRecordField.CashLetter.HasValue)
                    {
                        db.AddParameter("@CashLetter", DbType.Int32, cashLetterRecordField.CashLetter, ParameterDirection.Input);
                    }

                    if (cashLetterRecordField.Bundle.HasValue)
                    {
                        db.AddParameter("@Bundle", DbType.Int32, cashLetterRecordField.Bundle, ParameterDirection.Input);
                    }

                    if (cashLetterRecordField.Item.HasValue)
                    {
                        db.AddParameter("@Item", DbType.Int32, cashLetterRecordField.Item, ParameterDirection.Input);
                    }

                    // Value and ItemTableFieldName follow the same rule: a null string omits the
                    // parameter. An empty string is still sent.
                    if (cashLetterRecordField.Value != null)
                    {
                        db.AddParameter("@Value", DbType.String, cashLetterRecordField.Value, ParameterDirection.Input);
                    }
                    
                    // SetAll, AfterConversion and Required are plain booleans, so they are always
                    // bound.
                    db.AddParameter("@SetAll", DbType.Boolean, cashLetterRecordField.SetAll, ParameterDirection.Input);

                    db.AddParameter("@AfterConversion", DbType.Boolean, cashLetterRecordField.AfterConversion, ParameterDirection.Input);
                    
                    if (cashLetterRecordField.ItemTableFieldName != null)
                    {
                        db.AddParameter("@ItemTableFieldName", DbType.String, cashLetterRecordField.ItemTableFieldName, ParameterDirection.Input);
                    }
                    
                    db.AddParameter("@Required", DbType.Boolean, cashLetterRecordField.Required, ParameterDirection.Input);
                    
                    if (cashLetterRecordField.SizeMaximum.HasValue)
                    {
                        db.AddParameter("@SizeMaximum", DbType.Int32, cashLetterRecordField.SizeMaximum, ParameterDirection.Input);
                    }

                    if (cashLetterRecordField.JustifyRight.HasValue)
                    {
                        db.AddParameter("@JustifyRight", DbType.Boolean, cashLetterRecordField.JustifyRight, ParameterDirection.Input);
                    }

                    // Runs the write only after every parameter has been added. The output value
                    // of @Id is not available until this call returns.
                    db.Command.ExecuteNonQuery();

                    // The unboxing cast needs the procedure to leave an int in @Id; a DBNull there
                    // throws InvalidCastException. The id is written back onto the passed object,
                    // so the caller's instance is updated as well as returned.
                    var parameter = (IDataParameter)db.Command.Parameters["@Id"];
                    cashLetterRecordField.Id = (int) parameter.Value;
                }
            }
            // When no command was created, this returns the id the object already had.
            return cashLetterRecordField.Id;
        }

        /// <summary>
        /// Sends only the id; no rows or status are read back.
        /// </summary>
        public void Delete(int id)
        {
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(DeleteInstanceProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    db.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);

                    db.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// The copy is done inside the database by the clone procedure, taking the fields of the
        /// first format id and attaching them to the second. Nothing is returned or read back.
        /// </summary>
        public void CreateNewInDatabaseFrom(int cashLetterFormatIdFrom, int cashLetterFormatIdTo)
        {
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(CloneProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    db.AddParameter("@CashLetterFormatIdFrom", DbType.Int32, cashLetterFormatIdFrom, ParameterDirection.Input);

                    db.AddParameter("@CashLetterFormatIdTo", DbType.Int32, cashLetterFormatIdTo, ParameterDirection.Input);

                    db.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Same shape as Get, but runs the procedure for required fields. Its result set must carry
        /// every column the row mapper reads.
        /// </summary>
        public List<CashLetterRecordField> GetRequiredFields(int cashLetterFormatId)
        {
            var cashLetterRecordFields = new List<CashLetterRecordField>();

            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetRequiredProcedure, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    db.AddParameter("@CashLetterFormatId", DbType.Int32, cashLetterFormatId, ParameterDirection.Input);

                    using (var reader = db.Command.ExecuteReader())
                    {

                        while (reader.Read())
                        {
                            cashLetterRecordFields.Add(Get(reader));
                        }
                    }
                }
            }

            return cashLetterRecordFields;
        }

        /// <summary>
        /// Maps the current reader row to a new object. GetOrdinal throws IndexOutOfRangeException
        /// if any of the fourteen named columns is absent, so every procedure feeding this mapper
        /// must return all of them. A column holding DBNull leaves that property at its default.
        /// </summary>
        private static CashLetterRecordField Get(IDataReader reader)
        {
            var cashLetterRecordField = new CashLetterRecordField();

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                // Convert.ToInt32 accepts any numeric column type, so a bigint holding 42 becomes
                // 42. A value beyond the int range throws OverflowException.
                cashLetterRecordField.Id = Convert.ToInt32(reader["Id"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CashLetterFormatId")))
            {
                cashLetterRecordField.CashLetterFormatId = Convert.ToInt32(reader["CashLetterFormatId"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("RecordNumber")))
            {
                cashLetterRecordField.RecordNumber = Convert.ToInt32(reader["RecordNumber"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Field")))
            {
                cashLetterRecordField.Field = Convert.ToInt32(reader["Field"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CashLetter")))
            {
                cashLetterRecordField.CashLetter = Convert.ToInt32(reader["CashLetter"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Bundle")))
            {
                cashLetterRecordField.Bundle = Convert.ToInt32(reader["Bundle"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Item")))
            {
                cashLetterRecordField.Item = Convert.ToInt32(reader["Item"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Value")))
            {
                // ToString keeps the stored text as it is. The DBNull check above keeps Value null
                // rather than empty when the column is NULL.
                cashLetterRecordField.Value = reader["Value"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("SetAll")))
            {
                // Convert.ToBoolean maps a SQL bit column to true or false. A numeric column also
                // works, with 0 giving false and any other number giving true.
                cashLetterRecordField.SetAll = Convert.ToBoolean(reader["SetAll"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("AfterConversion")))
            {
                cashLetterRecordField.AfterConversion = Convert.ToBoolean(reader["AfterConversion"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ItemTableFieldName")))
            {
                cashLetterRecordField.ItemTableFieldName = reader["ItemTableFieldName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Required")))
            {
                cashLetterRecordField.Required = Convert.ToBoolean(reader["Required"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("SizeMaximum")))
            {
                // Only set when the column has a value, so a NULL SizeMaximum stays without a
                // value. Save then omits the parameter again on the next write.
                cashLetterRecordField.SizeMaximum = Convert.ToInt32(reader["SizeMaximum"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("JustifyRight")))
            {
                cashLetterRecordField.JustifyRight = Convert.ToBoolean(reader["JustifyRight"]);
            }

            return cashLetterRecordField;
        }

        #endregion
    }
}
