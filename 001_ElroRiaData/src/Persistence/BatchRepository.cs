/*
 * Reads and writes batch records through SQL Server stored procedures. Each public method opens
 * its own SqlDatabaseProvider inside a using block, builds a stored-procedure command, adds
 * parameters, and then either reads rows or collects output parameters before the provider is
 * disposed. Every lookup that returns batch rows goes through the private static Get(IDataReader),
 * so each procedure's result set must carry the columns that mapper expects. Save is the one write
 * path, and CreateBatch builds a new Batch and hands it to Save. Calculate wraps a statistics
 * procedure in a deadlock retry loop, and the criteria lookup sorts its rows in memory with
 * SortByCriteria.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types; // BatchStatus
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    ///     Database access used to provide and save database data for the Batch data object.
    /// </summary>
    public class BatchRepository : BaseRepository
    {
        #region Constants

        /// <summary>
        /// Fallback batch count that BatchesToCalculate returns when the app setting is missing or
        /// not an integer. It is also the compile-time default of Calculate's
        /// numberBatchesToCalculate parameter, which uses this constant directly rather than the
        /// configurable property.
        /// </summary>
        public const int BatchesToRecalculate = 10;

        /// <summary>
        /// Minimum allowed for this parameter should never be 
        /// less than two times the timeout setting in the 
        /// calculations.
        /// </summary>
        public const int MinutesSinceLastCalcDefault = 6;

        /// <summary>
        /// Public column names that the row mapper uses for the batch name and id. Other code can
        /// refer to the same names; changing them changes which columns Get(IDataReader) looks for.
        /// </summary>
        public const string BatchNameColumnName = "Name";
        public const string BatchIdColumnName = "Id";


        /// <summary>
        /// Stored procedure names. Each is handed to CreateCommand by a single method of this
        /// class, so a procedure renamed in the database needs only its constant changed here.
        /// </summary>
        private const string GetProcedure = "spBatchGetById";
        private const string GetByFileProcedure = "spBatchGetByFile";
        private const string GetOpenProcedure = "spBatchGetOpen";
        private const string SaveOrAddProcedure = "spBatchAddOrUpdate";
        private const string DeleteProcedure = "spBatchDelete";
        private const string CalcProcedure = "spBatchCalc";
        private const string ReopenBatchProcedure = "spBatchReopen";
        /// <summary>
        /// Name of the table-valued parameter through which Delete(List&lt;long&gt;) sends its
        /// batch ids. It has to match the parameter name the delete procedure declares.
        /// </summary>
        private const string BigIntegerTableTypeParameterName = "@BatchList";

        private const string GetByNameProcedure = "spBatchGetByName";
        private const string GetByCriteriaProcedure = "spBatchGetByCriteria";
        private const string GetLastReviewUserIdProcedure = "spBatchGetLastReviewUserId";
        private const string GetTransactionCountByBatch = "spBatchCountTransactions";

        private const string GetBatchStatusByItemIdProcedure = "spBatchGetStatusByItemId";

        #endregion Constants

        #region Interface properties and methods

        /// <summary>
        /// Number of batches to calculate, read from the BatchesToCalculate app setting on every
        /// access rather than cached.
        /// </summary>
        public static int BatchesToCalculate
        {
            get
            {
                int numberOfBatches;
                // int.TryParse covers both a missing key and a non-numeric value. For example, a
                // setting of "25" returns 25, while a null or "abc" falls through and returns 10.
                if (int.TryParse(ConfigurationManager.AppSettings["BatchesToCalculate"], out numberOfBatches))
                    return numberOfBatches;
                return BatchesToRecalculate;
            }
        }

        /// <summary>
        /// Hands the connection string to BaseRepository. Every method below reads it back as
        /// ConnectionString when it opens a new provider.
        /// </summary>
        public BatchRepository(string connectionString)
            : base(connectionString)
        {
        }

        /// <summary>
        /// Test access.
        /// </summary>
        public BatchRepository()
        {
        }

        /// <summary>
        ///     Get a Batch from the database for a specified Batch id.
        /// </summary>
        /// <param name="id">The id of the Batch to get.</param>
        public Batch Get(long id)
        {
            // Stays null when no row matches, and also when CreateCommand leaves Command null, so
            // callers must check the result for null.
            Batch batch = null;
            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                // The null check guards every method here: if no command was created, the method
                // skips the database work and returns its initial value.
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        // Only the first row is mapped. Any further rows the procedure returns for
                        // the id are ignored.
                        if (reader.Read())
                            batch = Get(reader);
                    }
                }
            }

            return batch;
        }

        /// <summary>
        ///     Get a collection of Batches from the database for a specified file id.
        /// </summary>
        /// <param name="fileId">The file id.</param>
        public List<Batch> GetByFile(long fileId)
        {
            // An unknown file id, or one with no batches, yields an empty list rather than null.
            var list = new List<Batch>();
            Batch batch;

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetByFileProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@FileId", DbType.Int64, fileId, ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        // Each row is mapped independently through Get(IDataReader), and the list
                        // keeps the order the procedure returns rows in.
                        while (reader.Read())
                        {
                            batch = Get(reader);
                            list.Add(batch);
                        }
                    }
                }
            }

            return list;
        }

        /// <summary>
        ///     Get a Batch from the database for a specified batch name.
        /// </summary>
        /// <param name="batchName">The batch name for the batch.</param>
        public Batch GetByName(string batchName)
        {
            Batch batch = null;
            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetByNameProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    // The name is sent as AnsiString, a non-Unicode type. Save sends the same
                    // field as DbType.String.
                    dataHelper.AddParameter("@Name", DbType.AnsiString, batchName, ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        // Null is returned when no batch has this name. IsBatchNameUnique depends
                        // on that null to report a name as free.
                        if (reader.Read())
                            batch = Get(reader);

                    }
                }
            }

            return batch;
        }

        /// <summary>
        ///     Save a Batch to the database.  Either add a new Batch or updates an existing one.
        /// </summary>
        /// <param name="batch">The Batch to save.</param>
        /// <param name="displayTimeZone">The display time zone.</param>
        /// <returns>The Id value of the saved Batch.</returns>
        public long Save(Batch batch, TimeZoneInfo displayTimeZone)
        {
            // Rejects a null batch before anything touches the database or the user lookup.
            if (batch == null)
                throw new ArgumentNullException("batch", "The batch data must be specified; cannot save empty batch to the database.");

            // If this is a new Batch, its Id will be 0 or less.
            bool isNewItem = batch.Id <= 0;

            // A blank or whitespace name is replaced with one built from the current user's short
            // name and the display time zone. This creates a UserManager and makes an extra call
            // before validation, and the generated name is written back onto the caller's batch
            // object.
            if (string.IsNullOrWhiteSpace(batch.Name))
                batch.Name = Batch.CreateName(new UserManager(ConnectionString).GetCurrentUser().ShortName,
                                displayTimeZone);

            // Validation runs after the automatic naming, so a batch that is invalid only because
            // its name is blank passes. Any other failure throws with the batch's own
            // ErrorMessage.
            if (!batch.IsValid())
                throw new Exception(string.Format("Cannot save batch to the database.  Error: {0}", batch.ErrorMessage));

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    // @Id is InputOutput: an existing batch sends its id for the update, and a new
                    // batch (id 0 or less) gets the id assigned by the procedure back through the
                    // same parameter.
                    dataHelper.AddParameter("@Id", DbType.Int64, batch.Id, ParameterDirection.InputOutput);
                    dataHelper.AddParameter("@Name", DbType.String, batch.Name, ParameterDirection.Input);
                    dataHelper.AddParameter("@CreatedByUserId", DbType.Int32, batch.CreatedByUserId, ParameterDirection.Input);
                    // Each nullable field is added only when it has a value. When a field is left
                    // out, SQL Server applies whatever default the procedure declares for that
                    // parameter instead of receiving an explicit null.
                    if (batch.SectionId.HasValue)
                        dataHelper.AddParameter("@SectionId", DbType.Int64, batch.SectionId, ParameterDirection.Input);

                    if (batch.DateCreated.HasValue)
                        dataHelper.AddParameter("@DateCreated", DbType.DateTime, batch.DateCreated, ParameterDirection.Input);

                    if (batch.ItemCount.HasValue)
                        dataHelper.AddParameter("@ItemCount", DbType.Int32, batch.ItemCount, ParameterDirection.Input);

                    if (batch.InReviewCount.HasValue)
                        dataHelper.AddParameter("@InReviewCount", DbType.Int32, batch.InReviewCount, ParameterDirection.Input);

                    if (batch.IncludeCount.HasValue)
                        dataHelper.AddParameter("@IncludeCount", DbType.Int32, batch.IncludeCount, ParameterDirection.Input);

                    if (batch.ExcludeCount.HasValue)
                        dataHelper.AddParameter("@ExcludeCount", DbType.Int32, batch.ExcludeCount, ParameterDirection.Input);

                    if (batch.CompleteCount.HasValue)
                        dataHelper.AddParameter("@CompleteCount", DbType.Int32, batch.CompleteCount, ParameterDirection.Input);

                    if (batch.CapturedCount.HasValue)
                        dataHelper.AddParameter("@CapturedCount", DbType.Int32, batch.CapturedCount, ParameterDirection.Input);

                    if (batch.ItemAmount.HasValue)
                        dataHelper.AddParameter("@ItemAmount", DbType.Decimal, batch.ItemAmount, ParameterDirection.Input);

                    if (batch.InReviewAmount.HasValue)
                        dataHelper.AddParameter("@InReviewAmount", DbType.Decimal, batch.InReviewAmount, ParameterDirection.Input);

                    if (batch.IncludeAmount.HasValue)
                        dataHelper.AddParameter("@IncludeAmount", DbType.Decimal, batch.IncludeAmount, ParameterDirection.Input);

                    if (batch.ExcludeAmount.HasValue)
                        dataHelper.AddParameter("@ExcludeAmount", DbType.Decimal, batch.ExcludeAmount, ParameterDirection.Input);

                    if (batch.CompleteAmount.HasValue)
                        dataHelper.AddParameter("@CompleteAmount", DbType.Decimal, batch.CompleteAmount, ParameterDirection.Input);

                    if (batch.CheckItemAmount.HasValue)
                        dataHelper.AddParameter("@CheckItemAmount", DbType.Decimal, batch.CheckItemAmount, ParameterDirection.Input);

                    if (batch.CheckItemCount.HasValue)
                        dataHelper.AddParameter("@CheckItemCount", DbType.Int32, batch.CheckItemCount, ParameterDirection.Input);

                    if (batch.NonCheckItemCount.HasValue)
                        dataHelper.AddParameter("@NonCheckItemCount", DbType.Int32, batch.NonCheckItemCount, ParameterDirection.Input);

                    if (batch.NonCheckItemAmount.HasValue)
                        dataHelper.AddParameter("@NonCheckItemAmount", DbType.Decimal, batch.NonCheckItemAmount, ParameterDirection.Input);

                    if (batch.CouponCount.HasValue)
                        dataHelper.AddParameter("@CouponCount", DbType.Int32, batch.CouponCount, ParameterDirection.Input);

                    if (batch.CouponAmount.HasValue)
                        dataHelper.AddParameter("@CouponAmount", DbType.Decimal, batch.CouponAmount, ParameterDirection.Input);

                    // CalculationStatus is sent as a plain Int32 here, while Get(IDataReader) also
                    // reads it back as an int and not as an enum.
                    if (batch.CalculationStatus.HasValue)
                        dataHelper.AddParameter("@CalculationStatus", DbType.Int32, batch.CalculationStatus, ParameterDirection.Input);

                    if (batch.DateCalculated.HasValue)
                        dataHelper.AddParameter("@DateCalculated", DbType.DateTime, batch.DateCalculated, ParameterDirection.Input);

                    if (batch.IsRemittance.HasValue)
                        dataHelper.AddParameter("@IsRemittance", DbType.Boolean, batch.IsRemittance, ParameterDirection.Input);

                    if (batch.ApprovedDate.HasValue)
                        dataHelper.AddParameter("@ApprovedDate", DbType.DateTime, batch.ApprovedDate, ParameterDirection.Input);

                    if (batch.ApprovedByUserId.HasValue)
                        dataHelper.AddParameter("@ApprovedByUserId", DbType.Int32, batch.ApprovedByUserId, ParameterDirection.Input);

                    if (batch.CheckItemInReviewCount.HasValue)
                        dataHelper.AddParameter("@CheckItemInReviewCount", DbType.Int32, batch.CheckItemInReviewCount, ParameterDirection.Input);

                    if (batch.CheckItemIncludeCount.HasValue)
                        dataHelper.AddParameter("@CheckItemIncludeCount", DbType.Int32, batch.CheckItemIncludeCount, ParameterDirection.Input);

                    if (batch.CheckItemExcludeCount.HasValue)
                        dataHelper.AddParameter("@CheckItemExcludeCount", DbType.Int32, batch.CheckItemExcludeCount, ParameterDirection.Input);

                    if (batch.CheckItemCompleteCount.HasValue)
                        dataHelper.AddParameter("@CheckItemCompleteCount", DbType.Int32, batch.CheckItemCompleteCount, ParameterDirection.Input);

                    if (batch.MicrExceptionInReviewCount.HasValue)
                        dataHelper.AddParameter("@MicrExceptionInReviewCount", DbType.Int32, batch.MicrExceptionInReviewCount, ParameterDirection.Input);

                    if (batch.AmountExceptionInReviewCount.HasValue)
                        dataHelper.AddParameter("@AmountExceptionInReviewCount", DbType.Int32, batch.AmountExceptionInReviewCount, ParameterDirection.Input);

                    if (batch.ImageExceptionInReviewCount.HasValue)
                        dataHelper.AddParameter("@ImageExceptionInReviewCount", DbType.Int32, batch.ImageExceptionInReviewCount, ParameterDirection.Input);

                    if (batch.DuplicateExceptionInReviewCount.HasValue)
                        dataHelper.AddParameter("@DuplicateExceptionInReviewCount", DbType.Int32, batch.DuplicateExceptionInReviewCount, ParameterDirection.Input);

                    if (batch.AccountExceptionInReviewCount.HasValue)
                        dataHelper.AddParameter("@AccountExceptionInReviewCount", DbType.Int32, batch.AccountExceptionInReviewCount, ParameterDirection.Input);

                    if (batch.TransactionCount.HasValue)
                        dataHelper.AddParameter("@TransactionCount", DbType.Int32, batch.TransactionCount, ParameterDirection.Input);

                    // BatchType and Status are enum-typed nullables sent as Int32. The values
                    // stored in the database are therefore the enums' underlying integers, which
                    // Get(IDataReader) casts back.
                    if (batch.BatchType.HasValue)
                        dataHelper.AddParameter("@BatchType", DbType.Int32, batch.BatchType, ParameterDirection.Input);

                    if (batch.CheckTypeId.HasValue)
                        dataHelper.AddParameter("@CheckTypeId", DbType.Int32, batch.CheckTypeId, ParameterDirection.Input);

                    // Company and DeskCode are added unconditionally, unlike the nullable fields
                    // around them, so these two parameters are always present in the call.
                    dataHelper.AddParameter("@Company", DbType.String, batch.Company, ParameterDirection.Input);
                    dataHelper.AddParameter("@DeskCode", DbType.String, batch.DeskCode, ParameterDirection.Input);

                    if (batch.ReservedByUserId.HasValue)
                        dataHelper.AddParameter("@ReservedByUserId", DbType.Int32, batch.ReservedByUserId, ParameterDirection.Input);

                    if (batch.Status.HasValue)
                        dataHelper.AddParameter("@Status", DbType.Int32, batch.Status, ParameterDirection.Input);

                    if (batch.LastUserId.HasValue)
                        dataHelper.AddParameter("@LastUserId", DbType.Int32, batch.LastUserId, ParameterDirection.Input);

                    if (batch.ControlItemAmount.HasValue)
                        dataHelper.AddParameter("@ControlItemAmount", DbType.Decimal, batch.ControlItemAmount, ParameterDirection.Input);

                    if (batch.ControlItemCount.HasValue)
                        dataHelper.AddParameter("@ControlItemCount", DbType.Int32, batch.ControlItemCount, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemCount1.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemCount1", DbType.Int32, batch.CurrencyCheckItemCount1, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemCountNot1.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemCountNot1", DbType.Int32, batch.CurrencyCheckItemCountNot1, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemCount2.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemCount2", DbType.Int32, batch.CurrencyCheckItemCount2, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemCount3.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemCount3", DbType.Int32, batch.CurrencyCheckItemCount3, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemAmount1.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemAmount1", DbType.Decimal, batch.CurrencyCheckItemAmount1, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemAmountNot1.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemAmountNot1", DbType.Decimal, batch.CurrencyCheckItemAmountNot1, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemAmount2.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemAmount2", DbType.Decimal, batch.CurrencyCheckItemAmount2, ParameterDirection.Input);

                    if (batch.CurrencyCheckItemAmount3.HasValue)
                        dataHelper.AddParameter("@CurrencyCheckItemAmount3", DbType.Decimal, batch.CurrencyCheckItemAmount3, ParameterDirection.Input);

                    // All inserting or updating happens in this single call. Nothing is written
                    // until every optional parameter has been added.
                    dataHelper.Command.ExecuteNonQuery();

                    // If this is a new Batch,the db set a new Id so we have to update our object to reflect it.  
                    if (isNewItem)
                    {
                        // The output value is read only for new items. For an update the object's
                        // Id is left as it was, and the (long) cast expects the procedure to
                        // return a bigint.
                        var id = (IDataParameter)dataHelper.Command.Parameters["@Id"];
                        batch.Id = (long)id.Value;
                    }
                }
            }

            // For a new batch this is the database-assigned id. If the command could not be
            // created, the unchanged Id (0 or less) comes back.
            return batch.Id;
        }

        /// <summary>
        ///     Delete a Batch.
        /// </summary>
        /// <param name="batchId">The batch Id.</param>
        /// <param name="userId">The user performing the delete.</param>
        /// <returns>true if the delete was successful</returns>
        public bool Delete(long batchId, int userId)
        {
            // Routes a single id through the list-based delete, so one procedure handles both
            // single and bulk deletes.
            bool batchDeleted = false;
            var batchIdList = new List<long>();
            batchIdList.Add(batchId);
            // Success means the procedure reported at least one deleted batch. An id that no
            // longer exists gives a count of 0 and returns false without an exception.
            if (Delete(batchIdList, userId).BatchCount > 0)
                batchDeleted = true;

            return batchDeleted;
        }

        /// <summary>
        /// Deletes by the batch's Id only; none of the other fields on the object are used.
        /// </summary>
        public bool Delete(Batch batch, int userId)
        {
            return Delete(batch.Id, userId);
        }

        /// <summary>
        ///     Delete a list of batches.
        /// </summary>
        /// <param name="batchesToDelete">The list of batches to delete.</param>
        /// <param name="userId">The user performing the delete.</param>
        /// <returns>The batch and item count.</returns>
        public EntityCounts Delete(List<Batch> batchesToDelete, int userId)
        {
            // Projects the batches to their ids and reuses the id-based overload, which also
            // returns the procedure's batch, item and transaction counts.
            List<long> batchIdList = batchesToDelete.Select(b => b.Id).ToList();
            return Delete(batchIdList, userId);
        }

        /// <summary>
        ///     Delete a list of batches.
        /// </summary>
        /// <param name="batchIdList">The list of batch ids of the batches to delete.</param>
        /// <param name="userId">The user performing the delete.</param>
        /// <returns>The batch and item count of the deleted batches.</returns>
        public EntityCounts Delete(List<long> batchIdList, int userId)
        {
            // Holds the three output counts. When the command can't be created it is returned
            // exactly as constructed.
            var counts = new EntityCounts();
            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                // Wraps the id list in a BigIntegerTableType so all ids travel to the procedure in
                // one structured parameter instead of one call per batch.
                var idTable = new BigIntegerTableType(batchIdList);
                dataHelper.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    // The type name "BigIntegerTableType" must match the user-defined table type
                    // in the database for the structured parameter to bind.
                    dataHelper.AddParameter(BigIntegerTableTypeParameterName, SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    dataHelper.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
                    // The three counts are declared as output parameters. Their values are read
                    // back only after ExecuteNonQuery completes.
                    dataHelper.AddParameter("@batchesDeleted", DbType.Int32, counts.BatchCount, ParameterDirection.Output);
                    dataHelper.AddParameter("@itemsDeleted", DbType.Int32, counts.ItemCount, ParameterDirection.Output);
                    dataHelper.AddParameter("@transactionsDeleted", DbType.Int32, counts.TransactionCount, ParameterDirection.Output);
                    dataHelper.Command.ExecuteNonQuery();

                    var batches = (IDataParameter)dataHelper.Command.Parameters["@batchesDeleted"];
                    // Each output is cast straight to int. The procedure has to set all three,
                    // because a DBNull value would fail the cast.
                    counts.BatchCount = (int)batches.Value;
                    var items = (IDataParameter)dataHelper.Command.Parameters["@itemsDeleted"];
                    counts.ItemCount = (int)items.Value;
                    var transactions = (IDataParameter)dataHelper.Command.Parameters["@transactionsDeleted"];
                    counts.TransactionCount = (int)transactions.Value;
                }
            }

            return counts;
        }

        /// <summary>
        /// Runs the batch statistics procedure for one batch (batchId set) or a group of stale
        /// batches (batchId null), with force, a batch limit and a staleness window in minutes.
        /// Errors never escape the retry loop: they are logged and the method returns false.
        /// </summary>
        public bool Calculate(long? batchId = null,
                              bool force = false,
                              int? numberBatchesToCalculate = BatchesToRecalculate,
                              int? minutesSinceLastCalc = MinutesSinceLastCalcDefault)
        {
            // The logger is created outside the try blocks, so both the deadlock warning and the
            // final error entry go through the same instance and its LogEntry.
            var logger = new Logger(AuditType.Calc);
            var calculated = false;
            // Up to three attempts are made. Both a deadlock and a positive error number from the
            // procedure use one attempt each.
            var retryCount = 3;
            // Pause between deadlock retries only. A positive error number retries at once,
            // without sleeping.
            TimeSpan waitTime = TimeSpan.FromSeconds(10);
            var errorNumber = 0;
            try
            {
                // The loop stops on the first success or when attempts run out. If all three
                // attempts report an error number, the loop simply ends and false is returned
                // without logging.
                while (retryCount > 0 && !calculated)
                {
                    try
                    {
                        using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
                        {
                            dataHelper.CreateCommand(CalcProcedure, CommandType.StoredProcedure);
                            if (dataHelper.Command != null)
                            {
                                // A null batchId is sent as the procedure's batch parameter
                                // unchanged, leaving the procedure to pick which batches to
                                // calculate using the limit and staleness values.
                                dataHelper.AddParameter("@BatchId", DbType.Int64, batchId, ParameterDirection.Input);
                                dataHelper.AddParameter("@Force", DbType.Boolean, force, ParameterDirection.Input);
                                dataHelper.AddParameter("@batchesToCalc", DbType.Int32, numberBatchesToCalculate, ParameterDirection.Input);
                                dataHelper.AddParameter("@minutesStale", DbType.Int32, minutesSinceLastCalc, ParameterDirection.Input);
                                dataHelper.AddParameter("@errorNumber", DbType.Int32, errorNumber, ParameterDirection.Output);
                                dataHelper.Command.ExecuteNonQuery();

                                // The procedure reports its own failure through @errorNumber
                                // rather than an exception. Any value above 0 counts as a failed
                                // attempt, and 0 or below counts as success.
                                errorNumber = (int)((IDataParameter)dataHelper.Command.Parameters["@errorNumber"]).Value;
                                if (errorNumber > 0)
                                {
                                    calculated = false;
                                    retryCount--;
                                }
                                else
                                    calculated = true;

                            }
                        }
                    }
                    catch (SqlException ex)
                    {
                        calculated = false;
                        // SQL Server error 1205 marks this session as a deadlock victim. Any other
                        // SqlException is rethrown at once to the outer handler, which logs it and
                        // returns false.
                        if (ex.Number != 1205)
                            throw; // Not a deadlock exception.
                        // The batch id is attached to the log entry only when one was given, so a
                        // multi-batch run logs without a batch id.
                        if (batchId != null)
                            logger.LogEntry.BatchId = batchId;
                        logger.LogWarningMessage("Retrying batch calculation (due to deadlock).");
                        retryCount--;
                        // Example with three deadlocks in a row: the count drops 3→2 (sleep 10 s),
                        // 2→1 (sleep 10 s), then 1→0 and the exception is rethrown. That is about
                        // 20 seconds of waiting before the outer catch logs the error and false is
                        // returned.
                        if (retryCount == 0)
                            throw;

                        System.Threading.Thread.Sleep(waitTime);
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches the rethrown deadlock, any non-deadlock SqlException and any other
                // failure inside the loop, and turns them into a logged error.
                if (batchId != null)
                    logger.LogEntry.BatchId = batchId;
                logger.LogErrorMessage(ex, "Error attempting to calculate batch statistics.");
            }

            // True only when an attempt finished with an error number of 0 or less.
            return calculated;
        }

        /// <summary>
        ///     Get a list of all Batches that are in a status lower than Exported and have items.
        /// </summary>
        public List<Batch> GetOpenByUser(int userId)
        {
            // Same query as GetOpen with the user id always supplied, so the user filter parameter
            // is always sent.
            return GetOpen(userId);
        }

        /// <summary>
        ///     Get a list of all Batches that are in a status lower than Exported and have items.
        /// </summary>
        public List<Batch> GetOpen(int? userId = null)
        {
            // The window runs from midnight of DateTimeEx.EarliestDate() to the end of today in
            // local time, so it covers every batch created up to now.
            DateTime startDate = DateTimeEx.EarliestDate().AtMidnight();
            DateTime endDate = DateTime.Now.AtEndOfDay();
            // OpenOnly is fixed to true here. Callers that need closed batches too must use the
            // overload that takes the flag.
            const bool openOnly = true;

            return GetOpen(startDate, endDate, openOnly, userId);
        }

        /// <summary>
        ///     Get a list of all Batches based on parameters.
        /// </summary>
        public List<Batch> GetOpen(DateTime startDate, DateTime endDate, bool openOnly, int? userId = null)
        {
            var batchList = new List<Batch>();
            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetOpenProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    // Both dates are always sent. The batch filter depends on the procedure's
                    // handling of the window, and openOnly decides whether closed batches are
                    // included.
                    dataHelper.AddParameter("@StartDateCreated", DbType.DateTime, startDate, ParameterDirection.Input);
                    dataHelper.AddParameter("@EndDateCreated", DbType.DateTime, endDate, ParameterDirection.Input);
                    dataHelper.AddParameter("@OpenOnly", DbType.Boolean, openOnly, ParameterDirection.Input);
                    // @UserId is omitted entirely when userId is null, so the procedure receives
                    // no user filter rather than an explicit null.
                    if (userId != null)
                        dataHelper.AddParameter("@UserId", DbType.Int32, userId, ParameterDirection.Input);
                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            Batch batch = Get(reader);
                            batchList.Add(batch);
                        }
                    }
                }
            }

            return batchList;
        }

        /// <summary>
        /// Get a list of batches based on BatchCriteria.
        /// </summary>
        /// <param name="criteria">The batch criteria.</param>
        public List<Batch> Get(BatchCriteria criteria)
        {
            // Filled from the reader and then, when it has rows, replaced by the sorted copy from
            // SortByCriteria.
            var rawList = new List<Batch>();

            // Convert list of statuses to a list of ints.
            var statuses = new List<int>();
            // A null or empty status list leaves statuses empty. It is still sent below as an
            // empty table-valued parameter, never as null.
            if (criteria.BatchStatusList != null && criteria.BatchStatusList.Count > 0)
            {
                foreach (BatchStatus status in criteria.BatchStatusList)
                {
                    // Each enum is sent as its underlying integer, matching how Save stores
                    // Status.
                    statuses.Add(Convert.ToInt32(status));
                }
            }

            // Convert list of types to a list of ints.
            var types = new List<int>();
            if (criteria.BatchTypeList != null && criteria.BatchTypeList.Count > 0)
            {
                foreach (BatchType type in criteria.BatchTypeList)
                {
                    types.Add(Convert.ToInt32(type));
                }
            }

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                // All three lists are wrapped even when empty, because each structured parameter
                // is added unconditionally. The section list goes in as given from the criteria.
                var statusTable = new IntegerTableType(statuses);
                var typeTable = new IntegerTableType(types);
                var sectionTable = new BigIntegerTableType(criteria.SectionIdList);
                dataHelper.CreateCommand(GetByCriteriaProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@batchStatusList", SqlDbType.Structured, statusTable.IdTable, "IntegerTableType", ParameterDirection.Input);
                    dataHelper.AddParameter("@batchTypeList", SqlDbType.Structured, typeTable.IdTable, "IntegerTableType", ParameterDirection.Input);
                    dataHelper.AddParameter("@sectionList", SqlDbType.Structured, sectionTable.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    // IgnoreListsWithNoItems is always sent. How it combines with the empty tables
                    // is decided by the procedure.
                    dataHelper.AddParameter("@IgnoreListsWithNoItems", DbType.Boolean, criteria.IgnoreListsWithNoItems, ParameterDirection.Input);
                    // Each date bound is added only when set, so an open-ended range leaves that
                    // parameter out for the procedure's own default.
                    if (criteria.CreatedStartDateTime != null)
                        dataHelper.AddParameter("@StartDateCreated", DbType.DateTime, criteria.CreatedStartDateTime, ParameterDirection.Input);
                    if (criteria.CreatedEndDateTime != null)
                        dataHelper.AddParameter("@EndDateCreated", DbType.DateTime, criteria.CreatedEndDateTime, ParameterDirection.Input);
                    if (criteria.ApprovedStartDateTime != null)
                        dataHelper.AddParameter("@StartDateApproved", DbType.DateTime, criteria.ApprovedStartDateTime, ParameterDirection.Input);
                    if (criteria.ApprovedEndDateTime != null)
                        dataHelper.AddParameter("@EndDateApproved", DbType.DateTime, criteria.ApprovedEndDateTime, ParameterDirection.Input);
                    // The calculation status is converted to its integer before sending, the same
                    // way Save stores CalculationStatus.
                    if (criteria.CalcStatus != null)
                        dataHelper.AddParameter("@CalculationStatus", DbType.Int32, Convert.ToInt32(criteria.CalcStatus), ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            Batch batch = Get(reader);
                            rawList.Add(batch);
                        }
                    }

                    // An empty result skips sorting. Otherwise the list is reordered in memory
                    // according to criteria.OrderBy.
                    if (rawList.Count > 0)
                        rawList = SortByCriteria(rawList, criteria);
                }
            }

            return rawList;
        }

        /// <summary>
        ///     Create a new batch for the given user, section and time zone and add it to the db.
        /// </summary>
        /// <param name="userId">The id of the user</param>
        /// <param name="sectionId">The id of the section</param>
        /// <param name="displayTimeZone">The time zone</param>
        /// <param name="batchName">The name of the batch</param>
        public Batch CreateBatch(int userId, long? sectionId, TimeZoneInfo displayTimeZone, string batchName)
        {
            // Non-remittance shortcut; forwards with isRemittanceBatch false.
            return CreateBatch(userId, sectionId, displayTimeZone, false, batchName);
        }

        /// <summary>
        ///     Create a new batch for the given user, section and time zone and add it to the db.
        ///     Batch status is set to NoStatus.
        /// </summary>
        /// <param name="userId">The id of the user</param>
        /// <param name="sectionId">The id of the section</param>
        /// <param name="displayTimeZone">The time zone</param>
        /// <param name="isRemittanceBatch">If set to <c>true</c> the Remittance flag is set to true in the database.</param>
        /// <param name="batchName">The name of the batch</param>
        public Batch CreateBatch(int userId, long? sectionId, TimeZoneInfo displayTimeZone, bool isRemittanceBatch,
                string batchName)
        {
            // A blank name gets a generated one built from the "Batch_" prefix and the time zone.
            // Save then takes its current-user naming path only if CreateName returned a blank
            // string.
            if (string.IsNullOrWhiteSpace(batchName))
                batchName = Batch.CreateName("Batch_", displayTimeZone);

            // DateCreated uses local DateTime.Now, and every new batch starts as a Standard batch
            // with NoStatus. Counts and amounts stay null, so Save leaves those parameters out.
            var newBatch = new Batch(userId, batchName)
            {
                DateCreated = DateTime.Now,
                IsRemittance = isRemittanceBatch,
                SectionId = sectionId,
                Status = BatchStatus.NoStatus,
                BatchType = BatchType.Standard
            };

            // Save writes the new id back onto newBatch already. This assignment sets the same
            // value again and makes the returned object carry the database id.
            newBatch.Id = Save(newBatch, displayTimeZone);
            return newBatch;
        }

        /// <summary>
        /// Reopens a batch for review.
        /// </summary>
        public bool ReopenBatch(long batchId)
        {
            bool reopenedBatch = false;
            // Ids of zero or below are rejected before any database call. Note that the exception
            // type used is ArgumentNullException, not an out-of-range exception.
            if (batchId <= 0)
                throw new ArgumentNullException("batchId", "The batch id must be specified; cannot reopen batch.");

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(ReopenBatchProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@Id", DbType.Int64, batchId, ParameterDirection.Input);
                    // The procedure's outcome isn't inspected: whether or not it changed a row, a
                    // call that doesn't throw counts as reopened.
                    dataHelper.Command.ExecuteNonQuery();
                    // Remains false only when the command could not be created.
                    reopenedBatch = true;
                }
            }

            return reopenedBatch;
        }

        /// <summary>
        /// Returns the LastReviewUserId value from the first row the procedure returns, as a long,
        /// or null when there is no row or the column is DBNull.
        /// </summary>
        public long? GetLastReviewUserId(long batchId)
        {
            long? lastReviewUserId = null;

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetLastReviewUserIdProcedure, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@BatchId", DbType.Int64, batchId, ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            // GetOrdinal requires the column to exist in the result set, while
                            // IsDBNull turns a stored null into a null result instead of a
                            // conversion error.
                            if (!reader.IsDBNull(reader.GetOrdinal("LastReviewUserId")))
                                lastReviewUserId = Convert.ToInt64(reader["LastReviewUserId"]);
                        }
                    }
                }
            }

            return lastReviewUserId;
        }

        /// <summary>
        /// Returns true if the batch has no items.
        /// </summary>
        public bool IsBatchEmpty(long batchId)
        {
            bool batchEmpty = false;

            // Delegates to ItemRepository, which opens its own connection with the same connection
            // string. Only an exact count of 0 counts as empty.
            if (new ItemRepository(ConnectionString).GetItemCountForBatch(batchId) == 0)
                batchEmpty = true;

            return batchEmpty;
        }


        public int GetTransactionCount(long batchId)
        {
            int count = 0;

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetTransactionCountByBatch, CommandType.StoredProcedure);
                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@BatchId", DbType.Int64, batchId, ParameterDirection.Input);
                    // The initial 0 is only the declared value; the result comes from reading the
                    // output parameter after execution.
                    dataHelper.AddParameter("@Count", DbType.Int32, count, ParameterDirection.Output);
                    dataHelper.Command.ExecuteNonQuery();

                    // A DBNull output would fail this cast, so the procedure is expected to always
                    // set @Count.
                    count = (int)((IDataParameter)dataHelper.Command.Parameters["@Count"]).Value;
                }
            }

            return count;
        }

        /// <summary>
        /// Get batch status from given item id.
        /// </summary>
        public BatchStatus? GetBatchStatusByItem(long itemId)
        {
            // Null when the item id matches no row or the stored status is null.
            BatchStatus? batchStatus = null;

            using (var dataHelper = new SqlDatabaseProvider(ConnectionString))
            {
                dataHelper.CreateCommand(GetBatchStatusByItemIdProcedure, CommandType.StoredProcedure);

                if (dataHelper.Command != null)
                {
                    dataHelper.AddParameter("@itemId", DbType.Int64, itemId, ParameterDirection.Input);

                    using (IDataReader reader = dataHelper.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            if (!reader.IsDBNull(reader.GetOrdinal("Status")))
                                batchStatus = (BatchStatus) Convert.ToInt32(reader["Status"]);
                        }
                    }
                }
            }

            return batchStatus;
        }

        /// <summary>
        /// Returns true if the batch name is unique, otherwise false.
        /// </summary>
        public bool IsBatchNameUnique(string batchName)
        {
            // A name counts as unique when GetByName finds no batch for it. How the comparison
            // treats case or spacing is up to the procedure, and a failed command also reads as
            // unique.
            if (GetByName(batchName) != null)
                return false;

            return true;
        }
        #endregion Interface properties and methods

        #region Private methods

        /// <summary>
        /// Maps the reader's current row onto a new batch. Callers must have called Read() first,
        /// and the reader is left on the same row. The four user-name columns are optional, but
        /// every other column named below must be in the result set, because GetOrdinal is called
        /// on it without a HasColumn check.
        /// </summary>
        private static Batch Get(IDataReader reader)
        {
            // The user names default to empty strings instead of null when a column is absent or
            // DBNull.
            var createdBy = string.Empty;
            var approvedBy = string.Empty;
            var reservedBy = string.Empty;
            var lastBy = string.Empty;

            // HasColumn, an extension from MelsaRia.Tools.Extensions, lets procedures that don't
            // join user names still share this mapper.
            if (reader.HasColumn("CreatedByUserName") && !reader.IsDBNull(reader.GetOrdinal("CreatedByUserName")))
                createdBy = reader["CreatedByUserName"].ToString();
            if (reader.HasColumn("ApprovedByUserName") && !reader.IsDBNull(reader.GetOrdinal("ApprovedByUserName")))
                approvedBy = reader["ApprovedByUserName"].ToString();
            if (reader.HasColumn("ReservedByUserName") && !reader.IsDBNull(reader.GetOrdinal("ReservedByUserName")))
                reservedBy = reader["ReservedByUserName"].ToString();
            if (reader.HasColumn("LastUserName") && !reader.IsDBNull(reader.GetOrdinal("LastUserName")))
                lastBy = reader["LastUserName"].ToString();

            // BatchUserNames takes the four names in its constructor. The object built here is
            // what gets returned as the Batch.
            var batch = new BatchUserNames(createdBy, approvedBy, reservedBy, lastBy);

            // Every field after this is set only when its column isn't DBNull. A null column
            // leaves the property at the value the constructor gave it.
            if (!reader.IsDBNull(reader.GetOrdinal("CreatedByUserId")))
                batch.CreatedByUserId = Convert.ToInt32(reader["CreatedByUserId"]);
            if (!reader.IsDBNull(reader.GetOrdinal("SectionId")))
                batch.SectionId = Convert.ToInt64(reader["SectionId"]);
            // Name and Id use the shared column-name constants, so they follow any change to
            // BatchNameColumnName or BatchIdColumnName.
            if (!reader.IsDBNull(reader.GetOrdinal(BatchNameColumnName)))
                batch.Name = reader[BatchNameColumnName].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal(BatchIdColumnName)))
                batch.Id = Convert.ToInt64(reader[BatchIdColumnName]);
            if (!reader.IsDBNull(reader.GetOrdinal("DateCreated")))
                batch.DateCreated = Convert.ToDateTime(reader["DateCreated"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ItemCount")))
                batch.ItemCount = Convert.ToInt32(reader["ItemCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("InReviewCount")))
                batch.InReviewCount = Convert.ToInt32(reader["InReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCount")))
                batch.IncludeCount = Convert.ToInt32(reader["IncludeCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ExcludeCount")))
                batch.ExcludeCount = Convert.ToInt32(reader["ExcludeCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CompleteCount")))
                batch.CompleteCount = Convert.ToInt32(reader["CompleteCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CapturedCount")))
                batch.CapturedCount = Convert.ToInt32(reader["CapturedCount"]);
            // Amounts go through Convert.ToDecimal and counts through Convert.ToInt32, so numeric
            // column types that convert (for example money or bigint) still map.
            if (!reader.IsDBNull(reader.GetOrdinal("ItemAmount")))
                batch.ItemAmount = Convert.ToDecimal(reader["ItemAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("InReviewAmount")))
                batch.InReviewAmount = Convert.ToDecimal(reader["InReviewAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IncludeAmount")))
                batch.IncludeAmount = Convert.ToDecimal(reader["IncludeAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ExcludeAmount")))
                batch.ExcludeAmount = Convert.ToDecimal(reader["ExcludeAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CompleteAmount")))
                batch.CompleteAmount = Convert.ToDecimal(reader["CompleteAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemAmount")))
                batch.CheckItemAmount = Convert.ToDecimal(reader["CheckItemAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemCount")))
                batch.CheckItemCount = Convert.ToInt32(reader["CheckItemCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("NonCheckItemCount")))
                batch.NonCheckItemCount = Convert.ToInt32(reader["NonCheckItemCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("NonCheckItemAmount")))
                batch.NonCheckItemAmount = Convert.ToDecimal(reader["NonCheckItemAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CouponCount")))
                batch.CouponCount = Convert.ToInt32(reader["CouponCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CouponAmount")))
                batch.CouponAmount = Convert.ToDecimal(reader["CouponAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemInReviewCount")))
                batch.CheckItemInReviewCount = Convert.ToInt32(reader["CheckItemInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemIncludeCount")))
                batch.CheckItemIncludeCount = Convert.ToInt32(reader["CheckItemIncludeCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemExcludeCount")))
                batch.CheckItemExcludeCount = Convert.ToInt32(reader["CheckItemExcludeCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemCompleteCount")))
                batch.CheckItemCompleteCount = Convert.ToInt32(reader["CheckItemCompleteCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("MicrExceptionInReviewCount")))
                batch.MicrExceptionInReviewCount = Convert.ToInt32(reader["MicrExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("AmountExceptionInReviewCount")))
                batch.AmountExceptionInReviewCount = Convert.ToInt32(reader["AmountExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ImageExceptionInReviewCount")))
                batch.ImageExceptionInReviewCount = Convert.ToInt32(reader["ImageExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("AmountExceptionInReviewCount")))
                batch.AmountExceptionInReviewCount = Convert.ToInt32(reader["AmountExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("AccountExceptionInReviewCount")))
                batch.AccountExceptionInReviewCount = Convert.ToInt32(reader["AccountExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("DuplicateExceptionInReviewCount")))
                batch.DuplicateExceptionInReviewCount = Convert.ToInt32(reader["DuplicateExceptionInReviewCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("TransactionCount")))
                batch.TransactionCount = Convert.ToInt32(reader["TransactionCount"]);
            // CalculationStatus stays an int on the model, matching the Int32 parameter Save
            // sends.
            if (!reader.IsDBNull(reader.GetOrdinal("CalculationStatus")))
                batch.CalculationStatus = Convert.ToInt32(reader["CalculationStatus"]);
            if (!reader.IsDBNull(reader.GetOrdinal("DateCalculated")))
                batch.DateCalculated = Convert.ToDateTime(reader["DateCalculated"]);
            if (!reader.IsDBNull(reader.GetOrdinal("IsRemittance")))
                batch.IsRemittance = Convert.ToBoolean(reader["IsRemittance"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ApprovedDate")))
                batch.ApprovedDate = Convert.ToDateTime(reader["ApprovedDate"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ApprovedByUserId")))
                batch.ApprovedByUserId = Convert.ToInt32(reader["ApprovedByUserId"]);
            // Stored integers are cast straight to BatchType here, and to BatchStatus below,
            // mirroring how Save writes them.
            if (!reader.IsDBNull(reader.GetOrdinal("BatchType")))
                batch.BatchType = (BatchType)Convert.ToInt32(reader["BatchType"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CheckTypeId")))
                batch.CheckTypeId = Convert.ToInt32(reader["CheckTypeId"]);
            // Text columns use ToString() on the raw value, which leaves them unchanged when they
            // hold strings.
            if (!reader.IsDBNull(reader.GetOrdinal("Company")))
                batch.Company = reader["Company"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("DeskCode")))
                batch.DeskCode = reader["DeskCode"].ToString();
            if (!reader.IsDBNull(reader.GetOrdinal("ReservedByUserId")))
                batch.ReservedByUserId = Convert.ToInt32(reader["ReservedByUserId"]);
            if (!reader.IsDBNull(reader.GetOrdinal("Status")))
                batch.Status = (BatchStatus)Convert.ToInt32(reader["Status"]);
            if (!reader.IsDBNull(reader.GetOrdinal("LastUserId")))
                batch.LastUserId = Convert.ToInt32(reader["LastUserId"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ControlItemAmount")))
                batch.ControlItemAmount = Convert.ToDecimal(reader["ControlItemAmount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("ControlItemCount")))
                batch.ControlItemCount = Convert.ToInt32(reader["ControlItemCount"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemCount1")))
                batch.CurrencyCheckItemCount1 = Convert.ToInt32(reader["CurrencyCheckItemCount1"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemCountNot1")))
                batch.CurrencyCheckItemCountNot1 = Convert.ToInt32(reader["CurrencyCheckItemCountNot1"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemCount2")))
                batch.CurrencyCheckItemCount2 = Convert.ToInt32(reader["CurrencyCheckItemCount2"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemCount3")))
                batch.CurrencyCheckItemCount3 = Convert.ToInt32(reader["CurrencyCheckItemCount3"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemAmount1")))
                batch.CurrencyCheckItemAmount1 = Convert.ToDecimal(reader["CurrencyCheckItemAmount1"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemAmountNot1")))
                batch.CurrencyCheckItemAmountNot1 = Convert.ToDecimal(reader["CurrencyCheckItemAmountNot1"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemAmount2")))
                batch.CurrencyCheckItemAmount2 = Convert.ToDecimal(reader["CurrencyCheckItemAmount2"]);
            if (!reader.IsDBNull(reader.GetOrdinal("CurrencyCheckItemAmount3")))
                batch.CurrencyCheckItemAmount3 = Convert.ToDecimal(reader["CurrencyCheckItemAmount3"]);

            // The mapper has no side effects beyond the new object, so it is static and shared by
            // every read method.
            return batch;
        }

        /// <summary>
        /// Reorders batches in memory by each entry of criteria.OrderBy in turn: the first entry is
        /// the primary key and later ones break ties. Any exception during sorting returns the
        /// input list as it was.
        /// </summary>
        private List<Batch> SortByCriteria(List<Batch> batches, BatchCriteria criteria)
        {
            try
            {
                // With no ordering requested, the list keeps the order the procedure returned.
                if (criteria.OrderBy != null && criteria.OrderBy.Count > 0)
                {
                    // First pass: for each batch-type ordering in the criteria, a rank is written
                    // into InternalBatchTypeOrder on the batch objects themselves, and the second
                    // pass sorts on it descending.
                    foreach (BatchOrderBy sortBy in criteria.OrderBy)
                    {
                        if (sortBy == BatchOrderBy.BatchTypeHoldVirtualStandard || sortBy == BatchOrderBy.BatchTypeHoldOnTop)
                        {
                            foreach (Batch batch in batches)
                            {
                                if (sortBy == BatchOrderBy.BatchTypeHoldVirtualStandard)
                                {
                                    // Hold 3, Virtual 2, Standard 1. Sorted descending, this puts
                                    // Hold batches first, then Virtual, then Standard.
                                    if (batch.BatchType == BatchType.Hold)
                                        batch.InternalBatchTypeOrder = 3;
                                    if (batch.BatchType == BatchType.Virtual)
                                        batch.InternalBatchTypeOrder = 2;
                                    if (batch.BatchType == BatchType.Standard)
                                        batch.InternalBatchTypeOrder = 1;
                                }
                                else if (sortBy == BatchOrderBy.BatchTypeHoldOnTop)
                                {
                                    // Only Hold batches are ranked here (3). Other types keep
                                    // whatever InternalBatchTypeOrder they already had, so Hold
                                    // batches come first when those values are lower.
                                    if (batch.BatchType == BatchType.Hold)
                                        batch.InternalBatchTypeOrder = 3;
                                }
                                else
                                {
                                    batch.InternalBatchTypeOrder = 0;
                                }
                            }
                        }
                    }

                    // count marks the position in OrderBy: position 0 starts the ordering with
                    // OrderBy/OrderByDescending, and later positions chain ThenBy/ThenByDescending
                    // onto it.
                    int count = 0;
                    IOrderedEnumerable<Batch> list = null;
                    foreach (BatchOrderBy orderBy in criteria.OrderBy)
                    {
                        switch (orderBy)
                        {
                            // Example with OrderBy [BatchTypeHoldVirtualStandard,
                            // CreateDateAscending]: Hold batches come first, then Virtual, then
                            // Standard, and within each group the oldest DateCreated comes first.
                            case BatchOrderBy.CreateDateAscending:
                                if (count == 0)
                                    list = batches.OrderBy(x => x.DateCreated.GetValueOrDefault());
                                else
                                    list = list.ThenBy(x => x.DateCreated.GetValueOrDefault());
                                break;
                            case BatchOrderBy.CreateDateDescending:
                                if (count == 0)
                                    list = batches.OrderByDescending(x => x.DateCreated.GetValueOrDefault());
                                else
                                    list = list.ThenByDescending(x => x.DateCreated.GetValueOrDefault());
                                break;
                            case BatchOrderBy.BatchTypeHoldVirtualStandard:
                            case BatchOrderBy.BatchTypeHoldOnTop:
                                // Both batch-type orderings sort on the rank from the first pass,
                                // in descending order.
                                if (count == 0)
                                    list = batches.OrderByDescending(x => x.InternalBatchTypeOrder);
                                else
                                    list = list.ThenByDescending(x => x.InternalBatchTypeOrder);
                                break;
                            case BatchOrderBy.StatusAscending:
                                if (count == 0)
                                    list = batches.OrderBy(x => x.Status.GetValueOrDefault());
                                else
                                    list = list.ThenBy(x => x.Status.GetValueOrDefault());
                                break;
                        }

                        count++;
                    }

                    // LINQ ordering is deferred, so the sort actually runs here in ToList.
                    // List.OrderBy is a stable sort, so batches with equal keys keep the
                    // procedure's order.
                    if (list != null)
                        batches = list.ToList();
                }
            }
            catch (Exception)
            {
                // Just swallow the sorting exception and return the batches un-sorted
            }

            // Either the newly sorted list or the original reference when nothing was ordered or
            // sorting threw.
            return batches;
        }
        #endregion Private methods
    }
}
