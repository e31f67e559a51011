/*
 * Reads and writes accounting rows tied to items through SQL Server stored procedures, and maps
 * each result row into an ItemAccounting object. Every public query opens its own
 * SqlDatabaseProvider, builds a stored-procedure command, and binds parameters. It then streams
 * rows through the private static Get(IDataReader) mapper, so every procedure that returns rows
 * feeds the same column contract. Batch operations pass id lists as a structured
 * BigIntegerTableType table parameter, and the mark and delete calls read back an output count.
 * When no command can be created, each method returns its starting value (null, an empty
 * collection, 0 or the current Id) without reaching the database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence
{
    public class ItemAccountingRepository : BaseRepository
    {
        /// <summary>
        /// Names of the stored procedures this repository calls; each constant is used by exactly
        /// one method, and renaming a procedure in the database requires changing the matching
        /// string here.
        /// </summary>
        private const string GetByIdProcedure = "spItemAccountingGetById";
        private const string GetByItemProcedure = "spItemAccountingGetByItemId";
        private const string SaveOrAddProcedure = "spItemAccountingAddOrUpdate";
        private const string DeleteProcedure = "spItemAccountingDelete";
        private const string GetForExportProcedure = "spItemAccountingExport";
        private const string GetAlreadyExportedProcedure = "spItemAccountingRegenerateExport";
        private const string MarkPostingDateProcedure = "spItemAccountingMarkPostingDate";
        private const string MarkExportedDateProcedure = "spItemAccountingMarkExportDate";
        private const string GetCashEquivalentsProcedure = "spItemAccountingGetCashEquivalents";
        private const string GetByTransactionProcedure = "spItemAccountingGetByTransaction";
        private const string GetTransactionDetailExportProcedure = "spItemAccountingGetTransactionExports";
        private const string GetTransactionDetailExportByBatchProcedure = "spItemAccountingGetTransactionExportsByBatch";
        private const string GetTransactionDetailExportByItemProcedure = "spItemAccountingGetTransactionExportsByItem";
        private const string GetPolicyAccountsConcatenatedByItemProcedure = "spItemAccountingGetPolicyAccountsConcatByItem";
        /// <summary>
        /// Parameter name used only by GetPolicyAccountsConcatenatedByItem; the other table-valued
        /// calls spell their parameter names inline.
        /// </summary>
        private const string ItemIdListParameterName = "@itemIdList";

        #region Custom Field Column Constants
        /// <summary>
        /// Column names for the optional custom fields. Get(IDataReader) checks for each of these
        /// with HasColumn before reading it, so a procedure may omit any of them and the property
        /// simply keeps its default.
        /// </summary>
        public const string CustomString1ColumnName = "CustomString1";
        public const string CustomString2ColumnName = "CustomString2";
        public const string CustomString3ColumnName = "CustomString3";
        public const string CustomString4ColumnName = "CustomString4";
        public const string CustomAmount1ColumnName = "CustomAmount1";
        public const string CustomAmount2ColumnName = "CustomAmount2";
        public const string CustomBool1ColumnName = "CustomBool1";
        public const string CustomBool2ColumnName = "CustomBool2";
        public const string CustomInteger1ColumnName = "CustomInteger1";
        public const string CustomInteger2ColumnName = "CustomInteger2";
        public const string CustomDateTime1ColumnName = "CustomDateTime1";
        public const string CustomDateTime2ColumnName = "CustomDateTime2";
        #endregion Custom Field Column Constants
        
        public ItemAccountingRepository(string connectionString) : base(connectionString) { }

        public ItemAccountingRepository() : base() { }

        /// <summary>
        /// Looks up one accounting row by its primary key and maps only the first row returned;
        /// returns null when the procedure returns no rows or the command could not be created.
        /// </summary>
        public ItemAccounting Get(long id)
        {
            var result = (ItemAccounting) null;
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetByIdProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) if (reader.Read()) result = Get(reader);
            }
            return result;
        }

        /// <summary>
        /// Returns every accounting row for an item, in the order the procedure returns them; an
        /// item with no rows yields an empty list, never null.
        /// </summary>
        public List<ItemAccounting> GetByItem(long itemId)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetByItemProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@ItemId", DbType.Int64, itemId, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Saves each entry in turn and writes the returned key back onto it, so new entries carry
        /// their database ids afterwards. Each save uses its own connection with no shared
        /// transaction, so a failure part-way leaves earlier entries saved. A null list throws when
        /// enumerated.
        /// </summary>
        public void Save(List<ItemAccounting> itemAccountingList)
        {
            foreach (var item in itemAccountingList)
            {
                item.Id = Save(item);
            }
        }

        /// <summary>
        /// Inserts or updates one row through a single add-or-update procedure, where an Id of zero
        /// or less means insert. Null input and input that fails IsValid() both throw before any
        /// database work.
        /// </summary>
        public long Save(ItemAccounting itemAccounting)
        {
            if (itemAccounting == null)
                throw new ArgumentNullException(nameof(itemAccounting), @"The item accounting data must be specified and cannot be null.");
            // Captured before the call because @Id is InputOutput and its value changes once the
            // procedure runs; this flag decides whether the output is read back below.
            var creatingNew = itemAccounting.Id <= 0;
            if (!itemAccounting.IsValid())
                throw new ArgumentNullException(itemAccounting.ErrorMessage);
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return itemAccounting.Id;
                // InputOutput lets the procedure return the new key for an insert; for an update
                // the current Id is passed through as the row to change.
                adapter.AddParameter("@Id", DbType.Int64, itemAccounting.Id, ParameterDirection.InputOutput);
                adapter.AddParameter("@ItemId", DbType.Int64, itemAccounting.ItemId, ParameterDirection.Input);
                adapter.AddParameter("@CheckTypeId", DbType.Int32, itemAccounting.CheckTypeId, ParameterDirection.Input);
                adapter.AddParameter("@PolicyAccount", DbType.String, itemAccounting.PolicyAccount, ParameterDirection.Input);
                adapter.AddParameter("@SuspenseAccount", DbType.String, itemAccounting.SuspenseAccount, ParameterDirection.Input);
                adapter.AddParameter("@Company", DbType.String, itemAccounting.Company, ParameterDirection.Input);
                adapter.AddParameter("@DeskCode", DbType.String, itemAccounting.DeskCode, ParameterDirection.Input);
                adapter.AddParameter("@PolicyHolderName", DbType.String, itemAccounting.PolicyHolderName, ParameterDirection.Input);
                adapter.AddParameter("@Amount", DbType.Decimal, itemAccounting.Amount, ParameterDirection.Input);
                adapter.AddParameter("@ProfitCenter", DbType.String, itemAccounting.ProfitCenter, ParameterDirection.Input);
                adapter.AddParameter("@PostAccounting", DbType.Boolean, itemAccounting.PostAccounting, ParameterDirection.Input);
                adapter.AddParameter("@PostAccountingDate", DbType.DateTime, itemAccounting.PostAccountingDate, ParameterDirection.Input);
                adapter.AddParameter("@PostPremium", DbType.Boolean, itemAccounting.PostPremium, ParameterDirection.Input);
                adapter.AddParameter("@PostPremiumDate", DbType.DateTime, itemAccounting.PostPremiumDate, ParameterDirection.Input);
                adapter.AddParameter("@LoanPaymentAmount", DbType.Decimal, itemAccounting.LoanPaymentAmount, ParameterDirection.Input);
                // The lowercase parameter names for export fields must match the procedure's
                // declared names exactly, so keep their spelling when editing.
                adapter.AddParameter("@exportNameId", DbType.Int32, itemAccounting.ExportNameId, ParameterDirection.Input);
                adapter.AddParameter("@exportDate", DbType.DateTime, itemAccounting.ExportDate, ParameterDirection.Input);
                adapter.AddParameter("@CustomString1", DbType.String, itemAccounting.CustomString1, ParameterDirection.Input);
                adapter.AddParameter("@CustomString2", DbType.String, itemAccounting.CustomString2, ParameterDirection.Input);
                adapter.AddParameter("@CustomString3", DbType.String, itemAccounting.CustomString3, ParameterDirection.Input);
                adapter.AddParameter("@CustomString4", DbType.String, itemAccounting.CustomString4, ParameterDirection.Input);
                adapter.AddParameter("@CustomAmount1", DbType.Decimal, itemAccounting.CustomAmount1, ParameterDirection.Input);
                adapter.AddParameter("@CustomAmount2", DbType.Decimal, itemAccounting.CustomAmount2, ParameterDirection.Input);
                adapter.AddParameter("@CustomBool1", DbType.Boolean, itemAccounting.CustomBool1, ParameterDirection.Input);
                adapter.AddParameter("@CustomBool2", DbType.Boolean, itemAccounting.CustomBool2, ParameterDirection.Input);
                adapter.AddParameter("@CustomInteger1", DbType.Int64, itemAccounting.CustomInteger1, ParameterDirection.Input);
                adapter.AddParameter("@CustomInteger2", DbType.Int64, itemAccounting.CustomInteger2, ParameterDirection.Input);
                adapter.AddParameter("@CustomDateTime1", DbType.DateTime, itemAccounting.CustomDateTime1, ParameterDirection.Input);
                adapter.AddParameter("@CustomDateTime2", DbType.DateTime, itemAccounting.CustomDateTime2, ParameterDirection.Input);
                adapter.Command.ExecuteNonQuery();
                // Only inserts copy the generated key back. For example, an entity with Id 0 gets
                // its Id set to whatever value the procedure writes into @Id, such as 57, while an
                // entity saved with Id 42 keeps 42 and the output is ignored.
                if (creatingNew)
                {
                    var idParam = (IDbDataParameter)adapter.Command.Parameters["@Id"];
                    itemAccounting.Id = (long)idParam.Value;
                }
            }
            return itemAccounting.Id;
        }
        
        /// <summary>
        /// Deletes a single accounting row by its own key; userId is forwarded to the procedure
        /// with the request. Returns the count reported by the procedure.
        /// </summary>
        public int Delete(long id, int userId)
        {
            return Delete(id, null, userId);
        }
        
        /// <summary>
        /// Deletes all accounting rows for one item, using the same procedure as Delete but keyed
        /// by item id.
        /// </summary>
        public int DeleteByItemId(long itemId, int userId)
        {
            return Delete(null, itemId, userId);
        }

        /// <summary>
        /// Returns rows ready to be posted for a batch-approved date. The arguments arrive in the
        /// opposite order from GetForPosting and are swapped here, so callers use this signature.
        /// </summary>
        public List<ItemAccounting> GetForExport(bool isPremiumPosting, DateTime batchApprovedDate)
        {
            return GetForPosting(batchApprovedDate, isPremiumPosting);
        }

        /// <summary>
        /// Returns rows already posted on the given date so their export can be produced again;
        /// this is a thin wrapper over GetAlreadyPosted.
        /// </summary>
        public List<ItemAccounting> GetForRegenerateExport(DateTime postingDate, bool isPremiumPosting)
        {
            return GetAlreadyPosted(postingDate, isPremiumPosting);
        }
        
        /// <summary>
        /// Stamps the posting date on the given rows in one call by sending their ids as a table,
        /// and returns the number of rows the procedure reports as updated. isPremiumPosting tells
        /// the procedure which kind of posting is being recorded. A null list throws at Select, and
        /// an empty list sends an empty table.
        /// </summary>
        public int MarkPostingDate(List<ItemAccounting> itemsToPost, bool isPremiumPosting = false)
        {
            var itemIdList = itemsToPost.Select(x => x.Id).ToList();
            var result = 0;
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                var idTable = new BigIntegerTableType(itemIdList);
                adapter.CreateCommand(MarkPostingDateProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@itemAccountingIdList", SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                adapter.AddParameter("@isPremiumPosting", DbType.Boolean, isPremiumPosting, ParameterDirection.Input);
                // Output parameter; the initial 0 carries no meaning, and the count is read back
                // after ExecuteNonQuery.
                adapter.AddParameter("@itemsUpdated", DbType.Int32, result, ParameterDirection.Output);
                adapter.Command.ExecuteNonQuery();
                // The cast assumes the procedure always sets @itemsUpdated to an integer; a DBNull
                // value would throw here.
                result = (int)((IDbDataParameter)adapter.Command.Parameters["@itemsUpdated"]).Value;
            }
            return result;
        }

        /// <summary>
        /// Same pattern as MarkPostingDate but records the export date instead, with no premium
        /// flag; returns the updated count from the procedure.
        /// </summary>
        public int MarkExportDate(List<ItemAccounting> itemsToMarkExported)
        {
            var itemIdList = itemsToMarkExported.Select(x => x.Id).ToList();
            int result = 0;
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                var idTable = new BigIntegerTableType(itemIdList);
                adapter.CreateCommand(MarkExportedDateProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@itemAccountingIdList", SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                adapter.AddParameter("@itemsUpdated", DbType.Int32, result, ParameterDirection.Output);
                adapter.Command.ExecuteNonQuery();
                result = (int)((IDbDataParameter)adapter.Command.Parameters["@itemsUpdated"]).Value;
            }
            return result;
        }
        
        /// <summary>
        /// Returns rows the cash-equivalents procedure selects for the batch-approved date, mapped
        /// through the shared reader mapper, which also picks up the optional CashEquivalentType
        /// column when present.
        /// </summary>
        public List<ItemAccounting> GetCashEquivalents(DateTime batchApprovedDate)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetCashEquivalentsProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@batchApprovedDate", DbType.DateTime, batchApprovedDate, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Fetches accounting rows for many transactions in one round trip by passing the ids as a
        /// structured table; the table is built before the connection is opened.
        /// </summary>
        public List<ItemAccounting> GetForTransactions(List<long> transactionIdList)
        {
            var result = new List<ItemAccounting>();
            var idTable = new BigIntegerTableType(transactionIdList);
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetByTransactionProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@transactionIdList", SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Overload keyed by the batch-approved date; it calls a different procedure from the
        /// batch-id overload below.
        /// </summary>
        public List<ItemAccounting> GetForTransactionDetailExportsByBatch(DateTime batchApprovedDate)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetTransactionDetailExportProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@batchApprovedDate", DbType.DateTime, batchApprovedDate, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }
        
        /// <summary>
        /// Overload keyed by a specific batch id rather than a date.
        /// </summary>
        public List<ItemAccounting> GetForTransactionDetailExportsByBatch(long batchId)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetTransactionDetailExportByBatchProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@batchId", DbType.Int64, batchId, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Returns transaction-detail export rows for one item, optionally dropping rows that
        /// already have an export date. Filtering happens here in memory after mapping, not in the
        /// procedure.
        /// </summary>
        public List<ItemAccounting> GetForTransactionDetailExportsByItem(long itemId, bool excludeIfAlreadyExported = true)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetTransactionDetailExportByItemProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@itemId", DbType.Int64, itemId, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read())
                {
                    var item = Get(reader);
                    // Keeps a row when filtering is off, or when filtering is on and the row has
                    // no ExportDate. For example, with the default true a row exported yesterday
                    // is skipped and an unexported row is kept; with false both are kept.
                    if (excludeIfAlreadyExported && !item.ExportDate.HasValue || !excludeIfAlreadyExported)
                        result.Add(item);
                }
            }
            return result;
        }

        /// <summary>
        /// Answers whether any accounting row of the item is assigned to an export but not yet
        /// exported. Rows with no ExportNameId never count. For example, rows (ExportNameId 3, no
        /// ExportDate) and (no ExportNameId) give true, while (ExportNameId 3, ExportDate set)
        /// alone gives false. The loop does not stop early, but once true the result cannot return
        /// to false.
        /// </summary>
        public bool NeedsExport(long itemId)
        {
            var result = false;
            var items = GetByItem(itemId);
            if (items == null || items.Count < 1) return result;
            foreach (var item in items)
            {
                if (!item.ExportNameId.HasValue) continue;
                if (!item.ExportDate.HasValue) result = true;
            }
            return result;
        }

        /// <summary>
        /// Builds a map from item id to the PolicyAccount value the procedure returns for it. An
        /// empty input list returns an empty map without a database call, and a null list throws on
        /// Count.
        /// </summary>
        public Dictionary<long, string> GetPolicyAccountsConcatenatedByItem(List<long> itemIdList)
        {
            var output = new Dictionary<long, string>();
            if (itemIdList.Count <= 0) return output;
            var idTable = new BigIntegerTableType(itemIdList);
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetPolicyAccountsConcatenatedByItemProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return output;
                adapter.AddParameter(ItemIdListParameterName, SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader())
                {
                    // These carry across rows, so when a row's ItemId or PolicyAccount is null the
                    // previous row's value is reused; before the first non-null read they are -1
                    // and empty.
                    var itemId = -1L;
                    var policyAccounts = string.Empty;
                    while (reader.Read())
                    {
                        if (!reader.IsDBNull(reader.GetOrdinal("ItemId"))) { itemId = Convert.ToInt64(reader["ItemId"]); }
                        if (!reader.IsDBNull(reader.GetOrdinal("PolicyAccount"))) { policyAccounts = reader["PolicyAccount"].ToString(); }
                        // Only the first row seen for an item id is kept; later rows with the same
                        // id are ignored rather than overwriting or throwing as Dictionary.Add
                        // would on a duplicate.
                        if (!output.ContainsKey(itemId)) output.Add(itemId, policyAccounts);
                    }
                }
            }
            return output;
        }
        
        /// <summary>
        /// Copies defaults from a check type onto an accounting entry in memory only; nothing is
        /// saved. CheckTypeId is always replaced, while the suspense account, company, desk code
        /// and profit center are replaced only when the check type's value is not blank, so
        /// existing values survive blank ones. A null argument makes this a no-op.
        /// </summary>
        public void SetCheckTypeFields(ItemAccounting itemAccounting, CheckTypes checkType)
        {
            if (itemAccounting == null || checkType == null) return;
            itemAccounting.CheckTypeId = checkType.Id;
            if (!String.IsNullOrWhiteSpace(checkType.SuspenseAccount)) itemAccounting.SuspenseAccount = checkType.SuspenseAccount;
            if (!String.IsNullOrWhiteSpace(checkType.Company)) itemAccounting.Company = checkType.Company;
            if (!String.IsNullOrWhiteSpace(checkType.DeskCode)) itemAccounting.DeskCode = checkType.DeskCode;
            if (!String.IsNullOrWhiteSpace(checkType.ProfitCenter)) itemAccounting.ProfitCenter = checkType.ProfitCenter;
        }
        
        private int Delete(long? id, long? itemId, int userId)
        {
            var result = 0;
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                if (id != null)
                    adapter.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                else if (itemId != null) 
                    adapter.AddParameter("@itemId", DbType.Int64, itemId, ParameterDirection.Input);
                adapter.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
                adapter.AddParameter("@itemsDeleted", DbType.Int32, result, ParameterDirection.Output);
                adapter.Command.ExecuteNonQuery();
                result = (int)((IDbDataParameter)adapter.Command.Parameters["@itemsDeleted"]).Value;
            }
            return result;
        }
        
        /// <summary>
        /// Fetches rows due for posting as of the batch-approved date, with the premium flag passed
        /// to the procedure.
        /// </summary>
        private List<ItemAccounting> GetForPosting(DateTime batchApprovedDate, bool isPremiumPosting = false)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetForExportProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@batchApprovedDate", DbType.DateTime, batchApprovedDate, ParameterDirection.Input);
                adapter.AddParameter("@isPremiumPosting", DbType.Boolean, isPremiumPosting, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Fetches rows previously posted on the given date so an export can be regenerated; the
        /// flag selects the premium or the regular posting.
        /// </summary>
        private List<ItemAccounting> GetAlreadyPosted(DateTime postAccountingDate, bool isPremiumPosting = false)
        {
            var result = new List<ItemAccounting>();
            using (var adapter = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                adapter.CreateCommand(GetAlreadyExportedProcedure, CommandType.StoredProcedure);
                if (adapter.Command == null) return result;
                adapter.AddParameter("@postAccountingDate", DbType.DateTime, postAccountingDate, ParameterDirection.Input);
                adapter.AddParameter("@isPremiumPosting", DbType.Boolean, isPremiumPosting, ParameterDirection.Input);
                using (var reader = adapter.Command.ExecuteReader()) while (reader.Read()) result.Add(Get(reader));
            }
            return result;
        }

        /// <summary>
        /// Maps the current reader row into an entity. The extra context columns and custom fields
        /// are read only when present, so procedures may omit them. The core columns from Id
        /// through ExportDate are read without a HasColumn check, so every procedure whose rows
        /// pass through here must return all of them.
        /// </summary>
        private static ItemAccounting Get(IDataReader reader)
        {
            var payeeField = string.Empty;
            if (reader.HasColumn("Name") && !reader.IsDBNull(reader.GetOrdinal("Name"))) { payeeField = reader["Name"].ToString(); }
            // Unlike the other nullable context values, this one starts at 0, so a missing or null
            // ReviewUserId column yields 0 rather than null.
            int? checkReviewerUserId = 0;
            if (reader.HasColumn("ReviewUserId") && !reader.IsDBNull(reader.GetOrdinal("ReviewUserId"))) { checkReviewerUserId = Convert.ToInt32(reader["ReviewUserId"]); }
            int? cashEquivalentType = null;
            if (reader.HasColumn("CashEquivalentType") && !reader.IsDBNull(reader.GetOrdinal("CashEquivalentType"))) { cashEquivalentType = Convert.ToInt32(reader["CashEquivalentType"]); }
            bool? isForeign = null;
            if (reader.HasColumn("IsForeign") && !reader.IsDBNull(reader.GetOrdinal("IsForeign"))) { isForeign = Convert.ToBoolean(reader["IsForeign"]); }
            long? checkTransactionId = null;
            if (reader.HasColumn("TransactionId") && !reader.IsDBNull(reader.GetOrdinal("TransactionId"))) { checkTransactionId = Convert.ToInt64(reader["TransactionId"]); }
            var checkTypeName = string.Empty;
            if (reader.HasColumn("CheckTypeName") && !reader.IsDBNull(reader.GetOrdinal("CheckTypeName"))) { checkTypeName = reader["CheckTypeName"].ToString(); }
            var generalLedgerAccount = string.Empty;
            if (reader.HasColumn("GeneralLedgerAccount") && !reader.IsDBNull(reader.GetOrdinal("GeneralLedgerAccount"))) { generalLedgerAccount = reader["GeneralLedgerAccount"].ToString(); }
            var checkItemIsAgent = false;
            if (reader.HasColumn("IsAgent") && !reader.IsDBNull(reader.GetOrdinal("IsAgent"))) { checkItemIsAgent = Convert.ToBoolean(reader["IsAgent"]); }
            // The context-carrying subtype is built first with the optional values, then filled
            // with the core columns, and returned through the ItemAccounting return type.
            var result = new ItemAccountingContext(payeeField, checkReviewerUserId, cashEquivalentType, isForeign, checkTransactionId, checkTypeName, generalLedgerAccount, checkItemIsAgent);
            // For null core columns the property is left at whatever the ItemAccountingContext
            // constructor gave it.
            if (!reader.IsDBNull(reader.GetOrdinal("Id"))) { result.Id = Convert.ToInt64(reader["Id"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("ItemId"))) { result.ItemId = Convert.ToInt64(reader["ItemId"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("CheckTypeId"))) { result.CheckTypeId = Convert.ToInt32(reader["CheckTypeId"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("PolicyAccount"))) { result.PolicyAccount = reader["PolicyAccount"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("SuspenseAccount"))) { result.SuspenseAccount = reader["SuspenseAccount"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("Company"))) { result.Company = reader["Company"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("DeskCode"))) { result.DeskCode = reader["DeskCode"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("PolicyHolderName"))) { result.PolicyHolderName = reader["PolicyHolderName"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("Amount"))) { result.Amount = Convert.ToDecimal(reader["Amount"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("ProfitCenter"))) { result.ProfitCenter = reader["ProfitCenter"].ToString(); }
            if (!reader.IsDBNull(reader.GetOrdinal("PostAccounting"))) { result.PostAccounting = Convert.ToBoolean(reader["PostAccounting"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("PostAccountingDate"))) { result.PostAccountingDate = Convert.ToDateTime(reader["PostAccountingDate"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("PostPremium"))) { result.PostPremium = Convert.ToBoolean(reader["PostPremium"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("PostPremiumDate"))) { result.PostPremiumDate = Convert.ToDateTime(reader["PostPremiumDate"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("LoanPaymentAmount"))) { result.LoanPaymentAmount = Convert.ToDecimal(reader["LoanPaymentAmount"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("ExportNameId"))) { result.ExportNameId = Convert.ToInt32(reader["ExportNameId"]); }
            if (!reader.IsDBNull(reader.GetOrdinal("ExportDate"))) { result.ExportDate = Convert.ToDateTime(reader["ExportDate"]); }
            // Custom fields are optional per procedure; CustomInteger values are read as 64-bit to
            // match the Int64 parameters Save sends.
            if (reader.HasColumn(CustomString1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString1ColumnName))) { result.CustomString1 = reader[CustomString1ColumnName].ToString(); }
            if (reader.HasColumn(CustomString2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString2ColumnName))) { result.CustomString2 = reader[CustomString2ColumnName].ToString(); }
            if (reader.HasColumn(CustomString3ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString3ColumnName))) { result.CustomString3 = reader[CustomString3ColumnName].ToString(); }
            if (reader.HasColumn(CustomString4ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString4ColumnName))) { result.CustomString4 = reader[CustomString4ColumnName].ToString(); }
            if (reader.HasColumn(CustomAmount1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomAmount1ColumnName))) { result.CustomAmount1 = Convert.ToDecimal(reader[CustomAmount1ColumnName]); }
            if (reader.HasColumn(CustomAmount2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomAmount2ColumnName))) { result.CustomAmount2 = Convert.ToDecimal(reader[CustomAmount2ColumnName]); }
            if (reader.HasColumn(CustomBool1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomBool1ColumnName))) { result.CustomBool1 = Convert.ToBoolean(reader[CustomBool1ColumnName]); }
            if (reader.HasColumn(CustomBool2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomBool2ColumnName))) { result.CustomBool2 = Convert.ToBoolean(reader[CustomBool2ColumnName]); }
            if (reader.HasColumn(CustomInteger1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomInteger1ColumnName))) { result.CustomInteger1 = Convert.ToInt64(reader[CustomInteger1ColumnName]); }
            if (reader.HasColumn(CustomInteger2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomInteger2ColumnName))) { result.CustomInteger2 = Convert.ToInt64(reader[CustomInteger2ColumnName]); }
            if (reader.HasColumn(CustomDateTime1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomDateTime1ColumnName))) { result.CustomDateTime1 = Convert.ToDateTime(reader[CustomDateTime1ColumnName]); }
            if (reader.HasColumn(CustomDateTime2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomDateTime2ColumnName))) { result.CustomDateTime2 = Convert.ToDateTime(reader[CustomDateTime2ColumnName]); }
            return result;
        }
    }
}
