using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElroRia.Data.Persistence;
using System.Data;
using System.Security.Principal;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data
{
    /// <summary>
    /// Coordinates splitting items into transactions, moving items and transactions while checking
    /// reservations, and recomputing transaction status and counts.
    /// </summary>
    public class TransactionManager : BaseRepository
    {
        TransactionRepository _transactionRepository;
        TimeZoneInfo _displayTimeZone;

        public TransactionManager(string connectionString, TimeZoneInfo displayTimeZone): base(connectionString)
        {
            _transactionRepository = new TransactionRepository(connectionString);
            _displayTimeZone = displayTimeZone;
        }

        public TransactionManager(TimeZoneInfo displayTimeZone)
        {
            _transactionRepository = new TransactionRepository();
            _displayTimeZone = displayTimeZone;
        }

        /// <summary>
        /// Divides the specified itemList into transactions based upon the <seealso cref="TransactionDefinedByType"/> divideBy parameter.
        /// </summary>
        /// <param name="items">Must all originate from the same batch and transaction, and passed in in order they should be grouped.
        /// Service will create distinct groups of the specified list based upon the <seealso cref="TransactionDefinedByType"/> of the divideBy parameter.
        /// Service will create a new transaction for each distinct group.  The original transaction will only contain items from the first distinct group.
        /// All other distinct groups will create new transactions with their items.  The original status of the item will be the status for it
        /// </param>
        /// <param name="divideBy"></param>
        public void DivideBy(List<Item> items, TransactionDefinedByType divideBy)
        {
            // Only ByEnvelopeLast and ByCheckFirst divide anything; any other value leaves the
            // items and transactions untouched.
            switch (divideBy)
            {
                case TransactionDefinedByType.ByEnvelopeLast:
                    DivideTransaction(items, ItemType.Envelope, false, _displayTimeZone);
                    break;
                case TransactionDefinedByType.ByCheckFirst:
                    DivideTransaction(items, ItemType.Check, true, _displayTimeZone);
                    break;
            }
        }

        /// <summary>
        /// Moves and item to a different transaction, and adjusts all item/transaction counters.
        /// </summary>
        /// <param name="itemId">Item to move.</param>
        /// <param name="toTransactionId">Transaction to move item into.</param>
        /// <param name="userId">Owner of item being moved.</param>
        /// <exception cref="ArgumentException">Specified item or transaction not found.</exception>
        /// <exception cref="InvalidOperationException">Item not owned by user, or target transaction for different batch, or the target transaction
        /// is the same as the current transaction.</exception>
        public void MoveToTransaction(long itemId, long toTransactionId, int userId)
        {

            ItemRepository itemRepository = new ItemRepository(ConnectionString);
            TransactionRepository transactionRepository = new TransactionRepository(ConnectionString);

            // Get the item to move
            var item = itemRepository.Get(itemId);

            if (item == null)
            {
                throw new ArgumentException($"Invalid item id specified {itemId}.", nameof(itemId));
            }

            // Verify that the same user reserved the item.

            var reservation = ItemManager.GetReservation(itemId);

            // A missing reservation, a released one, or one held by another user all block the
            // move.
            if (reservation == null || !reservation.Reserved || reservation.UserId != userId)
            {
                throw new InvalidOperationException("Item not reserved by current user. Cannot move to transaction.");
            }

            // Get the target transaction

            var toTransaction = transactionRepository.Get(toTransactionId);

            if (toTransaction == null)
            {
                throw new ArgumentException($"Invalid target transaction specified.", nameof(toTransactionId));
            }

            if (item.BatchId != toTransaction.BatchId)
            {
                throw new InvalidOperationException($"Cannot move item to a transaction in a different batch.");
            
            }

            // Checked after the batch test, so an item already in the target transaction is
            // reported as a same-transaction error only when the batches match.
            if (item.TransactionId == toTransactionId)
            {
                throw new ArgumentException("Cannot move item to the same transaction.", nameof(toTransactionId));
            }

            // Set the item transaction id to the new one, and save it.

            var currTransactionId = item.TransactionId ?? 0;

            // The old id is captured first so its status can still be recalculated after the item
            // leaves it; an item with no transaction yields 0.
            item.TransactionId = toTransactionId;
            // The reservation was verified above, so the save does not require one again.
            itemRepository.Save(item, ReservationType.NoRequirement);

            // Recalculate the new transaction status.
            transactionRepository.CalculateStatus(toTransactionId);

            //  Now recalculate the status of the current transaction.
            transactionRepository.CalculateStatus(currTransactionId);
        }

        public void MoveTransactionToBatch(long transactionId, long targetBatchId, int userId)
        {
            BatchRepository batchRepository = new BatchRepository(ConnectionString);
            ItemRepository itemRepository = new ItemRepository(ConnectionString);
            TransactionRepository transactionRepository = new TransactionRepository(ConnectionString);

            // Get the item to move
            var transaction = transactionRepository.Get(transactionId);

            if (transaction == null)
            {
                throw new ArgumentException("Invalid transaction specified.", nameof(transactionId));
            }

            var currBatchId = transaction.BatchId;

            if (currBatchId == targetBatchId)
            {
                throw new InvalidOperationException("Cannot move transaction to same batch.");
            }

            var targetBatch = batchRepository.Get(targetBatchId);

            if (targetBatch == null)
            {
                throw new ArgumentException("Invalid target batch specified.", nameof(targetBatchId));
            }

            // Get all the items in the transaction
            var items = itemRepository.GetItemsByTransaction(transactionId);

            foreach (var item in items)
            {
                var reservation = ItemManager.GetReservation(item.Id);
                // An item nobody holds is reserved for this user first; the check below then
                // reads the reservation fetched after that attempt.
                if (reservation != null && !reservation.Reserved && reservation.UserId == null)
                {
                    if (!ItemManager.ReserveItem(item.Id, userId))
                        throw new InvalidOperationException("Item is not reserved by another user, and cannot be reserved by current user (check log for details). Cannot move transaction unless all its items are reserved.");
                    reservation = ItemManager.GetReservation(item.Id);
                }

                // Every item must end up reserved by this user, otherwise the whole move stops
                // before anything is saved.
                if (reservation == null || !reservation.Reserved || reservation.UserId != userId)
                {
                    if (reservation != null && reservation.UserId != null)
                    {
                        throw new InvalidOperationException("Item is reserved by another user and cannot be reserved by current user. Cannot move transaction unless all its items are reserved.");
                    }
                    else
                    {
                        throw new InvalidOperationException("Item not reserved by current user. Cannot move transaction unless all its items are reserved.");
                    }
                }
                
                // Item batch ids are changed only in memory here and saved together after every
                // item has passed the reservation check.
                item.BatchId = targetBatchId;
            }

            itemRepository.Save(items);

            // Change the transaction to the target batch.

            transaction.BatchId = targetBatchId;
            // The transaction is saved after its items, so items and transaction point at the same
            // batch before check type data is touched.
            transactionRepository.Save(transaction, _displayTimeZone);

            //  Next move the Item Accounting & Checktype data
            if (targetBatch.CheckTypeId != null)
            {
                var transactionIds = new List<long> { transactionId };
                var itemAccountingRepository = new ItemAccountingRepository(ConnectionString);
                var itemAccountingRecords = itemAccountingRepository.GetForTransactions(transactionIds);
                if (itemAccountingRecords != null)
                {
                    var checkTypesRepository = new CheckTypesRepository(ConnectionString);
                    int? newCheckTypeId = targetBatch.CheckTypeId;
                    // The target batch has a check type here, so Value cannot throw.
                    var newCheckTypes = checkTypesRepository.Get(newCheckTypeId.Value);
                    foreach (var ia in itemAccountingRecords)
                    {
                        // Only accounting rows whose check type differs from the target batch are
                        // rewritten and saved.
                        if (ia.CheckTypeId != newCheckTypeId)
                        {
                            itemAccountingRepository.SetCheckTypeFields(ia, newCheckTypes);
                            itemAccountingRepository.Save(ia);
                        }
                    }
                }
            }

            //  Next release all item/transaction reservations.
            //  This allows all the exceptions to be calculated properly.
            ItemManager.ReleaseItemsInTransaction(transactionId, userId);

            //  Now recalc both the current and target batch count fields.
            batchRepository.Calculate(currBatchId, true);
            // Both batches are recalculated last, after reservations are released, so their counts
            // and exceptions reflect the move.
            batchRepository.Calculate(targetBatchId, true);
        }

        /// <summary>
        /// Calculates a status based upon a defined list of items.  Use this when the items have recently been changed
        /// but custom flags, so as to avoid a trip to the database to get the latest values.
        /// </summary>
        /// <param name="itemList">The list of items to examine</param>
        /// <param name="transactionId">The item list might include chest and other items belonging to different transactions</param>
        /// <returns></returns>
        public TransactionStatus GetStatus(List<Item> itemList, long transactionId)
        {
            //  Initialize the status as NoErrors.
            TransactionStatus status = TransactionStatus.NoErrors;

            //  Filter the transactionIsList to items of given transactionId and type == checks only.
            var itemListForTransaction = (from i in itemList
                where i.ItemType.GetValueOrDefault(-1) == (int) ItemType.Check && i.TransactionId.GetValueOrDefault(0) == transactionId
                select i).ToList();

            //  Get the list of items 
            if (itemListForTransaction == null || !itemListForTransaction.Any())
            {
                // A transaction with no check items is flagged NoCheck and its exception flags are
                // not examined.
                status = status.Add(TransactionStatus.NoCheck);
            }
            else
            {
                //  First update the status to reflect the status of the exceptions.
                if (itemListForTransaction.Any(i => i.ImageFocus.GetValueOrDefault() > 0))
                {
                    // Each exception flag is added when any single check has a focus value above
                    // zero, so several flags can combine.
                    status = status.Add(TransactionStatus.ImageExceptions);
                }
                if (itemListForTransaction.Any(i => i.MicrFocus.GetValueOrDefault() > 0))
                {
                    status = status.Add(TransactionStatus.MicrExceptions);
                }
                if (itemListForTransaction.Any(i => i.AmountFocus.GetValueOrDefault() > 0))
                {
                    status = status.Add(TransactionStatus.AmountExceptions);
                }
                if (itemListForTransaction.Any(i => i.ErrorFocus.GetValueOrDefault() > 0))
                {
                    status = status.Add(TransactionStatus.ErrorExceptions);
                }
            }

            return status;
        }

        /// <summary>
        /// Updates the statuses of all distinct transactions in itemList
        /// </summary>
        /// <param name="itemList"></param>
        public void UpdateStatus(List<Item> itemList)
        {
            // Items without a transaction are grouped under id 0.
            var uniqueTransactionIds = (from x in itemList
                                        select x.TransactionId ?? 0).Distinct().ToList();

            foreach (var id in uniqueTransactionIds)
            {
                var calculatedStatus = GetStatus(itemList, id);

                // The status is saved onto each transaction fetched by id; ids with no
                // transaction are skipped.
                var transaction = _transactionRepository.Get(id);
                if (transaction == null) continue;
                transaction.Status = (int)calculatedStatus;
                _transactionRepository.Save(transaction, _displayTimeZone);
            }
        }

        /// <summary>
        /// Gets a Dictionary (key = transactionID, value = TransactionCounts
        /// from the items in the current itemList property
        /// </summary>
        /// <returns></returns>
        public Dictionary<long, TransactionCounts> GetCountsByTransaction(List<Item> itemList)
        {
            var returnValue = new Dictionary<long, TransactionCounts>();
            var uniqueTransactionIds = (from x in itemList
                                        select x.TransactionId ?? 0).Distinct().ToList();

            var countsList = _transactionRepository.GetCounts(uniqueTransactionIds);
            foreach (var c in countsList)
            {
                // Add throws if the repository returns two counts for the same transaction id.
                returnValue.Add(c.TransactionId, c);
            }
            return returnValue;
        }

        /// <summary>
        /// Returns true if the the currently provided list of items contains any with transactions
        /// </summary>
        /// <returns></returns>
        public static bool ContainsTransaction(List<Item> itemList)
        {
            if (itemList == null || itemList.Count == 0) return false;
            return itemList.Any(i => i.TransactionId != null);
        }

        /// <summary>
        /// Returns true if the the currently provided list of transactions contains any transactions for batch
        /// </summary>
        /// <returns></returns>
        public static bool ContainsTransaction(long batchId)
        {
            // Zero or negative batch ids short-circuit without a database call.
            if (batchId <= 0) return false;
            var transactionRepository = new TransactionRepository();
            var getRes = transactionRepository.GetByBatch(batchId);
            return getRes.Count > 0;
        }

        /// <summary>
        /// Bootstrap service.  Provides a list of pages contained in the parameter transactionId.
        /// </summary>
        /// <param name="transactionId">A list of image pages (mindex) in numberic order</param>
        /// <param name="removeDuplicatePages"></param>
        /// <returns></returns>
        public static List<int> GetPagesIn(long transactionId, List<ItemImages> itemImages, bool removeDuplicatePages = true)
        {
            var returnValue = new List<int>();
            var imagesInTransaction = itemImages.Where(i => i.TransactionId == transactionId);
            foreach (var i in imagesInTransaction)
            {
                // Zero or missing image indexes are skipped, so only real pages are returned.
                if (i.FrontImageIndex.GetValueOrDefault(0) > 0)
            {
                    returnValue.Add(i.FrontImageIndex.GetValueOrDefault(0));
                }
                if(i.RearImageIndex.GetValueOrDefault(0) > 0)
            {
                    returnValue.Add(i.RearImageIndex.GetValueOrDefault(0));
                }
            }
            if (removeDuplicatePages)
            {
                returnValue = returnValue.Distinct().ToList();
            }

            //  Order and return
            returnValue = returnValue.OrderBy(x => x).ToList();

            return returnValue;
        }

        /// <summary>
        /// Creates a new transaction starting at the item provided in the parameter. Updates transaction status
        /// Note: Updates the item to be the first item of this new transaction that is created.
        /// </summary>
        public void CreateNewTransactionFor(Item item)
        {
            if (item == null)
            {
                throw new ArgumentNullException("Item cannot be null.  Cannot create a new transaction for item");
            }

            // The new transaction copies its filename and name from the item's current
            // transaction, so one must exist.
            if (item.TransactionId == null)
            {
                throw new ArgumentNullException(
                    "Item must already have a transaction (cannot be null) in order to create a new transaction for the item.");
            }

            //  Get the old transaction
            Transaction oldtransaction = _transactionRepository.Get(item.TransactionId ?? 0);

            Transaction transaction = new Transaction();
            transaction.BatchId = item.BatchId ?? 0;
            transaction.SectionId = item.SectionId;
            transaction.Filename = oldtransaction.Filename;
            // The new name is the old one with ".1" appended, e.g. "Scan7" becomes "Scan7.1".
            transaction.Name = $"{oldtransaction.Name}.1";

            transaction.Id = new TransactionRepository(ConnectionString).Save(transaction, _displayTimeZone);
            item.TransactionId = transaction.Id;
            var itemRepo =  new ItemRepository(ConnectionString);
            itemRepo.Save(item, ReservationType.NoRequirement);
            // The item's context is reloaded after the save so it matches the new transaction.
            item.Context = itemRepo.GetContext(item.Id);
            _transactionRepository.CalculateStatus(transaction.Id);
        }

        /// <summary>
        /// Private method used to divide up the transactions based upon the value of divideByItemType.
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="divideByItemType"></param>
        /// <param name="divideByTypeIsFirst"></param>
        /// <param name="displayTimeZone"></param>
        private void DivideTransaction(List<Item> itemList, ItemType divideByItemType, bool divideByTypeIsFirst, TimeZoneInfo displayTimeZone)
        {
            // The first group keeps the original transaction; the counter numbers each later
            // group, and the name gets counter + 1, so the second group is named with 2.
            int newTransactionCounter = 0;

            // creating a new transaction object of the same type as the previous one
            var newtransaction = _transactionRepository.Get(itemList[0].TransactionId ?? 0);

            bool gotoNextGroup = false;
            List<Item> itemsInNewgroup = new List<Item>();
            ItemRepository itemRepository = new ItemRepository(ConnectionString);

            //  The original transactionId is the transaction the items are currently assigned to
            long? assignTransactionId = itemList[0].TransactionId;

            for (int x = 0; x < itemList.Count; x++)
            {
                // Identifies entry to new group, saves items that have been accumulated in prior loop.  
                // This 'goto next group' at the top of the loop allows code after the group changes 
                // are identified to clear up the new groupto be stored and move to the next group.
                // This must be first because we also have to catch the last group at the end of the
                // loop with gotoNextGroup flag.  GotoNextGroup only gets set to true when the division
                // type is not first as defined by divideByTypeIsFirst.
                if (gotoNextGroup == true)
                {
                    //  Save the new group of items
                    if (newtransaction != null && newtransaction.Id > 0 && itemsInNewgroup.Count > 0)
                    {
                        newtransaction.Status = (int)GetStatus(itemsInNewgroup, newtransaction.Id);
                        _transactionRepository.Save(newtransaction, displayTimeZone);
                    }

                    //  Finally start a new group
                    newTransactionCounter++;

                    // creating a new transaction object of the same type as the previous one
                    newtransaction = new Transaction()
                    {
                        Id = -1, //  Tells transaction repository to do an insert
                        BatchId = itemList[x].BatchId ?? 0, 
                        SectionId = itemList[x].SectionId,
                        Filename = itemList[x].InputFrontImagePath,
                        Name = Transaction.CreateName(Path.GetFileNameWithoutExtension(itemList[x].InputFrontImagePath), (newTransactionCounter + 1))
                    };
                    // Id -1 makes this save an insert; the assigned id is only used if it comes
                    // back positive, otherwise items keep the previous id.
                    _transactionRepository.Save(newtransaction, displayTimeZone);

                    if (newtransaction.Id > 0)
                    {
                        assignTransactionId = newtransaction.Id;
                    }

                    //  Save the model
                    itemRepository.Save(itemsInNewgroup);

                    //  Clear the list of itemsInNewgroup, and gotoNextGroup flag
                    itemsInNewgroup = new List<Item>();
                    gotoNextGroup = false;
                }

                //  Identify the end of group by itemType

                if (itemList[x].ItemType == (int)divideByItemType)
                {
                    // For a type that ends a group, a break happens only when the next item is a
                    // different type, so consecutive envelopes stay together.
                    if (divideByTypeIsFirst == false && itemList[x].TransactionId != null)
                    {
                        if (x + 1 < itemList.Count
                            && itemList[x + 1].ItemType != (int)divideByItemType)
                        {
                            //  Set flag to start new group on next pass over the loop
                            //  This causes the gotoNextGroup code to fire at top of loop next time
                            gotoNextGroup = true;
                        }
                    }
                }

                // For a type that starts a group, a break happens before the next item when it is
                // that type, so each check opens a new group.
                if (itemList[x].ItemType.GetValueOrDefault(0) != (int)divideByItemType
                    && divideByTypeIsFirst == true)
                {
                    if (itemList[x].TransactionId != null && x + 1 < itemList.Count)
                    {
                        if (itemList[x + 1].ItemType == (int)divideByItemType)
                        {
                            gotoNextGroup = true;
                        }
                    }
                }
                itemList[x].TransactionId = assignTransactionId;

                //  Save to list of items to save at end of group.
                itemsInNewgroup.Add(itemList[x]);
            }

            // saving the last group of itemList if ends with itemText
            if (itemsInNewgroup.Count > 0 && newtransaction != null && newtransaction.Id > 0)
            {
                newtransaction.Status = (int)GetStatus(itemsInNewgroup, newtransaction.Id);
                _transactionRepository.Save(newtransaction, displayTimeZone);
                itemRepository.Save(itemsInNewgroup);
            }
        }
    }
}
