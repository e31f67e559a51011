/*
 * Reads, saves, deletes and recalculates transaction records by calling stored procedures through
 * SqlDatabaseProvider, with a fresh provider opened and disposed inside each database-calling
 * method. Lookups by id or batch id lists pass the ids as one structured table parameter of type
 * BigIntegerTableType, and the single-id overloads wrap their id in a one-element list and
 * delegate to the list versions. Transaction rows from every read path are mapped by the static
 * Get(IDataReader), which skips SQL NULL columns so unset fields keep the defaults of a new
 * Transaction; summary rows are mapped the same way by GetCounts(IDataReader). Save and Delete
 * learn their results from output parameters read after ExecuteNonQuery. When CreateCommand leaves
 * Command null, each method skips the database work and returns its empty list, zero counts or
 * unchanged id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Procedure names come from the private constants at the end of the class, and every call
    /// connects with the ConnectionString inherited from BaseRepository.
    /// </summary>
    public class TransactionRepository : BaseRepository
    {
        public TransactionRepository(string connectionString) : base(connectionString)
        { }

        /// <summary>
        /// Leaves ConnectionString to whatever the parameterless base constructor provides.
        /// </summary>
        public TransactionRepository()
        { }
        /// <summary>
        /// Delegates to the list overload; FirstOrDefault yields null when no row matches the id.
        /// </summary>
        public Transaction Get(long id)
        {
            var idList = new List<long> {id};
            return this.Get(idList).FirstOrDefault();
        }

        /// <summary>
        /// Results come back in the order the procedure returns rows, not the order of idList, and
        /// ids with no matching row are simply absent from the list.
        /// </summary>
        public List<Transaction> Get(List<long> idList)
        {
            var models = new List<Transaction>();
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                // Sending the ids as a table-valued parameter lets one round trip serve any number
                // of ids.
                var idParam = new BigIntegerTableType(idList);
                sql.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@idList", SqlDbType.Structured, idParam.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    using (var r = sql.Command.ExecuteReader())
                    {
                        while (r.Read())
                        {
                            models.Add(Get(r));
                        }
                    }
                }
            }

            return models;
        }

        /// <summary>
        /// Builds an optional-filter query, maps each row with the shared reader plus the extra
        /// summary columns, and reports the procedure's TotalRows value through totalRows, which
        /// stays 0 when no rows come back.
        /// </summary>
        public List<Transaction> GetByCriteria(TransactionCriteria criteria, out int totalRows)
        {
            var modelList = new List<Transaction>();
            totalRows = 0;
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                sql.CreateCommand(GetByCriteriaProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    // A parameter is added only when its filter has a value, so unset filters are
                    // left out of the call entirely rather than sent as null.
                    if (criteria.BatchId != null)
                    {
                        sql.AddParameter("@BatchId", DbType.Int64, criteria.BatchId, ParameterDirection.Input);
                    }
                    // An empty or whitespace-only name counts as no name filter.
                    if (!string.IsNullOrWhiteSpace(criteria.TransactionName))
                    {
                        sql.AddParameter("@TransactionName", DbType.String, criteria.TransactionName, ParameterDirection.Input);
                    }

                    if (criteria.TransactionStatus != null)
                    {
                        sql.AddParameter("@Status", DbType.Int32, criteria.TransactionStatus, ParameterDirection.Input);
                    }

                    // StartRow and MaxRows are passed through untouched; the repository does no
                    // paging of its own.
                    if (criteria.StartRow != null)
                    {
                        sql.AddParameter("@StartRow", DbType.Int32, criteria.StartRow, ParameterDirection.Input);
                    }

                    if (criteria.MaxRows != null)
                    {
                        sql.AddParameter("@MaxRows", DbType.Int32, criteria.MaxRows, ParameterDirection.Input);
                    }

                    using (var r = sql.Command.ExecuteReader())
                    {
                        while (r.Read())
                        {
                            // Read individual transaction data.
                            var model = Get(r);
                            // These columns are only read on this path, so they are filled here
                            // rather than in the shared Get(IDataReader); Convert.ToInt32 and
                            // Convert.ToDecimal throw on a DBNull value, so the procedure must
                            // return non-null values here.
                            model.ItemCount = Convert.ToInt32(r["ItemCount"]);
                            model.CheckItemCount = Convert.ToInt32(r["CheckItemCount"]);
                            model.CheckItemAmount = Convert.ToDecimal(r["CheckItemAmount"]);
                            if (r["NotesPreview"] != null)
                            {
                                model.NotesPreview = Convert.ToString(r["NotesPreview"]);
                            }

                            modelList.Add(model);

                            // TotalRows is taken from the first row and then kept; for rows
                            // carrying TotalRows 57, 57, 57 the value is set to 57 on the first
                            // row and later rows are not read for it, though a first-row value of
                            // 0 makes the next row be checked again.
                            if (totalRows == 0)
                            {
                                totalRows = Convert.ToInt32(r["TotalRows"]);
                            }
                        }
                    }
                }
            }

            return modelList;
        }

        /// <summary>
        /// Returns the transactions of all listed batches from a single call, sending the batch ids
        /// as one table parameter.
        /// </summary>
        public List<Transaction> GetByBatch(List<long> batchIdList)
        {
            var modelList = new List<Transaction>();
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                var idParam = new BigIntegerTableType(batchIdList);
                sql.CreateCommand(GetByBatchProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@batchIdList", SqlDbType.Structured, idParam.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    using (var r = sql.Command.ExecuteReader())
                    {
                        while (r.Read())
                        {
                            var model = Get(r);
                            modelList.Add(model);
                        }
                    }
                }
            }

            return modelList;
        }

        /// <summary>
        /// Wraps one batch id in a list so the same procedure call handles both cases.
        /// </summary>
        public List<Transaction> GetByBatch(long batchId)
        {
            var idList = new List<long> {batchId};
            return GetByBatch(idList);
        }

        /// <summary>
        /// Only the first row is read, so the list holds at most one transaction even if several
        /// rows match the filename, and it is empty when none do.
        /// </summary>
        public List<Transaction> GetByFilename(string filename)
        {
            var modelList = new List<Transaction>();
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                sql.CreateCommand(GetByNameProcedure, CommandType.StoredProcedure);

                if (sql.Command != null)
                {
                    // The filename is sent as DbType.AnsiString, a non-Unicode string, unlike the
                    // Unicode @Name and @Filename parameters used by Save.
                    sql.AddParameter("@filename", DbType.AnsiString, filename, ParameterDirection.Input);
                    using (var r = sql.Command.ExecuteReader())
                    {
                        if (r.Read())
                        {
                            var model = Get(r);
                            modelList.Add(model);
                        }
                    }
                }
            }

            return modelList;
        }

        /// <summary>
        /// Inserts or updates one transaction: a non-positive Id marks an insert, a blank name on
        /// an insert is generated from displayTimeZone, validation runs before any database work,
        /// and the Id and SortOrder the procedure writes back are copied onto the passed object,
        /// which is modified in place.
        /// </summary>
        public long Save(Transaction transaction, TimeZoneInfo displayTimeZone)
        {
            if (transaction == null)
            {
                throw new ArgumentNullException(nameof(transaction), 
                    "The transaction data must be specified; cannot save empty transaction to the database.");
            }

            // Zero or negative ids mean the row does not yet exist in the database.
            var isNewTransaction = transaction.Id <= 0;
            if (isNewTransaction && string.IsNullOrWhiteSpace(transaction.Name))
            {
                transaction.Name = Transaction.CreateName(displayTimeZone);
            }

            // Validation runs after the generated name is assigned, so it checks the name that
            // will be stored; failure throws a plain Exception carrying the model's ErrorMessage.
            if (!transaction.IsValid())
            {
                throw new Exception($"Cannot {(isNewTransaction ? "add" : "save")} transaction to the database.  Error: " +
                                    $"{transaction.ErrorMessage}");
            }

            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                sql.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    // Sent as InputOutput so an update passes the existing id and an insert can
                    // receive the new id from the procedure.
                    sql.AddParameter("@Id", DbType.Int64, transaction.Id,
                        ParameterDirection.InputOutput);
                    // Zero or negative batch and section ids are omitted from the call rather than
                    // sent as values.
                    if (transaction.BatchId > 0)
                    {
                        sql.AddParameter("@BatchId", DbType.Int64, transaction.BatchId, ParameterDirection.Input);
                    }

                    if (transaction.SectionId > 0)
                    {
                        sql.AddParameter("@SectionId", DbType.Int64, transaction.SectionId,
                            ParameterDirection.Input);
                    }

                    if (!string.IsNullOrWhiteSpace(transaction.Name))
                    {
                        sql.AddParameter("@Name", DbType.String, transaction.Name, ParameterDirection.Input);
                    }

                    if (!string.IsNullOrWhiteSpace(transaction.Filename))
                    {
                        sql.AddParameter("@Filename", DbType.String, transaction.Filename, ParameterDirection.Input);
                    }

                    // Status is only sent when it has a value; a null status leaves the parameter
                    // out.
                    if (transaction.Status != null)
                    {
                        sql.AddParameter("@Status", DbType.Int32, transaction.Status, ParameterDirection.Input);
                    }

                    // SortOrder is InputOutput and read back after every save, new or existing, so
                    // the value on the object afterwards is whatever the procedure returned.
                    sql.AddParameter("@SortOrder", DbType.Int32, transaction.SortOrder, ParameterDirection.InputOutput);

                    sql.Command.ExecuteNonQuery();

                    // Only inserts overwrite Id; an update keeps the id it was called with.
                    if (isNewTransaction)
                    {
                        var p = (IDataParameter) sql.Command.Parameters["@Id"];
                        transaction.Id = (long) p.Value;
                    }

                    var sqlParam = (IDataParameter) sql.Command.Parameters["@SortOrder"];
                    transaction.SortOrder = (int) sqlParam.Value;
                }
            }

            return transaction.Id;
        }

        /// <summary>
        /// Returns true when the procedure reports at least one transaction deleted, so an id with
        /// no matching row gives false.
        /// </summary>
        public bool Delete(long transactionId, int userId)
        {
            var result = false;
            var idList = new List<long> { transactionId };
            if (Delete(idList, userId).TransactionCount > 0)
            {
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Projects the transactions to their ids and delegates; a null list makes Select throw
        /// ArgumentNullException.
        /// </summary>
        public EntityCounts Delete(List<Transaction> transactionsToDelete, int userId)
        {
            var idList = transactionsToDelete.Select(x => x.Id).ToList();
            return Delete(idList, userId);
        }

        /// <summary>
        /// Deletes all listed transactions in one call, tagging the audit record with
        /// AuditType.Delete and userId, and returns the transaction and item counts the procedure
        /// reports through output parameters.
        /// </summary>
        public EntityCounts Delete(List<long> transactionIdList, int userId)
        {
            var deletedCounts = new EntityCounts();
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                var idParam = new BigIntegerTableType(transactionIdList);
                sql.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@transactionList", SqlDbType.Structured, idParam.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    sql.AddParameter("@auditType", DbType.Int32, AuditType.Delete, ParameterDirection.Input);
                    sql.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
                    // For Output parameters the starting values from the new EntityCounts are not
                    // sent; only the values written by the procedure matter.
                    sql.AddParameter("@transactionsDeleted", DbType.Int32, deletedCounts.TransactionCount, ParameterDirection.Output);
                    sql.AddParameter("@itemsDeleted", DbType.Int32, deletedCounts.ItemCount, ParameterDirection.Output);
                    sql.Command.ExecuteNonQuery();

                    // The output values are unboxed directly as int, so the procedure must assign
                    // both of them.
                    var txParam = (IDataParameter)sql.Command.Parameters["@transactionsDeleted"];
                    deletedCounts.TransactionCount = (int)txParam.Value;
                    var itemParam = (IDataParameter)sql.Command.Parameters["@itemsDeleted"];
                    deletedCounts.ItemCount = (int)itemParam.Value;
                }
            }

            return deletedCounts;
        }

        /// <summary>
        /// Returns one summary row per transaction the procedure reports for the given ids, mapped
        /// by GetCounts(IDataReader).
        /// </summary>
        public List<TransactionCounts> GetCounts(List<long> idList)
        {
            var models = new List<TransactionCounts>();
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                var idParam = new BigIntegerTableType(idList);
                sql.CreateCommand(GetCountsProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@idList", SqlDbType.Structured, idParam.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    using (var r = sql.Command.ExecuteReader())
                    {
                        while (r.Read())
                        {
                            models.Add(GetCounts(r));
                        }
                    }
                }
            }

            return models;
        }

        /// <summary>
        /// Sets the status of the batch's transactions in one call; the enum value is passed as its
        /// Int32 value.
        /// </summary>
        public void UpdateStatusByBatch(long batchId, TransactionStatus transactionStatus)
        {
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                sql.CreateCommand(UpdateStatusByBatchProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@batchId", DbType.Int64, batchId, ParameterDirection.Input);
                    sql.AddParameter("@status", DbType.Int32, transactionStatus, ParameterDirection.Input);
                    sql.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Asks the procedure to recompute one transaction's status; nothing comes back, so callers
        /// must reload the transaction with Get to see the result.
        /// </summary>
        public void CalculateStatus(long transactionId)
        {
            using (var sql = new SqlDatabaseProvider(ConnectionString))
            {
                sql.CreateCommand(CalculateStatusByTransactionProcedure, CommandType.StoredProcedure);
                if (sql.Command != null)
                {
                    sql.AddParameter("@transactionId", DbType.Int64, transactionId, ParameterDirection.Input);
                    sql.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Shared by every transaction query; each named column must be present in the result set
        /// because GetOrdinal is called for it, and a NULL column leaves that property at its
        /// default.
        /// </summary>
        static Transaction Get(IDataReader reader)
        {
            var result = new Transaction();
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                result.Name = reader["Name"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                result.Id = Convert.ToInt64(reader["Id"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("BatchId")))
            {
                result.BatchId = Convert.ToInt64(reader["BatchId"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("SectionId")))
            {
                result.SectionId = Convert.ToInt64(reader["SectionId"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Filename")))
            {
                result.Filename = reader["Filename"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Status")))
            {
                result.Status = Convert.ToInt32(reader["Status"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("SortOrder")))
            {
                result.SortOrder = Convert.ToInt32(reader["SortOrder"]);
            }

            return result;
        }

        /// <summary>
        /// Maps a summary row the same way; note the NonCheckCount column feeds the
        /// NonCheckItemCount property.
        /// </summary>
        static TransactionCounts GetCounts(IDataReader reader)
        {
            var result = new TransactionCounts();
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                result.TransactionId = Convert.ToInt64(reader["Id"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ItemCount")))
            {
                result.ItemCount = Convert.ToInt32(reader["ItemCount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ItemAmount")))
            {
                result.ItemAmount = Convert.ToDecimal(reader["ItemAmount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemCount")))
            {
                result.CheckItemCount = Convert.ToInt32(reader["CheckItemCount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemAmount")))
            {
                result.CheckItemAmount = Convert.ToDecimal(reader["CheckItemAmount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CouponCount")))
            {
                result.CouponCount = Convert.ToInt32(reader["CouponCount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CouponAmount")))
            {
                result.CouponAmount = Convert.ToDecimal(reader["CouponAmount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("NonCheckCount")))
            {
                result.NonCheckItemCount = Convert.ToInt32(reader["NonCheckCount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("EnvelopeCount")))
            {
                result.EnvelopeCount = Convert.ToInt32(reader["EnvelopeCount"]);
            }

            return result;
        }

        #region Private Constants

        /// <summary>
        /// Stored procedure names used by the methods above; renaming a procedure in the database
        /// requires changing its constant here.
        /// </summary>
        const string GetProcedure = "spTransactionGetById";
        const string GetByBatchProcedure = "spTransactionGetByBatch";
        const string GetByCriteriaProcedure = "spTransactionGetByCriteria";
        const string GetByNameProcedure = "spTransactionGetByFilename";
        const string SaveOrAddProcedure = "spTransactionAddOrUpdate";
        const string DeleteProcedure = "spTransactionDelete";
        const string GetCountsProcedure = "spTransactionCalc";
        const string UpdateStatusByBatchProcedure = "spTransactionUpdateStatusByBatch";
        const string CalculateStatusByTransactionProcedure = "spTransactionCalcStatus";
        #endregion
    }
}
