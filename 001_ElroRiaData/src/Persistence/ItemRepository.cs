/*
 * Reads and writes item rows through stored procedures, opening one short-lived
 * SqlDatabaseProvider inside a using block per public call, so no connection outlives a method.
 * Every read that builds full items takes one path: LoadOrdinalsByNameForItem records which known
 * columns the result set carries, and the private Get(reader, ordinals) fills an Item from the
 * columns that are present and not null, then builds its ItemContext from the same row. Lists of
 * ids, statuses or items go to the database as table-valued parameters. The exception is when the
 * provider reports column encryption: inserts, saves and duplicate checks then bulk-copy the item
 * table to a staging table and pass that table's name instead. Some filtering runs in memory after
 * the query, and the one logger field carries audit settings that some methods change and leave
 * set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// DAL for item entity.
    /// </summary>
    public class ItemRepository : BaseRepository
    {
        #region Public Constants
        /// <summary>
        /// Result-set column names. LoadOrdinalsByNameForItem and Get look columns up by these
        /// exact strings, so a constant must match the name the procedures return or the field is
        /// silently skipped. Most of them map onto Item properties. BatchName, ApprovedDate-related
        /// and user-name columns are also read by GetItemCounts and GetItemImageInfo.
        /// </summary>
        public const string ItemIdColumnName = "Id";
        public const string BatchIdColumnName = "BatchId";
        public const string SectionIdColumnName = "SectionId"; 
        public const string SectionCodeColumnName = "SectionCode";
        public const string ItemIdentifierColumnName = "ItemIdentifier";
        public const string DepositAccountIdColumnName = "DepositAccountId";
        public const string DepositAccountColumnName = "DepositAccount";
        public const string CustomerIdentifierColumnName = "CustomerIdentifier";
        public const string CheckTypeNameColumnName = "CheckTypeName";
        public const string ItemDateColumnName = "ItemDate";
        public const string ItemDateConfColumnName = "ItemDateConf";
        public const string DateAddedColumnName = "DateAdded";
        public const string SequenceColumnName = "Sequence";
        public const string FrontImagePathColumnName = "FrontImagePath";
        public const string FrontImageIndexColumnName = "FrontImageIndex";
        public const string RearImagePathColumnName = "RearImagePath";
        public const string RearImageIndexColumnName = "RearImageIndex";
        public const string MicrLineColumnName = "MicrLine";
        public const string ScannerMicrLineColumnName = "ScannerMicrLine";
        public const string AmpLibMicrLineConfColumnName = "AmpLibMicrLineConf";
        public const string AmpLibMicrOkColumnName = "AmpLibMicrOk";
        public const string AmpLibImagesOkColumnName = "AmpLibImagesOk";
        public const string AmpLibImagesTooDarkColumnName = "AmpLibImagesTooDark";
        public const string AmpLibImagesTooLightColumnName = "AmpLibImagesTooLight";
        public const string AmpLibImagesNotSizeColumnName = "AmpLibImagesNotSize";
        public const string AmpLibImageRearMissingColumnName = "AmpLibImageRearMissing";
        public const string AmpLibImageFrontMissingColumnName = "AmpLibImageFrontMissing";
        public const string AmountColumnName = "Amount";
        public const string RoutingNumberColumnName = "RoutingNumber";
        public const string AccountColumnName = "Account";
        public const string CheckNumberColumnName = "CheckNumber";
        public const string AuxOnUsColumnName = "AuxOnUs";
        public const string OnUsColumnName = "OnUs";
        public const string EpcColumnName = "Epc";
        public const string ItemTypeColumnName = "ItemType";
        public const string ItemStatusColumnName = "ItemStatus";
        public const string ItemStatusReasonColumnName = "ItemStatusReason";
        public const string ImageFocusColumnName = "ImageFocus";
        public const string MicrFocusColumnName = "MicrFocus";
        public const string AmountFocusColumnName = "AmountFocus";
        public const string ErrorFocusColumnName = "ErrorFocus";
        public const string ReviewDateTimeColumnName = "ReviewDateTime";
        public const string DuplicateIdColumnName = "DuplicateId";
        public const string BranchColumnName = "Branch";
        public const string VerifyMicrLineColumnName = "VerifyMicrLine";
        public const string VerifyMicrLineConfColumnName = "VerifyMicrLineConf";
        public const string CARColumnName = "CAR";
        public const string CARConfColumnName = "CARConf";
        public const string LARColumnName = "LAR";
        public const string LARConfColumnName = "LARConf";
        public const string SerialColumnName = "Serial";
        public const string SerialConfColumnName = "SerialConf";
        public const string SignatureExistsColumnName = "SignatureExists";
        public const string SignatureExistsConfColumnName = "SignatureExistsConf";
        public const string PayeeNameColumnName = "PayeeName";
        public const string PayeeNameConfColumnName = "PayeeNameConf";
        public const string PayeeAccountColumnName = "PayeeAccount";
        public const string PayorNameColumnName = "PayorName";
        public const string PayorNameConfColumnName = "PayorNameConf";
        public const string ReviewUserIdColumnName = "ReviewUserId";
        public const string LastAccessUserIdColumnName = "LastAccessUserId";
        public const string CouponItemIdColumnName = "CouponItemId";
        public const string InputFrontImagePathColumnName = "InputFrontImagePath";
        public const string InputRearImagePathColumnName = "InputRearImagePath";
        public const string CustomReferenceColumnName = "CustomReference";
        public const string TransactionIdColumnName = "TransactionId";
        public const string CashEquivalentTypeColumnName = "CashEquivalentType";
        public const string IsForeignColumnName = "IsForeign";
        public const string IsSendBackColumnName = "IsSendBack";
        public const string FrontImageExtractPathColumnName = "FrontImageExtractPath";
        public const string RearImageExtractPathColumnName = "RearImageExtractPath";
        public const string FileIdColumnName = "FileId";
        public const string CurrencyColumnName = "Currency";
        public const string TranscodeColumnName = "Transcode";
        public const string TransactionNameColumnName = "TransactionName";
        public const string BatchNameColumnName = "BatchName";
        public const string BatchCreateDateColumnName = "BatchCreateDate";
        public const string BatchApprovedDateColumnName = "BatchApprovedDate";
        public const string BatchApprovedUserColumnName = "BatchApprovedUser";
        public const string BatchStatusColumnName = "BatchStatus";
        public const string PolicyAccountColumnName = "PolicyAccount";
        /// <summary>
        /// Filename and FileDateCreated are declared here but are neither registered in
        /// LoadOrdinalsByNameForItem nor read by Get, so an Item built here never carries them.
        /// </summary>
        public const string FilenameColumnName = "Filename";
        public const string FileDateCreatedColumnName = "FileDateCreated";
        public const string InUseUserIdColumnName = "InUseUserId";
        public const string InUseUserNameColumnName = "InUseUserName";
        public const string ReviewUserNameColumnName = "ReviewUserName";
        public const string LastAccessUserNameColumnName = "LastAccessUserName";
        public const string DuplicateSequenceColumnName = "DuplicateSequence";
        /// <summary>
        /// The custom columns are optional in every result set. Get reads each one only when the
        /// reader reports the column, so procedures that do not return them still map cleanly.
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


        #endregion

        #region Private Constants
        /// <summary>
        /// Stored procedure names used by the methods below. Each is run with
        /// CommandType.StoredProcedure, so a name must match the database object exactly, including
        /// the encrypted variants that take a staging table name instead of a table-valued
        /// parameter.
        /// </summary>
        private const string GetItemProcedure = "spItemGet";
        private const string AddItemProcedure = "spItemAdd";
        private const string AddItemEncryptedProcedure = "spItemAddEncrypted";
        private const string SaveItemProcedure = "spItemUpdate";
        private const string SaveItemEncryptedProcedure = "spItemUpdateEncrypted";
        private const string DeleteItemProcedure = "spItemDelete";
        /// <summary>
        /// Run as a stored procedure by LookupId, with the id coming back through a ReturnValue
        /// parameter rather than a result set.
        /// </summary>
        private const string ItemLookupIdFunction = "fnItemLookupId";
        /// <summary>
        /// Table-valued parameter names. Each is passed with SqlDbType.Structured together with the
        /// SQL type name given at the AddParameter call ("ItemTableType", "IntegerTableType" or
        /// "BigIntegerTableType"), and that type name must exist in the database.
        /// </summary>
        private const string ItemsTableTypeParameterName = "@itemList";
        private const string GetItemByStatusAndBatchProcedure = "spItemGetByStatusAndBatch";
        private const string ItemStatusListParameterName = "@itemStatusList";
        private const string GetItemForReviewProcedure = "spItemGetForReview";
        private const string GetDuplicateItemsProcedure = "spItemGetDuplicates";
        private const string GetDuplicateItemsEncryptedProcedure = "spItemGetDuplicatesEncrypted";
        private const string UpdateStatusByFile = "spItemUpdateStatusByFile";
        private const string UpdateStatusByItemId = "spItemUpdateStatus";
        private const string UpdateStatusAndFocusByItemId = "spItemUpdateStatusAndFocus";
        private const string ItemIdListParameterName = "@itemIdList";
        private const string BatchIdListParameterName = "@batchIdList";
        /// <summary>
        /// Added only when a currency other than CurrencyType.NotSet is requested; otherwise the
        /// parameter is left off and the procedure's own default applies.
        /// </summary>
        private const string CurrencyParameterName = "@Currency";
        /// <summary>
        /// Added whenever an ICL format is given, independent of whether a currency parameter was
        /// added.
        /// </summary>
        private const string ICLFormatParameterName = "@ICLFormatType";
        private const string GetItemListProcedure = "spItemGetList";
        private const string ItemDayCount = "spItemDayCount";
        private const string GetItemsByCheckNumberAndAmount = "spItemGetByCheckNumberAndAmount";
        private const string GetItemCountsForStatusAndFocus = "spItemCounts";
        private const string GetStaleItemList = "spItemGetStaleList";
        private const string GetItemByStatusAndDateProcedure = "spItemGetByStatusAndDate";
        private const string UpdateStatusByItemIdentifier = "spItemUpdateStatusByIdentifier";
        private const string UpdateUserInfoByItemId = "spItemUpdateUsers";
        private const string GetItemImagesProcedure = "spItemGetImageInfoByBatch";
        private const string GetItemMaxId = "spItemGetMaxId";
        private const string GetItemByTransactionProcedure = "spItemGetByTransaction";
        private const string ResetOriginalTransactionIdsProcedure = "spItemResetOriginalTransactionIds";
        private const string UpdateStatusByBatch = "spItemUpdateStatusByBatch";
        private const string GetItemStatusProcedure = "spItemGetStatus";
        private const string GetItemCountByBatch = "spItemCountByBatch";
        private const string GetItemContext = "spItemGetContext";
        private const string GetItemForReviewWebProcedure = "spItemGetForReviewWeb";
        private const string GetItemByTransactionWebProcedure = "spItemGetByTransactionWeb";
        #endregion

        #region Private Members
        /// <summary>
        /// One logger per repository instance. Delete and the batch UpdateStatus set AuditType,
        /// UserID, Subject, LogEntry.Source and BatchId on it and never restore them, so later
        /// messages from the same instance carry those values.
        /// </summary>
        private Logger _logger = new Logger(AuditType.GeneralItem);        
        #endregion

        #region Constructors
        /// <summary>
        /// The connection string is kept by the base class and read through ConnectionString each
        /// time a method opens its own provider; the instance itself holds no open connection.
        /// </summary>
        public ItemRepository(string connectionString): base(connectionString)
        {
        }

        /// <summary>
        /// Uses whatever connection string the base class's parameterless constructor supplies.
        /// </summary>
        public ItemRepository():base()
        {

        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Gets an item.
        /// </summary>
        /// <param name="id"></param>
        /// <returns>Will return null if no item found with the id specified.</returns>
        public Item Get(long id)
        {
            // Stays null when CreateCommand yields no command or the procedure returns no row.
            Item rtn = null;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemProcedure, CommandType.StoredProcedure);
                // A null Command makes the method skip the query and return its initial value
                // instead of throwing; every database method in this class follows the same
                // pattern.
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    // The reader here is opened without CommandBehavior.CloseConnection; the
                    // connection is released when the using block disposes the provider.
                    using (var reader = sqlDb.Command.ExecuteReader())
                    {
                        //If both ordinals are -1 then they don't exist.
                        var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                        // Only the first row is mapped. Any further rows the procedure returns are
                        // ignored, so a duplicated id in the database would surface as just one
                        // item.
                        if (reader.Read())
                        {
                            // Ordinals were captured from the schema before Read, which is allowed
                            // because column metadata is available as soon as ExecuteReader
                            // returns.
                            rtn = Get(reader, ordinalsByName);
                        }
                    }
                }
            }
            return rtn;
        }

        /// <summary>
        /// Gets a list of items.
        /// </summary>
        /// <param name="itemIdList"></param>
        /// <returns>List of items contained in database. Empty list if not found or specified list had no items in it.</returns>
        public List<Item> Get(List<long> itemIdList)
        {
            var itemList = new List<Item>();

            // An empty id list returns an empty list without touching the database. A null list
            // throws NullReferenceException here.
            if (itemIdList.Count > 0)
            {
                // The ids are wrapped into a single-column table so the whole list travels in one
                // call rather than one query per id.
                var itemIdTable = new BigIntegerTableType(itemIdList);
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(GetItemListProcedure, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter(ItemIdListParameterName, SqlDbType.Structured, itemIdTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);

                        using (var reader = sqlDb.Command.ExecuteReader())
                        {
                            //If both ordinals are -1 then they don't exist.
                            var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                            // Items are added in the order the procedure returns rows, which need
                            // not match the order of itemIdList; ids with no row are simply
                            // absent.
                            while (reader.Read())
                            {
                                var item = Get(reader, ordinalsByName);
                                itemList.Add(item);
                            }
                        }
                    }
                }
            }

            return itemList;
        }

        /// <summary>
        /// Gets the id of the item by it's item identifier.
        /// </summary>
        /// <param name="itemIdentifier"></param>
        /// <returns></returns>
        public long? LookupId(string itemIdentifier)
        {
            long? rtn = null;

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(ItemLookupIdFunction, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // The identifier is sent as a varchar of length 36. A longer string is cut to
                    // 36 characters by the parameter, so it can only match on its first 36
                    // characters.
                    sqlDb.AddParameter(SqlParameterEx.CreateAsVarChar("@ItemIdentifier", itemIdentifier, 36,
                        ParameterDirection.Input));
                    // The id is delivered as the procedure's return value, not as a result row, so
                    // ExecuteNonQuery is enough to run it.
                    var idParam = SqlParameterEx.CreateAsBigInt("@rtn", null, ParameterDirection.ReturnValue);
                    sqlDb.AddParameter(idParam);

                    sqlDb.Command.ExecuteNonQuery();

                    // The return parameter is read only after ExecuteNonQuery has finished, when
                    // its value has been filled in.
                    rtn = idParam.ValueAsLong();
                }
            }
            return rtn;
        }
 
        /// <summary>
        /// Saves all items currently in the list using the current state of the item.  The user must make changes to the
        /// items in the list that they want to update in the database and then call this method.
        /// All items must have a valid id for them to be updated.
        /// </summary>
        /// <param name="itemList"></param>
        /// <returns>Number of items updated.</returns>
        public int Save(List<Item> itemList)
        {
            int totalItemsUpdated = 0;

            // Any item with Id of zero or less aborts the whole save before anything is written.
            // For example, ids [7, 0] throw here and neither item nor its deposit account is
            // saved.
            if (itemList.FindIndex(i => i.Id <= 0) >= 0)
            {
                throw new InvalidOperationException("Cannot update items.  Items in list do not have item id's.");
            }

            //Save the deposit accounts for the items.
            DepositAccountRepository depositAccountRepository = new DepositAccountRepository();
            // Deposit accounts are written first, by a separate repository, and only after the id
            // check has passed. The item rows are written afterwards on a different provider.
            depositAccountRepository.SaveDepositAccounts(itemList);

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // The provider's encryption setting picks the write path. Encrypted columns go
                // through a bulk-copied staging table; otherwise the items travel as an
                // ItemTableType parameter. Both return the count reported by the update.
                if (sqlDb.IsColumnEncryptionEnabled)
                {
                    totalItemsUpdated = SaveEncrypted(itemList, sqlDb);
                }
                else
                {
                    totalItemsUpdated = SaveNonEncrypted(itemList, sqlDb);
                }


            }
            return totalItemsUpdated;
        }

        /// <summary>
        /// Saves a list of item records as new item records in the database.
        /// </summary>
        /// <param name="itemList"></param>
        public void Insert(List<Item> itemList)
        {

            // The reverse of Save's check: any item with an Id above zero aborts the insert, so
            // only ids of zero or less are accepted. For example, ids [0, 0] insert, while ids [0,
            // 12] throw before any row is written.
            if (itemList.FindIndex(i => i.Id > 0) >= 0)
            {
                throw new InvalidOperationException("Cannot insert items.  Items in list are not new and already exist in the database (have id's).");
            }

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Both insert paths write the new database ids back onto the Item objects in
                // itemList, matching returned rows to items by position.
                if (sqlDb.IsColumnEncryptionEnabled)
                {
                    InsertEncrypted(itemList, sqlDb);
                }
                else
                {
                    InsertNonEncrypted(itemList, sqlDb);
                }
            }
        }

        /// <summary>
        /// Called to insert a single item into the database.
        /// </summary>
        /// <param name="item"></param>
        public void Insert(Item item)
        {
            // The caller's Item object is placed in the list, so after the insert its Id holds the
            // new database id.
            List<Item> itemList = new List<Item>();
            itemList.Add(item);
            Insert(itemList);
        }

        /// <summary>
        /// Saves a single item.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="reservationType"></param>
        /// <returns>Number of items updated.</returns>
        public int Save(Item item, ReservationType reservationType = ReservationType.NoRequirement)
        {
            // Both a null item and an item without a positive Id raise ArgumentNullException with
            // the same message, before any reservation check or database call.
            if (item == null || item.Id <= 0)
            {
                throw new ArgumentNullException("item", "Cannot save item (item is null.)");
            }

            //Release or require reservation.
            if (reservationType != ReservationType.NoRequirement)
            {
                ValidateReservation(item, reservationType);
            }


            List<Item> itemList = new List<Item>();
            itemList.Add(item);
            // Goes through the list Save, so the deposit account is also saved and the returned
            // count is whatever that method reports.
            return Save(itemList);
        }
 
        /// <summary>
        /// Gets items for a batch matching the search criteria.
        /// </summary>
        /// <param name="itemStatusList"></param>
        /// <param name="batchList"></param>
        /// <param name="itemTypes">List of item types to return. Default is to return all types.</param>
        /// <param name="currency">Currency type to limit return to.</param>
        /// <param name="iclFormat">ICL format type to limit. Non-null value requires non-null currency value.</param>
        /// <returns></returns>
        public List<Item> GetItemsForBatch(List<ItemStatus> itemStatusList, List<Batch> batchList, List<ItemType> itemTypes = null, CurrencyType? currency = null, IclFormatType? iclFormat = null)
        {
            var rtn = new List<Item>();

            // Statuses are sent as their integer values, so the procedure compares against the
            // stored int column.
            var dbStatusList = new List<int>(itemStatusList.Count);
            foreach (var status in itemStatusList)
            {
                dbStatusList.Add(Convert.ToInt32(status));
            }
            var statusListTable = new IntegerTableType(dbStatusList);

            // Only the batch ids are used; the rest of each Batch object plays no part in the
            // query. Null status or batch lists throw NullReferenceException before the database
            // is reached.
            var batchIdList = new List<long>(batchList.Count);
            foreach (var batch in batchList)
            {
                batchIdList.Add(batch.Id);
            }
            var batchIdListTable = new BigIntegerTableType(batchIdList);

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemByStatusAndBatchProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter(ItemStatusListParameterName, SqlDbType.Structured, statusListTable.IdTable, "IntegerTableType",
                            ParameterDirection.Input);

                    sqlDb.AddParameter(BatchIdListParameterName, SqlDbType.Structured, batchIdListTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);

                    // Null and CurrencyType.NotSet both mean no currency filter; the parameter is
                    // only added for a real currency.
                    if (currency != null && currency != CurrencyType.NotSet)
                    {
                        sqlDb.AddParameter(SqlParameterEx.CreateAsInt(CurrencyParameterName, (int)currency.Value, ParameterDirection.Input));
                    }
                    // The ICL format is added whenever it is non-null, whether or not a currency
                    // parameter was added above.
                    if (iclFormat != null)
                    {
                        sqlDb.AddParameter(SqlParameterEx.CreateAsInt(ICLFormatParameterName, (int)iclFormat.Value, ParameterDirection.Input));
                    }

                    // CloseConnection closes the connection as soon as the reader is disposed,
                    // before the provider itself is disposed.
                    using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        //If both ordinals are -1 then they don't exist.
                        var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                        while (reader.Read())
                        {
                            Item item = Get(reader, ordinalsByName);
                            rtn.Add(item);
                        }
                    }
                }
            }

            //Need to filter by item types if specified.  This is now done in post instead of in the stored procedure to simplify it.
            if(itemTypes != null && itemTypes.Count > 0)
            {
                // Type filtering happens in memory on the full result. For example, with itemTypes
                // holding only ItemType.Check, an item is kept only when its stored type equals
                // (int)ItemType.Check, and a row with no type is compared as 0. A null or empty
                // itemTypes keeps every row.
                rtn = rtn.Where(x => itemTypes.Any(y => x.ItemType.GetValueOrDefault() == (int)y)).ToList();
            }

            return rtn;
        }

        /// <summary>
        /// Wraps the first GetItemsForBatch and then drops foreign or send-back items on request.
        /// Its batch and status arguments come in the opposite order to the method it calls.
        /// </summary>
        public List<Item> GetItemsForBatch(
            List<Batch> batchList,
            List<ItemStatus> statusList,
            bool excludeForeignItems,
            bool excludeSendBackItems,
            List<ItemType> itemTypes = null,
            CurrencyType? currency = null,
            IclFormatType? iclFormat = null)
        {
            // The arguments are swapped back into the order the other overload expects (statuses
            // first, then batches).
            List<Item> returnItems = GetItemsForBatch(statusList, batchList, itemTypes, currency, iclFormat);


            //Exclude counter/foreign checks unless specified
            if (excludeForeignItems || excludeSendBackItems)
            {
                // Both flags can be set, in which case both removals run; with neither set the
                // list comes back unfiltered. Either way the same list is returned.
                if (excludeForeignItems)
                {
                    // Items whose IsForeign is null count as not foreign and are kept. The same
                    // holds for a null IsSendBack below.
                    returnItems.RemoveAll(i => i.IsForeign.GetValueOrDefault(false));
                }

                if (excludeSendBackItems)
                {
                    returnItems.RemoveAll(i => i.IsSendBack.GetValueOrDefault(false));
                }
                return returnItems;
            }

            return returnItems;
        }

        /// <summary>
        /// Same shape as GetItemsForBatch, but scoped by a date range instead of batches, and with
        /// no item-type post-filter.
        /// </summary>
        public List<Item> GetItems(List<ItemStatus> itemStatusList, DateTime dtStart, DateTime dtEnd, CurrencyType? currency, IclFormatType? iclFormat)
        {

            var rtn = new List<Item>();

            var dbStatusList = new List<int>(itemStatusList.Count);
            foreach (var status in itemStatusList)
            {
                dbStatusList.Add(Convert.ToInt32(status));
            }
            var statusListTable = new IntegerTableType(dbStatusList);

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemByStatusAndDateProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {

                    sqlDb.AddParameter(ItemStatusListParameterName, SqlDbType.Structured, statusListTable.IdTable, "IntegerTableType",
                            ParameterDirection.Input);

                    // Both dates are always sent; how the range bounds are compared is decided by
                    // the procedure.
                    sqlDb.AddParameter(SqlParameterEx.CreateAsDateTime("@StartDate", dtStart));
                    sqlDb.AddParameter(SqlParameterEx.CreateAsDateTime("@EndDate", dtEnd));

                    // NotSet is treated the same as null, so the currency filter is left off.
                    if (currency != null && currency != CurrencyType.NotSet)
                    {
                        sqlDb.AddParameter(SqlParameterEx.CreateAsInt(CurrencyParameterName, (int)currency.Value, ParameterDirection.Input));
                    }
                    if(iclFormat != null)
                    {
                        sqlDb.AddParameter(SqlParameterEx.CreateAsInt(ICLFormatParameterName, (int)iclFormat.Value, ParameterDirection.Input));
                    }

                    using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        //If both ordinals are -1 then they don't exist.
                        var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                        while (reader.Read())
                        {
                            Item item = Get(reader, ordinalsByName);
                            rtn.Add(item);
                        }
                    }
                }
            }

            return rtn;


        }


        /// <summary>
        /// Gets a list of items that have been processing for over a certain time threshold.
        /// No criteria is used other than item status and date. It is up to the caller to filter
        /// out unwanted items.
        /// </summary>
        /// <param name="thresholdSecs">Time in seconds between current time (this is determined by the database
        /// and not the current application.</param>
        /// <returns>List of tuples with ItemID and Sequence Number listed in the tuple. Up to 100 items are returned.</returns>
        public List<Tuple<long,long>> GetStaleItems(int thresholdSecs, ItemStatus itemStatus)
        {
            var rtn = new List<Tuple<long, long>>();
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetStaleItemList, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // The row count is fixed at 100 here, so a caller sees at most 100 stale items
                    // per call and must call again for more.
                    sqlDb.AddParameter(SqlParameterEx.CreateAsInt("@Top", 100, ParameterDirection.Input));
                    sqlDb.AddParameter(SqlParameterEx.CreateAsInt("@ThresholdSecs", thresholdSecs, ParameterDirection.Input));
                    // The status is sent as its integer value, and thresholdSecs is passed through
                    // as given.
                    sqlDb.AddParameter(SqlParameterEx.CreateAsInt("@ItemStatus", (int)itemStatus, ParameterDirection.Input));

                    using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        while (reader.Read())
                        {
                            // Id and Sequence are read by name and converted without a null check.
                            // A DBNull in either column makes Convert.ToInt64 throw
                            // InvalidCastException.
                            var itemId = Convert.ToInt64(reader[ItemIdColumnName]);
                            var sequence = Convert.ToInt64(reader[SequenceColumnName]);
                            rtn.Add(new Tuple<long, long>(itemId, sequence));
                        }
                    }
                }
            }

            return rtn;
        }

        /// <summary>
        /// Gets checks for review.
        /// </summary>
        /// <param name="criteria"></param>
        /// <returns></returns>
        public List<Item> GetForReview(ItemCriteria criteria)
        {
            var returnList = new List<Item>();

            // Any failure is logged with the procedure name and rethrown with throw;, which keeps
            // the original stack trace for the caller.
            try
            {
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(GetItemForReviewProcedure, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        // Each optional criterion becomes a parameter only when set, so an unset
                        // value is left to the procedure's default rather than sent as NULL.
                        if (criteria.BatchId.HasValue)
                        {
                            sqlDb.AddParameter("@BatchId", DbType.Int64, criteria.BatchId,
                                ParameterDirection.Input);
                        }
                        if (criteria.FileId.HasValue)
                        {
                            sqlDb.AddParameter("@FileId", DbType.Int64, criteria.FileId,
                                ParameterDirection.Input);
                        }
                        if (criteria.TransactionId.HasValue)
                        {
                            sqlDb.AddParameter("@TransactionId", DbType.Int64, criteria.TransactionId,
                                ParameterDirection.Input);
                        }
                        // ItemStatus.NoStatus is treated like null, so no status filter is sent.
                        if (criteria.ItemStatus != null && criteria.ItemStatus != ItemStatus.NoStatus)
                        {
                            sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)criteria.ItemStatus,
                                ParameterDirection.Input);
                        }
                        if (criteria.ItemType != null)
                        {
                            sqlDb.AddParameter("@ItemType", DbType.Int32, (int)criteria.ItemType,
                                ParameterDirection.Input);
                        }
                        if (criteria.Currency != null && criteria.Currency != CurrencyType.NotSet)
                        {
                            sqlDb.AddParameter(CurrencyParameterName, DbType.Int32, (int)criteria.Currency,
                                ParameterDirection.Input);
                        }
                        // ExcludeRejects is passed through only when the caller set it, as either
                        // true or false.
                        if (criteria.ExcludeRejects != null)
                        {
                            sqlDb.AddParameter("@ExcludeRejects", DbType.Boolean, criteria.ExcludeRejects,
                                ParameterDirection.Input);
                        }
                        // The focus flags are always sent, and a null flag is sent as false.
                        sqlDb.AddParameter("@FocusOnImage", DbType.Boolean, criteria.FocusOnImage ?? false,
                            ParameterDirection.Input);
                        sqlDb.AddParameter("@FocusOnMicr", DbType.Boolean, criteria.FocusOnMicr ?? false,
                            ParameterDirection.Input);
                        sqlDb.AddParameter("@FocusOnAmount", DbType.Boolean, criteria.FocusOnAmount ?? false,
                            ParameterDirection.Input);

                        //If using error filtering on entry, then set the error focus flag.
                        if(IsErrorFilteringSet(criteria))
                        {
                            criteria.FocusOnError = true;
                        }
                        // IsErrorFilteringSet may add entries to criteria.ErrorFocusFilters and
                        // this step may set FocusOnError to true, both on the caller's own
                        // criteria object. A reused criteria object therefore keeps error
                        // filtering switched on. It is never switched back to false here.
                        sqlDb.AddParameter("@FocusOnError", DbType.Boolean, criteria.FocusOnError ?? false,
                            ParameterDirection.Input);

                        // These range selects are only intended to be used by
                        // Reject Repair. When this range script is used, we will
                        // ignore the filter criteria above and grab the range.
                        sqlDb.AddParameter("@SequenceTo", DbType.Int64, criteria.SequenceTo, ParameterDirection.Input);
                        sqlDb.AddParameter("@SequenceFrom", DbType.Int64, criteria.SequenceFrom, ParameterDirection.Input);
                        // OrderBy and OrderAsc are always sent; the sort is done by the procedure.
                        sqlDb.AddParameter("@OrderBy", DbType.Int32, (int)criteria.OrderBy, ParameterDirection.Input);
                        sqlDb.AddParameter("@Asc", DbType.Boolean, criteria.OrderAsc, ParameterDirection.Input);

                        using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                        {
                            //If both ordinals are -1 then they don't exist.
                            var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                            while (reader.Read())
                            {
                                var item = Get(reader, ordinalsByName);
                                returnList.Add(item);
                            }
                        }
                    }

                }
                // The error-focus post-filter runs only on a non-empty result. It narrows the
                // result only when ErrorFocusFilters has entries; a FocusOnError of true with no
                // filters leaves the list unchanged.
                if (returnList.Count > 0)
                {
                    //If filtering results based on assigned error, then further post-filter here.
                    if (criteria.FocusOnError.GetValueOrDefault(false))
                    {
                        returnList = FilterErrorFocus(returnList, criteria);
                    }
                }

            }
            catch (Exception ex)
            {
                _logger.LogErrorMessage(ex, String.Format("Error getting item for review. ({0})", GetItemForReviewProcedure));
                throw;
            }


            return returnList;
        }

        /// <summary>
        /// Gets checks for review.
        /// </summary>
        /// <param name="criteria"></param>
        /// <param name="includePolicyAccountText">True to include text for policy accounts.</param>
        /// <returns></returns>
        public List<Item> GetForReviewWeb(ItemWebCriteria criteria, bool includePolicyAccountText = false)
        {
            // Differs from GetForReview in several ways: it runs the web procedure, sends no
            // ExcludeRejects or sequence range, can attach policy accounts, and can drop checks
            // after the query.
            var returnList = new List<Item>();

            try
            {
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(GetItemForReviewWebProcedure, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        if (criteria.BatchId.HasValue)
                        {
                            sqlDb.AddParameter("@BatchId", DbType.Int64, criteria.BatchId,
                                ParameterDirection.Input);
                        }
                        if (criteria.FileId.HasValue)
                        {
                            sqlDb.AddParameter("@FileId", DbType.Int64, criteria.FileId,
                                ParameterDirection.Input);
                        }
                        if (criteria.TransactionId.HasValue)
                        {
                            sqlDb.AddParameter("@TransactionId", DbType.Int64, criteria.TransactionId,
                                ParameterDirection.Input);
                        }
                        if (criteria.ItemStatus != null && criteria.ItemStatus != ItemStatus.NoStatus)
                        {
                            sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)criteria.ItemStatus,
                                ParameterDirection.Input);
                        }
                        if (criteria.ItemType != null)
                        {
                            sqlDb.AddParameter("@ItemType", DbType.Int32, (int)criteria.ItemType,
                                ParameterDirection.Input);
                        }
                        if (criteria.Currency != null && criteria.Currency != CurrencyType.NotSet)
                        {
                            sqlDb.AddParameter(CurrencyParameterName, DbType.Int32, (int)criteria.Currency,
                                ParameterDirection.Input);
                        }

                        sqlDb.AddParameter("@FocusOnImage", DbType.Boolean, criteria.FocusOnImage ?? false,
                            ParameterDirection.Input);
                        sqlDb.AddParameter("@FocusOnMicr", DbType.Boolean, criteria.FocusOnMicr ?? false,
                            ParameterDirection.Input);
                        sqlDb.AddParameter("@FocusOnAmount", DbType.Boolean, criteria.FocusOnAmount ?? false,
                            ParameterDirection.Input);

                        //If using error filtering on entry, then set the error focus flag.
                        if (IsErrorFilteringSet(criteria))
                        {
                            criteria.FocusOnError = true;
                        }
                        sqlDb.AddParameter("@FocusOnError", DbType.Boolean, criteria.FocusOnError ?? false,
                            ParameterDirection.Input);

                        sqlDb.AddParameter("@OrderBy", DbType.Int32, (int)criteria.OrderBy, ParameterDirection.Input);
                        sqlDb.AddParameter("@Asc", DbType.Boolean, criteria.OrderAsc, ParameterDirection.Input);

                        using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                        {
                            //If both ordinals are -1 then they don't exist.
                            var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                            while (reader.Read())
                            {
                                var item = Get(reader, ordinalsByName);
                                returnList.Add(item);
                            }
                        }
                    }
                }

                // Policy accounts are looked up for the check items before checks may be removed
                // below, so the lookup can include items that are not returned.
                if (includePolicyAccountText)
                {
                    GetPolicyAccountsForItems(returnList);
                }


                //If searching for checks and check rules, then remove the "other" item type's from result list.
                if (criteria.CheckTypeAllNonChecks)
                {
                    // Every item whose type equals ItemType.Check is removed. Items with a null
                    // type are kept, because null does not equal the check value.
                    returnList.RemoveAll(i => i.ItemType == (int)ItemType.Check);
                }

                if (returnList.Count > 0)
                {
                    //If filtering results based on assigned error, then further post-filter here.
                    if (criteria.FocusOnError.GetValueOrDefault(false))
                    {
                        // Runs after the check removal, so error-focus matching only sees the
                        // remaining items.
                        returnList = FilterErrorFocus(returnList, criteria);
                    }
                }

            }
            catch (Exception ex)
            {
                _logger.LogErrorMessage(ex, String.Format("Error getting item for review (web). ({0})", GetItemForReviewWebProcedure));
                throw;
            }


            return returnList;
        }
        
        /// <summary>
        /// Gets all items in the specified transaction, sorted by sequence descending.  Caller will need to sort as needed.
        /// </summary>
        /// <param name="transactionId"></param>
        /// <returns></returns>
        public List<Item> GetItemsByTransactionWeb(long transactionId, bool includePolicyAccountText = false)
        {
            // Rows come back in the order the procedure returns them; this method applies no
            // sorting of its own.
            var items = new List<Item>();
            try
            {
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(GetItemByTransactionWebProcedure, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter("@TransactionId", DbType.Int64, transactionId,
                            ParameterDirection.Input);

                        using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                        {
                            //If both ordinals are -1 then they don't exist.
                            var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                            while (reader.Read())
                            {
                                var item = Get(reader, ordinalsByName);
                                items.Add(item);
                            }
                        }
                    }
                }

                // Only check items get policy account text. Other items keep whatever
                // Context.Policies their ItemContext was built with.
                if (includePolicyAccountText)
                {
                    GetPolicyAccountsForItems(items);
                }
            }
            catch (Exception ex)
            {
                _logger.LogErrorMessage(ex, String.Format("Error getting items in transaction (web). ({0}, transaction id: {1})", GetItemByTransactionWebProcedure, transactionId));
                throw;
            }

            return items;
        }

        /// <summary>
        /// Deletes all the item references by the list of item id's.
        /// </summary>
        /// <param name="itemIdList"></param>
        /// <param name="userId">The user performing the delete action.</param>
        /// <param name="logDelete">True to log the delete (default).</param>
        /// <returns>The number of items deleted.</returns>
        public int Delete(List<long> itemIdList, int userId, bool logDelete = true)
        {
            // Stays 0 if the call fails before the output parameter is read, since the catch below
            // logs the error and returns without rethrowing.
            int itemsDeleted = 0;
            try
            {
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    // The id list goes to the procedure as one table, so every listed id is
                    // deleted in a single call.
                    var itemIdTable = new BigIntegerTableType(itemIdList);
                    sqlDb.CreateCommand(DeleteItemProcedure, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter(ItemIdListParameterName, SqlDbType.Structured, itemIdTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);
                        sqlDb.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
                        // The initial value 0 is only a placeholder; the procedure fills the count
                        // into this output parameter.
                        sqlDb.AddParameter("@itemsDeleted", DbType.Int32, itemsDeleted, ParameterDirection.Output);

                        sqlDb.Command.ExecuteNonQuery();

                        // The output is cast straight to int, so a DBNull here throws
                        // InvalidCastException. The catch below then turns that into a logged
                        // error and a returned 0.
                        itemsDeleted = (int)sqlDb.Command.Parameters["@itemsDeleted"].Value;
                        if (logDelete)
                        {
                            // These settings stay on the shared logger after this call, so later
                            // log messages from this instance are still tagged as deletes by this
                            // user.
                            _logger.AuditType = AuditType.Delete;
                            _logger.UserID = userId;
                            _logger.Subject = "Item(s) deleted";
                            _logger.LogEntry.Source = "ItemRepository.Delete method";
                            _logger.LogTechyMessage(String.Format("{0} items(s) deleted from database.", itemsDeleted));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are swallowed: the caller only sees a count, which is 0 unless the
                // failure came after the count was read.
                _logger.LogErrorMessage(ex, "Item deletion failed.");
            }

            return itemsDeleted;
        }

        /// <summary>
        /// Deletes all the item references by the list of item id's.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="userId">The user performing the delete action.</param>
        /// <param name="purgeFiles">If true, then the item files will be deleted as well.</param>
        /// <param name="logDelete">True to log the delete (default).</param>
        /// <param name="batchId">The batch that the item was in.</param>
        /// <returns>True if the item was deleted or doesn't exist.</returns>
        public bool Delete(long id, int userId, bool purgeFiles, bool logDelete, out long? batchId)
        {
            // Both results start unset. batchId is filled only once the item is found, so on a
            // missing item the method returns false with batchId still null.
            bool returnValue = false;
            batchId = null;
            try
            {
                // The item is loaded first so its batch id, image paths and details are still
                // available after its row is gone.
                var item = this.Get(id);
                if (item == null)
                {
                    _logger.LogTechyMessage(String.Format("Item {0} already deleted", id));
                    // An id with no row returns false right away, without calling the delete
                    // procedure or touching any files.
                    return false;
                }

                batchId = item.BatchId;

                var itemIdList = new List<long>();
                itemIdList.Add(id);
                // Row-level logging is turned off here because this method writes its own, more
                // detailed message. The list Delete swallows its own errors and returns 0, so a
                // failed delete shows up here as false rather than an exception.
                returnValue = (this.Delete(itemIdList, userId, false) >= 1);

                // The image files are deleted after the database row, and only when purgeFiles is
                // set; if the row delete fails or deletes nothing, the files stay.
                int filesDeleted = 0;
                if (purgeFiles && returnValue)
                {
                    // Each of the four paths is tried on its own, and filesDeleted counts only the
                    // calls that returned true. For example, an item with front and rear images
                    // but no input images would typically report 2.
                    filesDeleted += MelsaRia.Internal.axFile.DeleteFile(item.FrontImagePath, false) ? 1 : 0;
                    filesDeleted += MelsaRia.Internal.axFile.DeleteFile(item.RearImagePath, false) ? 1 : 0;
                    filesDeleted += MelsaRia.Internal.axFile.DeleteFile(item.InputFrontImagePath, false) ? 1 : 0;
                    filesDeleted += MelsaRia.Internal.axFile.DeleteFile(item.InputRearImagePath, false) ? 1 : 0;
                }

                if (logDelete)
                {
                    if (returnValue)
                    {
                        // A null ItemIdentifier leaves that part out of the text. Batch name and
                        // section code come from the ItemContext that Get built from the same row
                        // as the item.
                        _logger.TechyInfo = string.Format("ItemId:{0} FilesDeleted:{1} {2} Batch:{3}-{4} Section:{5}",
                            item.Id, filesDeleted, item.ItemIdentifier == null ? "" : "ItemIdentifier:" + item.ItemIdentifier, item.BatchId, item.Context.BatchName, item.Context.SectionCode);
                        _logger.LogTechyMessage(String.Format("Deleted item {0} for {1:C} that was added on {2} for account {3}. Status was {4}",
                            item.Sequence, item.Amount, item.DateAdded, item.DepositAccount, item.ItemStatus == null ? "na" : ((ItemStatus)item.ItemStatus.Value).ToString()));
                    }
                    else
                    {
                        // Reached when the item existed a moment earlier but the delete call
                        // reported no rows or failed, so it is logged by sequence number.
                        _logger.LogTechyMessage(String.Format("Item {0} already deleted", item.Sequence));
                    }
                }


            }
            catch (Exception ex)
            {
                _logger.LogErrorMessage(ex, "Error deleting item " + id.ToString());
            }

            return returnValue;
        }

        /// <summary>
        /// Changes all items for a file to the specified new item status.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="fileId"></param>
        /// <returns>Number of items changed.</returns>
        public int ChangeStatusByFile(ItemStatus toStatus, long fileId)
        {
            int returnValue = 0;
            // An id of zero or less is rejected before any database call, with
            // ArgumentNullException.
            if (fileId <= 0)
            {
                throw new ArgumentNullException("fileId", "The file id must be specified in order to change the item(s) status for a file.");
            }

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(UpdateStatusByFile, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@FileId", DbType.Int64, fileId, ParameterDirection.Input);
                    sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)toStatus, ParameterDirection.Input);
                    // The procedure reports how many rows changed through this output parameter,
                    // and the method returns that value unchanged.
                    sqlDb.AddParameter("@RecordCount", DbType.Int32, returnValue, ParameterDirection.Output);

                    sqlDb.Command.ExecuteNonQuery();

                    returnValue = (int)sqlDb.Command.Parameters["@RecordCount"].Value;
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the count of items created within the specified day.
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public int CountItemsInDay(DateTime dt)
        {
            var returnValue = 0;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(ItemDayCount, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@Day", DbType.DateTime, dt,
                        ParameterDirection.Input);
                    // The count comes back through an output parameter; the procedure decides what
                    // counts as the same day as dt.
                    sqlDb.AddParameter("@Count", DbType.Int32, returnValue, ParameterDirection.Output);
                    sqlDb.Command.ExecuteNonQuery();
                    returnValue = (int)sqlDb.Command.Parameters["@Count"].Value;
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Returns the highest item id among items created from the specified date and time.
        /// </summary>
        /// <param name="dateAdded">Items created from this date and time are considered.</param>
        /// <returns></returns>
        public long MaxId(DateTime dateAdded)
        {
            long returnValue = 0;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemMaxId, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@StartDate", DbType.DateTime, dateAdded,
                        ParameterDirection.Input);
                    sqlDb.AddParameter("@ItemId", DbType.Int64, returnValue, ParameterDirection.Output);

                    sqlDb.Command.ExecuteNonQuery();
                    // The output parameter is fetched as IDataParameter so its raw Value can be
                    // checked for DBNull before it is cast.
                    var idParam = (IDataParameter)sqlDb.Command.Parameters["@ItemId"];
                    // A DBNull value (no item added since the date) leaves the id at 0.
                    if (idParam.Value != null && idParam.Value != DBNull.Value)
                    {
                        // The cast unboxes the value, so it relies on the provider returning a
                        // boxed long, which the Int64 parameter type asks for.
                        returnValue = (long)idParam.Value;
                    } 
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Updates the item in user info for the item id.
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="itemId"></param>
        /// <returns></returns>
        public int UpdateAccessedBy(int userId, long itemId)
        {
            // Passing null for the review user and review time means only the last-access user is
            // sent, so review information stays as it was.
            return UpdateUserInfo(null, userId, null, itemId);
        }

        /// <summary>
        /// Updates the item in user info for the item ids.
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="itemIdList"></param>
        /// <returns></returns>
        public int UpdateAccessedBy(int userId, List<long> itemIdList)
        {
            // The same as the single-id overload, but all ids go in one procedure call; an empty
            // list returns 0 without a call.
            return UpdateUserInfo(null, userId, null, itemIdList);
        }

        /// <summary>
        /// Sets the in-review user info for the specified item.  Also set the last access user info.
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="itemId"></param>
        /// <returns></returns>
        public int UpdateInReviewBy(int userId, long itemId)
        {
            // The same user is recorded as both reviewer and last accessor. The review time is the
            // application's local DateTime.Now, not the database clock.
            return UpdateUserInfo(userId, userId, DateTime.Now, itemId);
        }

        /// <summary>
        /// >Sets the in-review user info for the specified items.  Also set the last access user info.
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="itemIdList"></param>
        /// <returns></returns>
        public int UpdateInReviewBy(int userId, List<long> itemIdList)
        {
            // All listed items get the same reviewer, last accessor and timestamp in one call.
            return UpdateUserInfo(userId, userId, DateTime.Now, itemIdList);
        }

        /// <summary>
        /// Returns true if the item is below the status of Transferring (number less than 2).
        /// </summary>
        /// <param name="itemId"></param>
        /// <returns></returns>
        public bool IsProcessing(long itemId)
        {
            // A missing item gives a null status, which GetValueOrDefault turns into 0, so an
            // unknown id also counts as processing. For example, status 1 gives true, status 2
            // gives false, and no row gives true.
            if (GetItemStatus(itemId).GetValueOrDefault() <= 1)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Updates the status of the item to the specified status.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="itemIdList"></param>
        /// <returns>The number of items updated.</returns>
        public int UpdateStatus(ItemStatus toStatus, List<long> itemIdList)
        {
            // Uses ItemStatusReason.Standard and no file restriction.
            return UpdateStatus(toStatus, itemIdList, null, ItemStatusReason.Standard);
        }

        /// <summary>
        /// Updates the status of the item to the specified status.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="itemIdList"></param>
        /// <param name="fileId">If provided only items that match id's in list AND file id will be updated.</param>
        /// <param name="toStatusReason">Indicates more specific reason that status is being changed.</param>
        /// <returns>The number of items updated.</returns>
        public int UpdateStatus(ItemStatus toStatus, List<long> itemIdList, long? fileId, ItemStatusReason toStatusReason = ItemStatusReason.Standard)
        {
            int returnValue = 0;

            // An empty list returns 0 and logs nothing. A null list throws NullReferenceException.
            if (itemIdList.Count > 0)
            {
                var idTable = new BigIntegerTableType(itemIdList);
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(UpdateStatusByItemId, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter(ItemIdListParameterName, SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);

                        sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)toStatus, ParameterDirection.Input);

                        sqlDb.AddParameter("@ItemStatusReason", DbType.Int32, (int)toStatusReason, ParameterDirection.Input);

                        sqlDb.AddParameter("@RecordCount", DbType.Int32, returnValue, ParameterDirection.Output);

                        // When a file id is given, only listed items that also belong to that file
                        // change. The returned count can then be lower than the list length.
                        if (fileId.HasValue)
                        {
                            sqlDb.AddParameter("@FileId", DbType.Int64, fileId.GetValueOrDefault(), ParameterDirection.Input);
                        }

                        sqlDb.Command.ExecuteNonQuery();

                        returnValue = (int)sqlDb.Command.Parameters["@RecordCount"].Value;

                    }
                }

                // Compares requested and reported counts to choose the log text. For example, 3
                // ids with 2 rows changed logs "for 2 of 3 item(s)", while 3 of 3 logs the shorter
                // message.
                if (itemIdList.Count == returnValue)
                {
                    _logger.LogTechyMessage(String.Format("Changed item status to {0} for {1} item(s)", toStatus, returnValue));
                }
                else
                {
                    _logger.LogTechyMessage(String.Format("Changed item status to {0} for {1} of {2} item(s)", toStatus, returnValue, itemIdList.Count));
                }

            }

            return returnValue;
        }

        /// <summary>
        /// Changes the status of a single item.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="itemIdentifier"></param>
        /// <returns>Number of checks changed (0 or 1).</returns>
        public int UpdateStatus(ItemStatus toStatus, string itemIdentifier)
        {
            int returnValue = 0;

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(UpdateStatusByItemIdentifier, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // The same 36-character varchar rule as LookupId applies, so the identifier
                    // must fit within that width to match.
                    sqlDb.AddParameter(SqlParameterEx.CreateAsVarChar("@ItemIdentifier", itemIdentifier, 36, ParameterDirection.Input));
                    sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)toStatus, ParameterDirection.Input);
                    sqlDb.AddParameter("@RecordCount", DbType.Int32, returnValue, ParameterDirection.Output);

                    sqlDb.Command.ExecuteNonQuery();

                    returnValue = (int)sqlDb.Command.Parameters["@RecordCount"].Value;

                }
            }

            // Anything other than exactly one changed row, including 0, is logged as not changed;
            // the count is still returned unchanged.
            if (returnValue == 1)
            {
                _logger.LogTechyMessage(String.Format("Changed item {0} status to {1}", itemIdentifier, toStatus)); 
            }
            else
            {
                _logger.LogTechyMessage(String.Format("Did NOT change item {0} status to {1}", itemIdentifier, toStatus));
            }

            return returnValue;

        }

        /// <summary>
        ///     Updates the status of all items in a batch.
        /// </summary>
        /// <param name="toStatus">The desired item status after the update.</param>
        /// <param name="toStatusReason">The reason for the update.</param>
        /// <param name="excludeItemStatus">The item status to exclude from the update.</param>
        /// <param name="batch">The batch that contains the items.</param>
        /// <returns></returns>
        public int UpdateStatus(ItemStatus toStatus, ItemStatusReason toStatusReason, ItemStatus excludeItemStatus, Batch batch)
        {
            int returnValue = 0;
            // Sets the batch id on the shared logger before the call, so every message from this
            // method, and later ones from this instance, carry this batch.
            _logger.BatchId = batch.Id;
            try
            {

                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(UpdateStatusByBatch, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter("@toItemStatus", DbType.Int32, (int)toStatus, ParameterDirection.Input);
                        sqlDb.AddParameter("@ItemStatusReason", DbType.Int32, (int)toStatusReason, ParameterDirection.Input);
                        // Items already in excludeItemStatus keep their status, while every other
                        // item in the batch moves to toStatus.
                        sqlDb.AddParameter("@excludeItemStatus", DbType.Int32, (int)excludeItemStatus, ParameterDirection.Input);
                        sqlDb.AddParameter("@batchId", DbType.Int64, batch.Id, ParameterDirection.Input);
                        sqlDb.AddParameter("@RecordCount", DbType.Int32, returnValue, ParameterDirection.Output);

                        sqlDb.Command.ExecuteNonQuery();
                        returnValue = (int)sqlDb.Command.Parameters["@RecordCount"].Value;
                    }
                }

                // A successful call that changed nothing writes no log entry.
                if (returnValue > 0)
                {
                    _logger.LogTechyMessage(String.Format("Changed all items in batch {0} (except items with a status of {1}) to status {2}. Items updated: {3}", batch.Name, excludeItemStatus, toStatus, returnValue));
                }
                
            }
            catch (Exception ex)
            {
                // On failure the error is logged and swallowed. returnValue is assigned only after
                // the call succeeds, so the caller receives 0.
                _logger.BatchId = batch.Id;
                _logger.LogErrorMessage(ex, String.Format("Attempted to changed all items in batch {0} (except items with a status of {1}) to status {2}. No items were updated. Error: {3}.", batch.Name, excludeItemStatus, toStatus, ex));
            }

            return returnValue;
        }

        /// <summary>
        /// Updates the status of the item to the specified status and assigns any specified focus items.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="itemIdList"></param>
        /// <param name="itemFocus"></param>
        public void UpdateStatusAndFocus(ItemStatus toStatus, List<long> itemIdList, ItemFocus itemFocus)
        {
            // An empty list does nothing. No count is returned, so the caller cannot tell how many
            // items changed.
            if (itemIdList.Count > 0)
            {
                var idTable = new BigIntegerTableType(itemIdList);
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(UpdateStatusAndFocusByItemId, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter(ItemIdListParameterName, SqlDbType.Structured, idTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);

                        sqlDb.AddParameter("@ItemStatus", DbType.Int32, (int)toStatus, ParameterDirection.Input);

                        // Each focus value is sent only when set; an unset focus is left for the
                        // procedure to handle.
                        if (itemFocus.ImageFocus != null)
                        {
                            sqlDb.AddParameter("@ImageFocus", DbType.Int32, (int)itemFocus.ImageFocus,
                                ParameterDirection.Input);
                        }
                        if (itemFocus.MicrFocus != null)
                        {
                            sqlDb.AddParameter("@MicrFocus", DbType.Int32, (int)itemFocus.MicrFocus,
                                ParameterDirection.Input);
                        }
                        if (itemFocus.AmountFocus != null)
                        {
                            sqlDb.AddParameter("@AmountFocus", DbType.Int32, (int)itemFocus.AmountFocus,
                                ParameterDirection.Input);
                        }
                        if (itemFocus.ErrorFocus != null)
                        {
                            sqlDb.AddParameter("@ErrorFocus", DbType.Int32, (int)itemFocus.ErrorFocus,
                                ParameterDirection.Input);
                        }

                        sqlDb.Command.ExecuteNonQuery();
                    }
                }
            }
        }

        /// <summary>
        /// Updates the status of the item to the specified status and assigns any specified focus items.
        /// </summary>
        /// <param name="toStatus"></param>
        /// <param name="itemId"></param>
        /// <param name="itemFocus"></param>
        public void UpdateStatusAndFocus(ItemStatus toStatus, long itemId, ItemFocus itemFocus)
        {
            // Wraps the single id in a list so both overloads share one procedure call.
            var itemIdList = new List<long>();
            itemIdList.Add(itemId);
            UpdateStatusAndFocus(toStatus, itemIdList, itemFocus);
        }

        /// <summary>
        /// Returns a dictionary of duplicate check information passed in for each item found.
        /// ItemID is key, value is duplicate item ID of first one found.
        /// </summary>
        /// <param name="itemList"></param>
        /// <returns></returns>
        public Dictionary<long, long> GetDuplicates(List<Item> itemList)
        {
            var returnDictionary = new Dictionary<long, long>();

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // The same provider setting that picks the insert and save paths chooses how the
                // candidate items are sent for the duplicate check.
                if (sqlDb.IsColumnEncryptionEnabled)
                {
                    returnDictionary = GetDuplicatesEncrypted(itemList, sqlDb);
                }
                else
                {
                    returnDictionary = GetDuplicatesNonEncrypted(itemList, sqlDb);
                }
            }

            return returnDictionary;
        }

        public List<Item> GetByCheckNumber(List<Item> itemList, List<ItemStatus> itemStatusToExclude = null)
        {
            // false tells the procedure not to match on amount.
            return GetByCheckNumberAndAmount(itemList, false, itemStatusToExclude);
        }

        public List<Item> GetByCheckNumberAndAmount(List<Item> itemList, List<ItemStatus> itemStatusToExclude = null)
        {
            // true tells the procedure to match on amount as well.
            return GetByCheckNumberAndAmount(itemList, true, itemStatusToExclude);
        }

        /// <summary>
        /// Returns multiple lists of batch id's and their counts, where the count is the number of items
        /// with the status and focus values passed in.
        /// </summary>
        /// <param name="itemStatus"></param>
        /// <param name="itemFocus"></param>
        /// <returns></returns>
        public List<ItemCounts> GetItemCounts(ItemStatus itemStatus, ItemFocus itemFocus)
        {
            var returnList = new List<ItemCounts>();

            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemCountsForStatusAndFocus, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // Focus parameters are optional and sent only when set, while the status below
                    // is always sent.
                    if (itemFocus.ImageFocus != null)
                    {
                        sqlDb.AddParameter("@imageFocus", DbType.Int32, (int)itemFocus.ImageFocus,
                            ParameterDirection.Input);
                    }
                    if (itemFocus.MicrFocus != null)
                    {
                        sqlDb.AddParameter("@micrFocus", DbType.Int32, (int)itemFocus.MicrFocus,
                            ParameterDirection.Input);
                    }
                    if (itemFocus.AmountFocus != null)
                    {
                        sqlDb.AddParameter("@amountFocus", DbType.Int32, (int)itemFocus.AmountFocus,
                            ParameterDirection.Input);
                    }
                    if (itemFocus.ErrorFocus != null)
                    {
                        sqlDb.AddParameter("@errorFocus", DbType.Int32, (int)itemFocus.ErrorFocus,
                            ParameterDirection.Input);
                    }

                    sqlDb.AddParameter("@itemStatus", DbType.Int32, (int)itemStatus, ParameterDirection.Input);

                    using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        while (reader.Read())
                        {
                            var itemCounts = new ItemCounts();
                            // Each row gets the same ItemFocus object passed in, not a copy, so a
                            // change to one row's focus shows on all of them.
                            itemCounts.ItemFocus = itemFocus;
                            itemCounts.ItemStatus = (ItemStatus) itemStatus;
                            // ItemCount, BatchName and BatchId must all be present in the result
                            // set, because GetOrdinal is called for each before the null check.
                            if (!reader.IsDBNull(reader.GetOrdinal("ItemCount")))
                            {
                                itemCounts.ItemCount = Convert.ToInt32(reader["ItemCount"]);
                            }
                            if (!reader.IsDBNull(reader.GetOrdinal(BatchNameColumnName)))
                            {
                                itemCounts.BatchName = reader[BatchNameColumnName].ToString();
                            }
                            if (!reader.IsDBNull(reader.GetOrdinal(BatchIdColumnName)))
                            {
                                itemCounts.BatchId = Convert.ToInt64(reader[BatchIdColumnName]);
                            }
                            returnList.Add(itemCounts);
                        }
                    }
                }
            }

            return returnList;
        }

        /// <summary>
        /// Gets the item image info in the specified batch.
        /// </summary>
        /// <param name="batchApprovedDate"></param> 
        /// <returns></returns>
        public List<ItemImages> GetItemImageInfo(DateTime batchApprovedDate)
        {
            var returnList = new List<ItemImages>();
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemImagesProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // Rows are selected by the batch approved date alone; no batch id is sent.
                    sqlDb.AddParameter("@batchApprovedDate", DbType.DateTime, batchApprovedDate, ParameterDirection.Input);
                    // Each row is mapped by the private GetItemImageInfo, which requires every
                    // column it reads to exist in the result set.
                    using (var reader = sqlDb.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            returnList.Add(GetItemImageInfo(reader));
                        }
                    }
                }
            }
            return returnList;
        }

        /// <summary>
        /// Gets the items in the transaction, filtered by item type.
        /// </summary>
        /// <param name="transactionId"></param>
        /// <param name="itemType"></param>
        /// <returns></returns>
        public List<Item> GetItemsByTransaction(long transactionId, ItemType itemType)
        {
            // Loads every item in the transaction without policy text, then filters by type in
            // memory.
            var items = this.GetItemsByTransaction(transactionId);
            if (items.Count >= 1)
            {
                // Items with no stored type are dropped, because HasValue must be true before the
                // values are compared.
                items = items.Where(i => i.ItemType.HasValue && i.ItemType.Value == (int) itemType).ToList();
            }
            return items;
        }

        /// <summary>
        /// Gets the items within the given transaction.
        /// </summary>
        /// <param name="transactionId"></param>
        /// <param name="includePolicyAccountText">True to get the policy account text for the items.</param>
        /// <returns></returns>
        public List<Item> GetItemsByTransaction(long transactionId, bool includePolicyAccountText = false)
        {
            // Uses the non-web transaction procedure; GetItemsByTransactionWeb runs its own
            // procedure for the same transaction id.
            var items = new List<Item>();
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemByTransactionProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@transactionId", DbType.Int64, transactionId, ParameterDirection.Input);
                    using (var reader = sqlDb.Command.ExecuteReader())
                    {
                        //If both ordinals are -1 then they don't exist.
                        var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                        while (reader.Read())
                        {
                            var item = Get(reader, ordinalsByName);
                            items.Add(item);
                        }
                    }
                }
            }

            // Policy text is added after the reader and connection are closed, through a separate
            // repository call.
            if (includePolicyAccountText)
            {
                GetPolicyAccountsForItems(items);
            }

            return items;
        }

        /// <summary>
        /// Resets originial transaction id's to null (where appropriate) for items in a batch.
        /// Originial transaction id's are used to group cash/coupon/stub items together during
        /// processing, but it skews reporting so they are reset once processing is done.
        /// </summary>
        /// <param name="batchId"></param>
        public void ResetOriginalTransactionIds(long batchId)
        {
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(ResetOriginalTransactionIdsProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    // The batch id is the only input; which items count as appropriate for the
                    // reset is decided by the procedure.
                    sqlDb.AddParameter("@BatchId", DbType.Int64, batchId, ParameterDirection.Input);
                    sqlDb.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Gets the item count for items in the batch.  Deleted items are NOT included in the count.
        /// </summary>
        /// <param name="batchId"></param>
        /// <returns></returns>
        public int GetItemCountForBatch(long batchId)
        {
            var totalRecords = 0;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemCountByBatch, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@BatchId", DbType.Int64, batchId, ParameterDirection.Input);
                    // The count arrives through an output parameter and is cast to int after
                    // execution.
                    sqlDb.AddParameter("@Count", DbType.Int32, totalRecords, ParameterDirection.Output);
                    sqlDb.Command.ExecuteNonQuery();
                    totalRecords = (int)sqlDb.Command.Parameters["@Count"].Value;
                }
            }

            return totalRecords;

        }

        /// <summary>
        /// Gets item context objects.
        /// </summary>
        /// <param name="itemId"></param>
        /// <returns></returns>
        public ItemContext GetContext(long itemId)
        {
            ItemContext rtn = null;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemContext, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@Id", DbType.Int64, itemId, ParameterDirection.Input);
                    using (var reader = sqlDb.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            // The context is read from the first row only and is null when no row
                            // comes back.
                            rtn = new ItemContext(reader);
                        }
                    }
                }
            }
            return rtn;
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// Gets an item from the datareader.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        protected static Item Get(IDataReader reader)
        {
            //If both ordinals are -1 then they don't exist.
            var ordinalsByName = LoadOrdinalsByNameForItem(reader);
            // Ordinals are looked up again on every call, so a caller mapping many rows from one
            // reader does less work with the private overload and one ordinal dictionary.
            return Get(reader, ordinalsByName);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Ensures that reservation setting for an item matches the required setting.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="rType"></param>
        /// <exception cref="System.Exception">Thrown if the reservation does not meet the expected reservation status.</exception>
        private void ValidateReservation(Item item, ReservationType rType)
        {
            // ReservationType.NoRequirement never gets here because Save skips the call for it.
            // Any other value besides the two handled below passes without a check.
            if (rType == ReservationType.RequireReservation)
            {
                //Ensure that the item is reserved.
                if (!ItemManager.GetReservation(item).Reserved)
                {
                    // A plain Exception rather than a typed one, so callers can only tell this
                    // failure apart by its message.
                    throw new Exception("Item must be reserved before it can be saved");
                }

            }

            else if (rType == ReservationType.RequireNoReservation)
            {
                //Ensure that the item is NOT reserved
                if (ItemManager.GetReservation(item).Reserved)
                {
                    // The mirror of the check above: an item that is still reserved cannot be
                    // saved under RequireNoReservation.
                    throw new Exception("Item must be released before it can be saved");
                }
            }
        }

        /// <summary>
        /// Gets an item from the datareader.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="ordinalsByName"></param>
        /// <returns></returns>
        private static Item Get(IDataReader reader, Dictionary<string, int> ordinalsByName)
        {
            // An empty dictionary means the result set carried none of the known columns. Id, read
            // next, is required, and a missing Id would otherwise fail with a less clear lookup
            // error.
            if (ordinalsByName.Count <= 0)
            {
                throw new ArgumentNullException("ordinalsByName");
            }

            Item item = new Item();

            //Since Id will always be returned from every select, we can ignore it's existence in ordinals.
            item.Id = reader.GetInt64(ordinalsByName[ItemIdColumnName]);


            // BatchId has no HasColumn guard, unlike the fields below, so every result set mapped
            // here must include it. Without it, the dictionary lookup throws KeyNotFoundException.
            if (!reader.IsDBNull(ordinalsByName[BatchIdColumnName]))
            {
                item.BatchId = reader.GetInt64(ordinalsByName[BatchIdColumnName]);
            }

            // The HasColumn check comes first because the dictionary only holds columns that
            // AddOrdinalIfExists found, and the && short-circuit keeps the lookup from throwing
            // for absent ones.
            if (reader.HasColumn(SectionIdColumnName) && !reader.IsDBNull(ordinalsByName[SectionIdColumnName]))
            {
                item.SectionId = reader.GetInt64(ordinalsByName[SectionIdColumnName]);
            }

            if (reader.HasColumn(DepositAccountIdColumnName) && !reader.IsDBNull(ordinalsByName[DepositAccountIdColumnName]))
            {
                item.DepositAccountId = reader.GetInt64(ordinalsByName[DepositAccountIdColumnName]);
            }

            if (reader.HasColumn(DepositAccountColumnName) && !reader.IsDBNull(ordinalsByName[DepositAccountColumnName]))
            {
                item.DepositAccount = reader.GetString(ordinalsByName[DepositAccountColumnName]);
            }

            if (reader.HasColumn(CustomerIdentifierColumnName) && !reader.IsDBNull(ordinalsByName[CustomerIdentifierColumnName]))
            {
                item.CustomerIdentifier = reader.GetString(ordinalsByName[CustomerIdentifierColumnName]);
            }

            if (reader.HasColumn(CheckTypeNameColumnName) && !reader.IsDBNull(ordinalsByName[CheckTypeNameColumnName]))
            {
                item.CheckTypeName = reader.GetString(ordinalsByName[CheckTypeNameColumnName]);
            }

            if (reader.HasColumn(ItemIdentifierColumnName) && !reader.IsDBNull(ordinalsByName[ItemIdentifierColumnName]))
            {
                // The identifier is read through the extension by column name rather than through
                // the cached ordinal; the null check before it still uses the ordinal.
                item.ItemIdentifier = reader.GetStringOrEmpty(ItemIdentifierColumnName);
            }

            if (reader.HasColumn(ItemDateColumnName) && !reader.IsDBNull(ordinalsByName[ItemDateColumnName]))
            {
                item.ItemDate = reader.GetDateTime(ordinalsByName[ItemDateColumnName]);
            }

            if (reader.HasColumn(ItemDateConfColumnName) && !reader.IsDBNull(ordinalsByName[ItemDateConfColumnName]))
            {
                item.ItemDateConf = reader.GetInt32(ordinalsByName[ItemDateConfColumnName]);
            }

            if (reader.HasColumn(DateAddedColumnName) && !reader.IsDBNull(ordinalsByName[DateAddedColumnName]))
            {
                item.DateAdded = reader.GetDateTime(ordinalsByName[DateAddedColumnName]);
            }

            if (reader.HasColumn(SequenceColumnName) && !reader.IsDBNull(ordinalsByName[SequenceColumnName]))
            {
                item.Sequence = reader.GetInt64(ordinalsByName[SequenceColumnName]);
            }

            if (reader.HasColumn(FrontImagePathColumnName) && !reader.IsDBNull(ordinalsByName[FrontImagePathColumnName]))
            {
                item.FrontImagePath = reader.GetString(ordinalsByName[FrontImagePathColumnName]);
            }

            if (reader.HasColumn(FrontImageIndexColumnName) && !reader.IsDBNull(ordinalsByName[FrontImageIndexColumnName]))
            {
                item.FrontImageIndex = reader.GetInt32(ordinalsByName[FrontImageIndexColumnName]);
            }

            if (reader.HasColumn(RearImagePathColumnName) && !reader.IsDBNull(ordinalsByName[RearImagePathColumnName]))
            {
                item.RearImagePath = reader.GetString(ordinalsByName[RearImagePathColumnName]);
            }

            if (reader.HasColumn(RearImageIndexColumnName) && !reader.IsDBNull(ordinalsByName[RearImageIndexColumnName]))
            {
                item.RearImageIndex = reader.GetInt32(ordinalsByName[RearImageIndexColumnName]);
            }

            if (reader.HasColumn(MicrLineColumnName) && !reader.IsDBNull(ordinalsByName[MicrLineColumnName]))
            {
                item.MicrLine = reader.GetString(ordinalsByName[MicrLineColumnName]);
            }

            if (reader.HasColumn(ScannerMicrLineColumnName) && !reader.IsDBNull(ordinalsByName[ScannerMicrLineColumnName]))
            {
                item.ScannerMicrLine = reader.GetString(ordinalsByName[ScannerMicrLineColumnName]);
            }

            if (reader.HasColumn(AmpLibMicrLineConfColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibMicrLineConfColumnName]))
            {
                item.AmpLibMicrLineConf = reader.GetInt32(ordinalsByName[AmpLibMicrLineConfColumnName]);
            }

            if (reader.HasColumn(AmpLibMicrOkColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibMicrOkColumnName]))
            {
                item.AmpLibMicrOk = reader.GetBoolean(ordinalsByName[AmpLibMicrOkColumnName]);
            }

            if (reader.HasColumn(AmpLibImagesOkColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImagesOkColumnName]))
            {
                item.AmpLibImagesOk = reader.GetBoolean(ordinalsByName[AmpLibImagesOkColumnName]);
            }

            if (reader.HasColumn(AmpLibImagesTooDarkColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImagesTooDarkColumnName]))
            {
                item.AmpLibImagesTooDark = reader.GetBoolean(ordinalsByName[AmpLibImagesTooDarkColumnName]);
            }

            if (reader.HasColumn(AmpLibImagesTooLightColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImagesTooLightColumnName]))
            {
                item.AmpLibImagesTooLight = reader.GetBoolean(ordinalsByName[AmpLibImagesTooLightColumnName]);
            }

            if (reader.HasColumn(AmpLibImagesNotSizeColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImagesNotSizeColumnName]))
            {
                item.AmpLibImagesNotSize = reader.GetBoolean(ordinalsByName[AmpLibImagesNotSizeColumnName]);
            }

            if (reader.HasColumn(AmpLibImageRearMissingColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImageRearMissingColumnName]))
            {
                item.AmpLibImageRearMissing = reader.GetBoolean(ordinalsByName[AmpLibImageRearMissingColumnName]);
            }

            if (reader.HasColumn(AmpLibImageFrontMissingColumnName) && !reader.IsDBNull(ordinalsByName[AmpLibImageFrontMissingColumnName]))
            {
                item.AmpLibImageFrontMissing = reader.GetBoolean(ordinalsByName[AmpLibImageFrontMissingColumnName]);
            }

            if (reader.HasColumn(AmountColumnName) && !reader.IsDBNull(ordinalsByName[AmountColumnName]))
            {
                // Amount must be a decimal column, since GetDecimal does not convert from other
                // SQL types.
                item.Amount = reader.GetDecimal(ordinalsByName[AmountColumnName]);
            }

            if (reader.HasColumn(RoutingNumberColumnName) && !reader.IsDBNull(ordinalsByName[RoutingNumberColumnName]))
            {
                item.RoutingNumber = reader.GetString(ordinalsByName[RoutingNumberColumnName]);
            }

            if (reader.HasColumn(AccountColumnName) && !reader.IsDBNull(ordinalsByName[AccountColumnName]))
            {
                item.Account = reader.GetString(ordinalsByName[AccountColumnName]);
            }

            if (reader.HasColumn(CheckNumberColumnName) && !reader.IsDBNull(ordinalsByName[CheckNumberColumnName]))
            {
                item.CheckNumber = reader.GetString(ordinalsByName[CheckNumberColumnName]);
            }

            if (reader.HasColumn(AuxOnUsColumnName) && !reader.IsDBNull(ordinalsByName[AuxOnUsColumnName]))
            {
                item.AuxOnUs = reader.GetString(ordinalsByName[AuxOnUsColumnName]);
            }

            if (reader.HasColumn(OnUsColumnName) && !reader.IsDBNull(ordinalsByName[OnUsColumnName]))
            {
                item.OnUs = reader.GetString(ordinalsByName[OnUsColumnName]);
            }

            if (reader.HasColumn(EpcColumnName) && !reader.IsDBNull(ordinalsByName[EpcColumnName]))
            {
                item.Epc = reader.GetString(ordinalsByName[EpcColumnName]);
            }

            if (reader.HasColumn(ItemTypeColumnName) && !reader.IsDBNull(ordinalsByName[ItemTypeColumnName]))
            {
                item.ItemType = reader.GetInt32(ordinalsByName[ItemTypeColumnName]);
            }

            if (reader.HasColumn(ItemStatusColumnName) && !reader.IsDBNull(ordinalsByName[ItemStatusColumnName]))
            {
                item.ItemStatus = reader.GetInt32(ordinalsByName[ItemStatusColumnName]);
            }

            if (reader.HasColumn(ItemStatusReasonColumnName) && !reader.IsDBNull(ordinalsByName[ItemStatusReasonColumnName]))
            {
                item.ItemStatusReason = reader.GetInt32(ordinalsByName[ItemStatusReasonColumnName]);
            }

            if (reader.HasColumn(AmountFocusColumnName) && !reader.IsDBNull(ordinalsByName[AmountFocusColumnName]))
            {
                // The four focus values are cast to their enums and handed to Item.ResetFocus one
                // at a time, in the order amount, image, micr, error.
                item.ResetFocus((AmountFocus)reader.GetInt32(ordinalsByName[AmountFocusColumnName]));
            }

            if (reader.HasColumn(ImageFocusColumnName) && !reader.IsDBNull(ordinalsByName[ImageFocusColumnName]))
            {
                item.ResetFocus((ImageFocus)reader.GetInt32(ordinalsByName[ImageFocusColumnName]));
            }

            if (reader.HasColumn(MicrFocusColumnName) && !reader.IsDBNull(ordinalsByName[MicrFocusColumnName]))
            {
                item.ResetFocus((MicrFocus)reader.GetInt32(ordinalsByName[MicrFocusColumnName]));
            }

            if (reader.HasColumn(ErrorFocusColumnName) && !reader.IsDBNull(ordinalsByName[ErrorFocusColumnName]))
            {
                item.ResetFocus((ErrorFocus)reader.GetInt32(ordinalsByName[ErrorFocusColumnName]));
            }

            if (reader.HasColumn(DuplicateIdColumnName) && !reader.IsDBNull(ordinalsByName[DuplicateIdColumnName]))
            {
                item.DuplicateId = reader.GetInt64(ordinalsByName[DuplicateIdColumnName]);
            }

            if (reader.HasColumn(ReviewDateTimeColumnName) && !reader.IsDBNull(ordinalsByName[ReviewDateTimeColumnName]))
            {
                item.ReviewDateTime = reader.GetDateTime(ordinalsByName[ReviewDateTimeColumnName]);
            }

            if (reader.HasColumn(BranchColumnName) && !reader.IsDBNull(ordinalsByName[BranchColumnName]))
            {
                item.Branch = reader.GetString(ordinalsByName[BranchColumnName]);
            }

            if (reader.HasColumn(VerifyMicrLineColumnName) && !reader.IsDBNull(ordinalsByName[VerifyMicrLineColumnName]))
            {
                item.VerifyMicrLine = reader.GetString(ordinalsByName[VerifyMicrLineColumnName]);
            }

            if (reader.HasColumn(VerifyMicrLineConfColumnName) && !reader.IsDBNull(ordinalsByName[VerifyMicrLineConfColumnName]))
            {
                item.VerifyMicrLineConf = reader.GetInt32(ordinalsByName[VerifyMicrLineConfColumnName]);
            }

            if (reader.HasColumn(CARColumnName) && !reader.IsDBNull(ordinalsByName[CARColumnName]))
            {
                item.CAR = reader.GetDecimal(ordinalsByName[CARColumnName]);
            }

            if (reader.HasColumn(CARConfColumnName) && !reader.IsDBNull(ordinalsByName[CARConfColumnName]))
            {
                item.CARConf = reader.GetInt32(ordinalsByName[CARConfColumnName]);
            }

            if (reader.HasColumn(LARColumnName) && !reader.IsDBNull(ordinalsByName[LARColumnName]))
            {
                item.LAR = reader.GetDecimal(ordinalsByName[LARColumnName]);
            }

            if (reader.HasColumn(LARConfColumnName) && !reader.IsDBNull(ordinalsByName[LARConfColumnName]))
            {
                item.LARConf = reader.GetInt32(ordinalsByName[LARConfColumnName]);
            }

            if (reader.HasColumn(SerialColumnName) && !reader.IsDBNull(ordinalsByName[SerialColumnName]))
            {
                item.Serial = reader.GetString(ordinalsByName[SerialColumnName]);
            }

            if (reader.HasColumn(SerialConfColumnName) && !reader.IsDBNull(ordinalsByName[SerialConfColumnName]))
            {
                item.SerialConf = reader.GetInt32(ordinalsByName[SerialConfColumnName]);
            }

            if (reader.HasColumn(SignatureExistsColumnName) && !reader.IsDBNull(ordinalsByName[SignatureExistsColumnName]))
            {
                item.SignatureExists = reader.GetBoolean(ordinalsByName[SignatureExistsColumnName]);
            }

            if (reader.HasColumn(SignatureExistsConfColumnName) && !reader.IsDBNull(ordinalsByName[SignatureExistsConfColumnName]))
            {
                item.SignatureExistsConf = reader.GetInt32(ordinalsByName[SignatureExistsConfColumnName]);
            }

            if (reader.HasColumn(PayeeNameColumnName) && !reader.IsDBNull(ordinalsByName[PayeeNameColumnName]))
            {
                item.PayeeName = reader.GetString(ordinalsByName[PayeeNameColumnName]);
            }

            if (reader.HasColumn(PayeeNameConfColumnName) && !reader.IsDBNull(ordinalsByName[PayeeNameConfColumnName]))
            {
                item.PayeeNameConf = reader.GetInt32(ordinalsByName[PayeeNameConfColumnName]);
            }

            if (reader.HasColumn(PayeeAccountColumnName) && !reader.IsDBNull(ordinalsByName[PayeeAccountColumnName]))
            {
                item.PayeeAccount = reader.GetString(ordinalsByName[PayeeAccountColumnName]);
            }

            if (reader.HasColumn(PayorNameColumnName) && !reader.IsDBNull(ordinalsByName[PayorNameColumnName]))
            {
                item.PayorName = reader.GetString(ordinalsByName[PayorNameColumnName]);
            }

            if (reader.HasColumn(PayorNameConfColumnName) && !reader.IsDBNull(ordinalsByName[PayorNameConfColumnName]))
            {
                item.PayorNameConf = reader.GetInt32(ordinalsByName[PayorNameConfColumnName]);
            }

            if (reader.HasColumn(ReviewUserIdColumnName) && !reader.IsDBNull(ordinalsByName[ReviewUserIdColumnName]))
            {
                item.ReviewUserId = reader.GetInt32(ordinalsByName[ReviewUserIdColumnName]);
            }

            if (reader.HasColumn(LastAccessUserIdColumnName) && !reader.IsDBNull(ordinalsByName[LastAccessUserIdColumnName]))
            {
                item.LastAccessUserId = reader.GetInt32(ordinalsByName[LastAccessUserIdColumnName]);
            }

            if (reader.HasColumn(CouponItemIdColumnName) && !reader.IsDBNull(ordinalsByName[CouponItemIdColumnName]))
            {
                item.CouponItemId = reader.GetInt64(ordinalsByName[CouponItemIdColumnName]);
            }

            if (reader.HasColumn(InputFrontImagePathColumnName) && !reader.IsDBNull(ordinalsByName[InputFrontImagePathColumnName]))
            {
                item.InputFrontImagePath = reader.GetString(ordinalsByName[InputFrontImagePathColumnName]);
            }

            if (reader.HasColumn(InputRearImagePathColumnName) && !reader.IsDBNull(ordinalsByName[InputRearImagePathColumnName]))
            {
                item.InputRearImagePath = reader.GetString(ordinalsByName[InputRearImagePathColumnName]);
            }

            if (reader.HasColumn(CustomReferenceColumnName) && !reader.IsDBNull(ordinalsByName[CustomReferenceColumnName]))
            {
                item.CustomReference = reader.GetString(ordinalsByName[CustomReferenceColumnName]);
            }

            if (reader.HasColumn(TransactionIdColumnName) && !reader.IsDBNull(ordinalsByName[TransactionIdColumnName]))
            {
                item.TransactionId = reader.GetInt64(ordinalsByName[TransactionIdColumnName]);
            }

            if (reader.HasColumn(CashEquivalentTypeColumnName) && !reader.IsDBNull(ordinalsByName[CashEquivalentTypeColumnName]))
            {
                // Stored as an int column and cast to CashEquivalentType; the cast does not check
                // that the value is a defined member.
                item.CashEquivalent = (CashEquivalentType)reader.GetInt32(ordinalsByName[CashEquivalentTypeColumnName]);
            }

            if (reader.HasColumn(IsForeignColumnName) && !reader.IsDBNull(ordinalsByName[IsForeignColumnName]))
            {
                item.IsForeign = reader.GetBoolean(ordinalsByName[IsForeignColumnName]);
            }

            if (reader.HasColumn(IsSendBackColumnName) && !reader.IsDBNull(ordinalsByName[IsSendBackColumnName]))
            {
                item.IsSendBack = reader.GetBoolean(ordinalsByName[IsSendBackColumnName]);
            }

            if (reader.HasColumn(FrontImageExtractPathColumnName) && !reader.IsDBNull(ordinalsByName[FrontImageExtractPathColumnName]))
            {
                item.FrontImageExtractPath = reader.GetString(ordinalsByName[FrontImageExtractPathColumnName]);
            }

            if (reader.HasColumn(RearImageExtractPathColumnName) && !reader.IsDBNull(ordinalsByName[RearImageExtractPathColumnName]))
            {
                item.RearImageExtractPath = reader.GetString(ordinalsByName[RearImageExtractPathColumnName]);
            }

            if (reader.HasColumn(FileIdColumnName) && !reader.IsDBNull(ordinalsByName[FileIdColumnName]))
            {
                item.FileId = reader.GetInt64(ordinalsByName[FileIdColumnName]);
            }

            if (reader.HasColumn(CurrencyColumnName) && !reader.IsDBNull(ordinalsByName[CurrencyColumnName]))
            {
                // Cast the same way: any int in the column becomes a CurrencyType value without
                // validation.
                item.Currency = (CurrencyType)reader.GetInt32(ordinalsByName[CurrencyColumnName]);
            }

            if (reader.HasColumn(TranscodeColumnName) && !reader.IsDBNull(ordinalsByName[TranscodeColumnName]))
            {
                item.Transcode = reader.GetString(ordinalsByName[TranscodeColumnName]);
            }

            #region Custom Columns
            // The custom columns check for null through reader.GetOrdinal rather than the
            // dictionary. Both give the same ordinal, because the dictionary entries were taken
            // from GetOrdinal.
            if (reader.HasColumn(CustomString1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString1ColumnName)))
            {
                item.CustomString1 = reader.GetString(ordinalsByName[CustomString1ColumnName]);
            }

            if (reader.HasColumn(CustomString2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString2ColumnName)))
            {
                item.CustomString2 = reader.GetString(ordinalsByName[CustomString2ColumnName]);
            }

            if (reader.HasColumn(CustomString3ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString3ColumnName)))
            {
                item.CustomString3 = reader.GetString(ordinalsByName[CustomString3ColumnName]);
            }

            if (reader.HasColumn(CustomString4ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomString4ColumnName)))
            {
                item.CustomString4 = reader.GetString(ordinalsByName[CustomString4ColumnName]);
            }

            if (reader.HasColumn(CustomAmount1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomAmount1ColumnName)))
            {
                item.CustomAmount1 = reader.GetDecimal(ordinalsByName[CustomAmount1ColumnName]);
            }

            if (reader.HasColumn(CustomAmount2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomAmount2ColumnName)))
            {
                item.CustomAmount2 = reader.GetDecimal(ordinalsByName[CustomAmount2ColumnName]);
            }

            if (reader.HasColumn(CustomBool1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomBool1ColumnName)))
            {
                item.CustomBool1 = reader.GetBoolean(ordinalsByName[CustomBool1ColumnName]);
            }

            if (reader.HasColumn(CustomBool2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomBool2ColumnName)))
            {
                item.CustomBool2 = reader.GetBoolean(ordinalsByName[CustomBool2ColumnName]);
            }

            if (reader.HasColumn(CustomInteger1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomInteger1ColumnName)))
            {
                // The custom integers are read with GetInt64, so their columns must be bigint; an
                // int column would make GetInt64 throw.
                item.CustomInteger1 = reader.GetInt64(ordinalsByName[CustomInteger1ColumnName]);
            }

            if (reader.HasColumn(CustomInteger2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomInteger2ColumnName)))
            {
                item.CustomInteger2 = reader.GetInt64(ordinalsByName[CustomInteger2ColumnName]);
            }

            if (reader.HasColumn(CustomDateTime1ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomDateTime1ColumnName)))
            {
                item.CustomDateTime1 = reader.GetDateTime(ordinalsByName[CustomDateTime1ColumnName]);
            }

            if (reader.HasColumn(CustomDateTime2ColumnName) && !reader.IsDBNull(reader.GetOrdinal(CustomDateTime2ColumnName)))
            {
                item.CustomDateTime2 = reader.GetDateTime(ordinalsByName[CustomDateTime2ColumnName]);
            }
            #endregion

            // The context is built from the same reader row, after all item fields have been read;
            // GetForReviewWeb and the transaction reads later fill Context.Policies on this
            // object.
            item.Context = new ItemContext(reader);

            return item;
        }

        /// <summary>
        /// Adds a column ordinal to the collection.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName"></param>
        /// <param name="ordinalValues"></param>
        private static void AddOrdinalIfExists(IDataReader reader, string columnName, ref Dictionary<string, int> ordinalValues)
        {
            // Only columns the reader actually has are recorded, which is what lets Get pair its
            // HasColumn checks with safe dictionary lookups.
            if (reader.HasColumn(columnName))
                ordinalValues.Add(columnName, reader.GetOrdinal(columnName));
        }

        /// <summary>
        /// Loads ordinals and returns collection.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private static Dictionary<string, int> LoadOrdinalsByNameForItem(IDataReader reader)
        {
            // The dictionary uses the default case-sensitive comparer, and each name is added at
            // most once. Adding the same name twice would make Dictionary.Add throw
            // ArgumentException.
            var ordinalsByName = new Dictionary<string, int>();

            // The order of these calls does not matter, since entries are keyed by name. A new
            // Item field needs both an entry here and a read in Get.
            AddOrdinalIfExists(reader, ItemIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, BatchIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SectionIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, DepositAccountIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, DepositAccountColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomerIdentifierColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CheckTypeNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemIdentifierColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemDateColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemDateConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, DateAddedColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SequenceColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, FrontImagePathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, FrontImageIndexColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, RearImagePathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, RearImageIndexColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, MicrLineColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ScannerMicrLineColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibMicrLineConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibMicrOkColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImagesOkColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImagesTooDarkColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImagesTooLightColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImagesNotSizeColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImageRearMissingColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmpLibImageFrontMissingColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmountColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, RoutingNumberColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AccountColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CheckNumberColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AuxOnUsColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, OnUsColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, EpcColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemTypeColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemStatusColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ItemStatusReasonColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ReviewDateTimeColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, BranchColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, VerifyMicrLineColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, VerifyMicrLineConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CARColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CARConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, LARColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, LARConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SerialColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SerialConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SignatureExistsColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, SignatureExistsConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, PayeeNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, PayeeNameConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, PayorNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, PayorNameConfColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ReviewUserIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, LastAccessUserIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ImageFocusColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, MicrFocusColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, AmountFocusColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ErrorFocusColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, DuplicateIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, PayeeAccountColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CouponItemIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, InputFrontImagePathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, InputRearImagePathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomReferenceColumnName, ref ordinalsByName);
            // These user-name, duplicate-sequence and transaction-name columns are recorded but
            // not read by Get. They still count toward the non-empty check Get makes.
            AddOrdinalIfExists(reader, InUseUserIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, InUseUserNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, ReviewUserNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, LastAccessUserNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, DuplicateSequenceColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, TransactionIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, TransactionNameColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CashEquivalentTypeColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, IsForeignColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, IsSendBackColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, FrontImageExtractPathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, RearImageExtractPathColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, FileIdColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CurrencyColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, TranscodeColumnName, ref ordinalsByName);
            #region custom columns
            AddOrdinalIfExists(reader, CustomString1ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomString2ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomString3ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomString4ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomAmount1ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomAmount2ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomBool1ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomBool2ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomInteger1ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomInteger2ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomDateTime1ColumnName, ref ordinalsByName);
            AddOrdinalIfExists(reader, CustomDateTime2ColumnName, ref ordinalsByName);

            #endregion

            return ordinalsByName;
        }

        /// <summary>
        /// Inserts non-encrypted items into database.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="sqlDb"></param>
        /// <exception cref="System.Exception">thrown if there is an error inserting item into database.</exception>
        private void InsertNonEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            // The whole list is sent as one table in a single call, and the procedure returns one
            // row per inserted item.
            ItemTableType tableType = new ItemTableType(itemList);
            sqlDb.CreateCommand(AddItemProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                sqlDb.AddParameter(ItemsTableTypeParameterName, SqlDbType.Structured, tableType.ItemsTable, "ItemTableType",
                    ParameterDirection.Input);
                // No CloseConnection here; the provider passed in by Insert closes the connection
                // when its using block ends.
                using (var reader = sqlDb.Command.ExecuteReader())
                {
                    //Populate the items with the new id created from the database.
                    int itemListIndex = 0;
                    while (reader.Read())
                    {
                        // Ids are assigned by position: the first returned row goes to
                        // itemList[0], the next to itemList[1], and so on. The procedure must
                        // return rows in input order. More rows than items would throw
                        // ArgumentOutOfRangeException, while fewer rows leave the remaining items
                        // with their old id.
                        long id = Convert.ToInt64(reader[ItemIdColumnName]);
                        itemList[itemListIndex].Id = id;
                        itemList[itemListIndex].Id = id;
                        itemListIndex++;
                    }
                }
            }
        }

        /// <summary>
        /// Inserts encrypted items into the database.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="sqlDb"></param>
        private void InsertEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            // The same table shape as the non-encrypted path is built, but it is bulk-copied into
            // a staging table instead of being passed as a parameter.
            DataTable table = new ItemTableType(itemList).ItemsTable;
            // BulkInsert returns the name of the staging table it filled, and the procedure below
            // reads the new rows from that table.
            string stagingTableName = sqlDb.BulkInsert(table, "ITEM");

            sqlDb.CreateCommand(AddItemEncryptedProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                // Only the staging table name crosses as a parameter; the item values themselves
                // travel through the bulk copy.
                sqlDb.AddParameter("@stagingTableName", DbType.String, stagingTableName, ParameterDirection.Input);
                using (var reader = sqlDb.Command.ExecuteReader())
                {
                    //Populate the items with the new id created from the database.
                    int itemListIndex = 0;
                    // Ids are assigned by position here too, so the encrypted procedure must also
                    // return rows in the order the items were staged.
                    while (reader.Read())
                    {
                        long id = Convert.ToInt64(reader[ItemIdColumnName]);
                        itemList[itemListIndex].Id = id;
                        itemList[itemListIndex].Id = id;
                        itemListIndex++;
                    }
                }
            }
        }

        /// <summary>
        /// Saves non-encrypted items.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="sqlDb"></param>
        /// <returns>Number of records that were updated.</returns>
        /// <exception cref="System.Exception">Thrown if there is an error updating database.</exception>
        private int SaveNonEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            var totalNumberUpdated = 0;
            var tableType = new ItemTableType(itemList);
            sqlDb.CreateCommand(SaveItemProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                sqlDb.AddParameter(ItemsTableTypeParameterName, SqlDbType.Structured, tableType.ItemsTable, "ItemTableType",
                    ParameterDirection.Input);

                // The result is whatever ExecuteNonQuery reports for the procedure. ADO.NET
                // returns -1 when the procedure suppresses row counts.
                totalNumberUpdated = sqlDb.Command.ExecuteNonQuery();
            }

            return totalNumberUpdated;
        }

        /// <summary>
        /// Saves encrypted items.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="sqlDb"></param>
        /// <returns>Number of records that were updated.</returns>
        /// <exception cref="System.Exception">Thrown if there is an error updating database.</exception>
        private int SaveEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            var totalNumberUpdated = 0;

            DataTable table = new ItemTableType(itemList).ItemsTable;
            // Staged by bulk copy the same way as InsertEncrypted, and the update procedure then
            // reads from the named staging table.
            string stagingTableName = sqlDb.BulkInsert(table, "ITEM");

            sqlDb.CreateCommand(SaveItemEncryptedProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                sqlDb.AddParameter("@stagingTableName", DbType.String, stagingTableName, ParameterDirection.Input);

                totalNumberUpdated = sqlDb.Command.ExecuteNonQuery();
            }

            return totalNumberUpdated;
        }

        /// <summary>
        /// Sends the candidate items as a table, and gets back pairs of item id and matching
        /// existing item id.
        /// </summary>
        private Dictionary<long, long> GetDuplicatesNonEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            ItemTableType tableType = new ItemTableType(itemList);
            var returnDictionary = new Dictionary<long, long>();
            sqlDb.CreateCommand(GetDuplicateItemsProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                sqlDb.AddParameter(ItemsTableTypeParameterName, SqlDbType.Structured, tableType.ItemsTable, "ItemTableType",
                    ParameterDirection.Input);


                using (var reader = sqlDb.Command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // The columns are read by the names itemId and duplicateItemId, which
                        // differ from the item result-set constants, and a DBNull in either would
                        // throw.
                        long itemId = Convert.ToInt64(reader["itemId"]);
                        long duplicateItemId = Convert.ToInt64(reader["duplicateItemId"]);
                        // When an item matches several existing items, only the first row returned
                        // is kept; later pairs for the same item id are skipped.
                        if (!returnDictionary.ContainsKey(itemId))
                        {
                            returnDictionary.Add(itemId, duplicateItemId);
                        }
                    }
                }
            }
            return returnDictionary;
        }

        private Dictionary<long, long> GetDuplicatesEncrypted(List<Item> itemList, SqlDatabaseProvider sqlDb)
        {
            var returnDictionary = new Dictionary<long, long>();

            DataTable table = new ItemTableType(itemList).ItemsTable;
            // The candidates are staged by bulk copy, and the encrypted procedure compares against
            // the staging table. The first-match rule below is the same as in the non-encrypted
            // path.
            string stagingTableName = sqlDb.BulkInsert(table, "ITEM");

            sqlDb.CreateCommand(GetDuplicateItemsEncryptedProcedure, CommandType.StoredProcedure);
            if (sqlDb.Command != null)
            {
                sqlDb.AddParameter("@stagingTableName", DbType.String, stagingTableName, ParameterDirection.Input);
                using (var reader = sqlDb.Command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        long itemId = Convert.ToInt64(reader["itemId"]);
                        long duplicateItemId = Convert.ToInt64(reader["duplicateItemId"]);
                        if (!returnDictionary.ContainsKey(itemId))
                        {
                            returnDictionary.Add(itemId, duplicateItemId);
                        }
                    }
                }
            }

            return returnDictionary;
        }

        /// <summary>
        /// Gets all items that have identical amount plus some other compared attribute (account or check number).
        /// Note that either condition could be true without the other condition being true.
        /// </summary>
        /// <param name="checkNumberAndAmountList"></param>
        /// <param name="useAmount"></param>
        /// <param name="itemStatusToExclude"></param>
        /// <returns></returns>
        private List<Item> GetByCheckNumberAndAmount(List<Item> checkNumberAndAmountList, bool useAmount, List<ItemStatus> itemStatusToExclude)
        {
            // The incoming items are only used as search keys. Rows matched by the procedure
            // become full Item objects through the shared Get mapping.
            var returnList = new List<Item>();
            ItemTableType tableType = new ItemTableType(checkNumberAndAmountList);
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemsByCheckNumberAndAmount, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter(ItemsTableTypeParameterName, SqlDbType.Structured, tableType.ItemsTable, "ItemTableType",
                        ParameterDirection.Input);
                    // This flag is the only difference between GetByCheckNumber and
                    // GetByCheckNumberAndAmount; matching on the other fields is decided by the
                    // procedure.
                    sqlDb.AddParameter("@useAmount", DbType.Boolean, useAmount, ParameterDirection.Input);

                    using (var reader = sqlDb.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        //If both ordinals are -1 then they don't exist.
                        var ordinalsByName = LoadOrdinalsByNameForItem(reader);
                        while (reader.Read())
                        {
                            var item = Get(reader, ordinalsByName);
                            returnList.Add(item);
                        }
                    }
                }
            }

            //If filters are in place to exclude certain items, then filter them out here.
            if(returnList.Count > 0 && itemStatusToExclude != null)
            {
                // An item is kept only when its status differs from every excluded status, and a
                // null status is compared as 0. An empty exclusion list keeps everything, because
                // All over no elements is true.
                returnList = returnList.Where(i => itemStatusToExclude.All(x => (int)x != (i.ItemStatus.GetValueOrDefault(0)))).ToList();
            }

            return returnList;
        }

        /// <summary>
        /// Returns true if error filtering is in use.
        /// </summary>
        /// <param name="criteria"></param>
        /// <returns></returns>
        private bool IsErrorFilteringSet(ItemCriteriaBase criteria)
        {
            // A null filter list is replaced with an empty one on the caller's criteria. The later
            // Contains and Add calls rely on it not being null.
            if(criteria.ErrorFocusFilters == null) {
                criteria.ErrorFocusFilters = new List<ErrorFocus>();
            }
            //Error filtering is on if any error filter criteria are used.
            bool errorFiltering = criteria.ErrorFocusFilters != null && criteria.ErrorFocusFilters.Count > 0;

            // FocusOnAccount turns on error filtering and adds AccountMissing once, so calling
            // this twice does not duplicate the entry.
            if(criteria.FocusOnAccount.GetValueOrDefault(false))
            {
                errorFiltering = true;
                if (!criteria.ErrorFocusFilters.Contains(ErrorFocus.AccountMissing))
                {
                    criteria.ErrorFocusFilters.Add(ErrorFocus.AccountMissing);
                }
            }

            // FocusOnDuplicate adds both duplicate flags. For example, with an empty filter list
            // it leaves [DuplicateInCurrentBatch, Duplicate] and returns true.
            if(criteria.FocusOnDuplicate.GetValueOrDefault(false))
            {
                errorFiltering = true;
                if (!criteria.ErrorFocusFilters.Contains(ErrorFocus.DuplicateInCurrentBatch))
                {
                    criteria.ErrorFocusFilters.Add(ErrorFocus.DuplicateInCurrentBatch);
                }
                if(!criteria.ErrorFocusFilters.Contains(ErrorFocus.Duplicate))
                {
                    criteria.ErrorFocusFilters.Add(ErrorFocus.Duplicate);
                }
            }

            // True when filters were already present or were added above. The filter list on the
            // caller's criteria may now be longer than it was.
            return errorFiltering;
        }

        /// <summary>
        /// Post filters definition list according to criteria settings.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="criteria"></param>
        /// <returns></returns>
        private List<Item> FilterErrorFocus(List<Item> itemList, ItemCriteriaBase criteria)
        {
            // Keeps items whose stored error focus contains at least one requested flag, in their
            // original order, and each item is added at most once.
            var returnList = new List<Item>();

            //Only post filter if result set had something to filter, and error filter is on.
            if (itemList.Count > 0 && criteria.ErrorFocusFilters != null && criteria.ErrorFocusFilters.Count > 0)
            {
                foreach(var item in itemList)
                {
                    //Get the regional focus enum               
                    var itemErrorFocus = (ErrorFocus)item.ErrorFocus.GetValueOrDefault(0);

                    //Have to check for a match with one of the requested eror focus settings
                    foreach(var ef in criteria.ErrorFocusFilters)
                    {
                        // HasFlag is true when every bit of the filter value is set in the item's
                        // value. A zero-valued filter therefore matches every item, while an item
                        // with a null error focus (read as 0) matches only a zero filter.
                        if (itemErrorFocus.HasFlag(ef))
                        {
                            returnList.Add(item);
                            break;
                        }
                    }

                }

                // With filters present, only the matched items come back, which may be an empty
                // list.
                return returnList;
            }

            // With no filters, or an empty input, the original list is returned unchanged.
            return itemList;
        }

        /// <summary>
        /// Updates review user informaition.
        /// </summary>
        /// <param name="reviewUserId">Optional. Null to not update review user information.</param>
        /// <param name="lastAccessUserId">Optional. Null to not update last access user.</param>
        /// <param name="reviewDateTime">Optional. Null to not update review date time.</param>
        /// <param name="itemId"></param>
        /// <returns></returns>
        private int UpdateUserInfo(int? reviewUserId, int? lastAccessUserId, DateTime? reviewDateTime, long itemId)
        {
            // Wraps the id so both public overload pairs share one procedure call.
            var itemIdList = new List<long>(1);
            itemIdList.Add(itemId);
            return UpdateUserInfo(reviewUserId, lastAccessUserId, reviewDateTime, itemIdList);
        }

        /// <summary>
        /// Updates review user informaition.
        /// </summary>
        /// <param name="reviewUserId">Optional. Null to not update review user information.</param>
        /// <param name="lastAccessUserId">Optional. Null to not update last access user.</param>
        /// <param name="reviewDateTime">Optional. Null to not update review date time.</param>
        /// <param name="itemIdList"></param>
        /// <returns></returns>
        private int UpdateUserInfo(int? reviewUserId, int? lastAccessUserId, DateTime? reviewDateTime, List<long> itemIdList)
        {
            var totalNumberUpdated = 0;
            if (itemIdList.Count > 0)
            {
                var itemIdTable = new BigIntegerTableType(itemIdList);
                using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
                {
                    sqlDb.CreateCommand(UpdateUserInfoByItemId, CommandType.StoredProcedure);
                    if (sqlDb.Command != null)
                    {
                        sqlDb.AddParameter(ItemIdListParameterName, SqlDbType.Structured, itemIdTable.IdTable, "BigIntegerTableType",
                            ParameterDirection.Input);

                        // Only the values that are set are sent, so the procedure leaves the
                        // matching columns alone for the ones that are null.
                        if (reviewUserId != null)
                        {
                            sqlDb.AddParameter("@reviewUserId", DbType.Int32, (int)reviewUserId, ParameterDirection.Input);
                        }
                        if (lastAccessUserId != null)
                        {
                            sqlDb.AddParameter("@lastAccessUserId", DbType.Int32, (int)lastAccessUserId, ParameterDirection.Input);
                        }
                        // DateTime.MinValue is treated like null, so no review time is sent.
                        if (reviewDateTime != null && reviewDateTime != DateTime.MinValue)
                        {
                            sqlDb.AddParameter("@reviewDateTime", DbType.DateTime, (DateTime)reviewDateTime,
                                ParameterDirection.Input);
                        }

                        // The procedure reports the number of changed rows here, and an empty id
                        // list returns 0 without a call.
                        sqlDb.AddParameter("@RecordCount", DbType.Int32, totalNumberUpdated, ParameterDirection.Output);

                        sqlDb.Command.ExecuteNonQuery();

                        totalNumberUpdated = (int)sqlDb.Command.Parameters["@RecordCount"].Value;
                    }
                }
            }

            return totalNumberUpdated;
        }

        /// <summary>
        /// Gets the item image info.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private static ItemImages GetItemImageInfo(IDataReader reader)
        {
            var itemImageInfo = new ItemImages();

            // Every column read below must exist in the result set, because GetOrdinal is called
            // for each. The item id column here is named ItemId, not the Id used by the item
            // mapping.
            if (!reader.IsDBNull(reader.GetOrdinal("ItemId")))
            {
                itemImageInfo.ItemId = Convert.ToInt64(reader["ItemId"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(BatchIdColumnName)))
            {
                itemImageInfo.BatchId = Convert.ToInt64(reader[BatchIdColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(TransactionIdColumnName)))
            {
                itemImageInfo.TransactionId = Convert.ToInt64(reader[TransactionIdColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(FrontImagePathColumnName)))
            {
                // Strings are taken with ToString and numbers with Convert, so they work whatever
                // the column's exact CLR type is.
                itemImageInfo.FrontImagePath = reader[FrontImagePathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(FrontImageIndexColumnName)))
            {
                itemImageInfo.FrontImageIndex = Convert.ToInt32(reader[FrontImageIndexColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(RearImagePathColumnName)))
            {
                itemImageInfo.RearImagePath = reader[RearImagePathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(RearImageIndexColumnName)))
            {
                itemImageInfo.RearImageIndex = Convert.ToInt32(reader[RearImageIndexColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(ItemTypeColumnName)))
            {
                itemImageInfo.ItemType = Convert.ToInt32(reader[ItemTypeColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(ItemStatusColumnName)))
            {
                itemImageInfo.ItemStatus = Convert.ToInt32(reader[ItemStatusColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(InputFrontImagePathColumnName)))
            {
                itemImageInfo.InputFrontImagePath = reader[InputFrontImagePathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(InputRearImagePathColumnName)))
            {
                itemImageInfo.InputRearImagePath = reader[InputRearImagePathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(BatchNameColumnName)))
            {
                itemImageInfo.BatchName = reader[BatchNameColumnName].ToString();
            }

            // The approved date comes from a column named ApprovedDate, not from
            // BatchApprovedDateColumnName.
            if (!reader.IsDBNull(reader.GetOrdinal("ApprovedDate")))
            {
                itemImageInfo.BatchApprovedDate = Convert.ToDateTime(reader["ApprovedDate"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(TransactionNameColumnName)))
            {
                itemImageInfo.TransactionName = reader[TransactionNameColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(FrontImageExtractPathColumnName)))
            {
                itemImageInfo.FrontImageExtractPath = reader[FrontImageExtractPathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(RearImageExtractPathColumnName)))
            {
                itemImageInfo.RearImageExtractPath = reader[RearImageExtractPathColumnName].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal(SectionIdColumnName)))
            {
                itemImageInfo.SectionId = Convert.ToInt64(reader[SectionIdColumnName]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal(ItemStatusReasonColumnName)))
            {
                itemImageInfo.ItemStatusReason = Convert.ToInt32(reader[ItemStatusReasonColumnName]);
            }
            return itemImageInfo;
        }

        /// <summary>
        /// Gets the item status
        /// </summary>
        /// <param name="id"></param>
        /// <returns>Item status or null if ID was not found in the database.</returns>
        private int? GetItemStatus(long id)
        {
            int? status = null;
            using (var sqlDb = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sqlDb.CreateCommand(GetItemStatusProcedure, CommandType.StoredProcedure);
                if (sqlDb.Command != null)
                {
                    sqlDb.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    // The output parameter starts as null. It comes back as DBNull when the item
                    // is not found, which leaves the status null.
                    sqlDb.AddParameter("@itemStatus", DbType.Int32, null, ParameterDirection.Output);
                    // The status arrives through an output parameter rather than a result row.
                    sqlDb.Command.ExecuteNonQuery();
                    var idParam = (IDataParameter)sqlDb.Command.Parameters["@itemStatus"];
                    if (idParam.Value != null && idParam.Value != DBNull.Value)
                    {
                        // The cast unboxes the output, so the provider must return a boxed int,
                        // which the Int32 parameter type asks for.
                        status = (int)idParam.Value;
                    }
                }
            }

            return status;
        }

        /// <summary>
        /// Inspects items in collection for those that have policy account types, and then retrieves the policy accounts and text
        /// for all those items, and adds it to each items context.
        /// </summary>
        /// <param name="itemList"></param>
        private void GetPolicyAccountsForItems(List<Item> itemList)
        {
            if (itemList.Count > 0)
            {
                // Only check items are looked up; other items are left as they are.
                List<long> itemIds = itemList.Where(i => i.ItemType.GetValueOrDefault() == (int)ItemType.Check).Select(i => i.Id)
                    .ToList();

                ItemAccountingRepository iar = new ItemAccountingRepository();
                // The lookup runs even when no checks were found, with an empty id list.
                var concatPolicyAccountsForItemByDictionary = iar.GetPolicyAccountsConcatenatedByItem(itemIds);

                if(concatPolicyAccountsForItemByDictionary.Count > 0) { 
                    foreach (Item i in itemList)
                    {
                        if (concatPolicyAccountsForItemByDictionary.Count >= 1 && concatPolicyAccountsForItemByDictionary.ContainsKey(i.Id))
                        {
                            // Items found in the dictionary get their policy text set on the
                            // context already attached by Get, and items not in it keep their
                            // existing value.
                            i.Context.Policies = concatPolicyAccountsForItemByDictionary[i.Id];
                        }
                    }
                }
            }
        }
        #endregion
    }
}
