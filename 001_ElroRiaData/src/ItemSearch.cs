/*
 * Runs a filtered item search against a SQL Server stored procedure and returns the matching items
 * without duplicates, optionally sorted. GetMatchingItems first trims leading zeros from the text
 * range criteria, which changes the caller's criteria object. It then opens a provider, adds one
 * parameter for each criterion that is set, and reads each row into an Item through the inherited
 * Get. The rows are then reduced to one per item Id. SortItemList then reorders that list in place
 * by the requested sort fields.
 */
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;

namespace ElroRia.Data
{
    /// <summary>
    /// Extends the item repository with a search. It uses the inherited ConnectionString and the
    /// inherited Get row mapper, so it depends on how the base class is set up.
    /// </summary>
    public class ItemSearch : ItemRepository
    {
        /// <summary>
        /// The stored procedure that every search calls. Its parameter names must match the names
        /// passed to AddParameter below.
        /// </summary>
        private const string ItemSearchProcedure = "spItemSearch";

        /// <summary>
        /// Passes the connection string to the repository base, which exposes it as
        /// ConnectionString for each search.
        /// </summary>
        public ItemSearch(string connectionString) : base(connectionString)
        {

        }

        /// <summary>
        /// Leaves connection setup to the base class's parameterless constructor. Searches then use
        /// whatever ConnectionString that constructor provides.
        /// </summary>
        public ItemSearch()
        {

        }

        /// <summary>
        /// Builds and runs one call to the search procedure. The result holds a single Item for
        /// each distinct Id, in reader order or in the order set by SortByFields. The criteria
        /// object is changed along the way, because its account, routing and check number bounds
        /// lose their leading zeros.
        /// </summary>
        public List<Item> GetMatchingItems(ItemSearchCriteria itemSearchCriteria)
        {
            // The section Id list is wrapped as a table-valued parameter value before anything
            // else. The zero trimming on the next line does not touch the section list.
            var bigIntegerTableType = new BigIntegerTableType(itemSearchCriteria.SectionIdList);
            // Trimming happens before any parameter is added, so the string bounds sent below are
            // already trimmed. Example: a CheckNumberLow of "000450" is sent as "450".
            RemoveLeadingZerosOnCharSearchCriteria(itemSearchCriteria);
            // Created before the provider opens, so the method still returns an empty list, not
            // null, when no command is created or no rows come back.
            List<Item> itemList = new List<Item>();
            // The using block disposes the provider once reading ends. Every row is already copied
            // into itemList by then, so nothing later needs the open reader.
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                db.CreateCommand(ItemSearchProcedure, CommandType.StoredProcedure);

                // If CreateCommand leaves Command null, no parameters are added and no query runs.
                // The method then returns the empty list.
                if (db.Command != null)
                {
                    // The section list goes in as a structured parameter of the database type
                    // BigIntegerTableType. It is added on every call, whatever other criteria are
                    // set.
                    db.AddParameter("@sectionList", SqlDbType.Structured, bigIntegerTableType.IdTable, "BigIntegerTableType", ParameterDirection.Input);
                    // Each nullable bound is added only when it has a value. When a parameter is
                    // left out, the procedure's own default for it applies.
                    if (itemSearchCriteria.ItemIdLow != null)
                    {
                        db.AddParameter("@IdLow", DbType.Int64, itemSearchCriteria.ItemIdLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.ItemIdHigh != null)
                    {
                        db.AddParameter("@IdHigh", DbType.Int64, itemSearchCriteria.ItemIdHigh, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.SeqLow != null)
                    {
                        db.AddParameter("@SeqLow", DbType.Int64, itemSearchCriteria.SeqLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.SeqHigh != null)
                    {
                        db.AddParameter("@SeqHigh", DbType.Int64, itemSearchCriteria.SeqHigh, ParameterDirection.Input);
                    }

                    // The routing and check number string bounds are added on every call, even
                    // when the criterion is null. The same holds for the name and account bounds
                    // further down.
                    db.AddParameter("@RTLow", DbType.String, itemSearchCriteria.RoutingLow, ParameterDirection.Input);
                    db.AddParameter("@RTHigh", DbType.String, itemSearchCriteria.RoutingHigh, ParameterDirection.Input);
                    db.AddParameter("@CheckNumberLow", DbType.String, itemSearchCriteria.CheckNumberLow, ParameterDirection.Input);
                    db.AddParameter("@CheckNumberHigh", DbType.String, itemSearchCriteria.CheckNumberHigh, ParameterDirection.Input);

                    if (itemSearchCriteria.AmountLow != null)
                    {
                        db.AddParameter("@AmountLow", DbType.Decimal, itemSearchCriteria.AmountLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.AmountHigh != null)
                    {
                        db.AddParameter("@AmountHigh", DbType.Decimal, itemSearchCriteria.AmountHigh, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.AmountConfLow != null)
                    {
                        db.AddParameter("@AmountConfLow", DbType.Int32, itemSearchCriteria.AmountConfLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.AmountConfHigh != null)
                    {
                        db.AddParameter("@AmountConfHigh", DbType.Int32, itemSearchCriteria.AmountConfHigh, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.MicrConfLow != null)
                    {
                        db.AddParameter("@MicrConfLow", DbType.Int32, itemSearchCriteria.MicrConfLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.MicrConfHigh != null)
                    {
                        db.AddParameter("@MicrConfHigh", DbType.Int32, itemSearchCriteria.MicrConfHigh, ParameterDirection.Input);
                    }

                    // The status enum is sent as its underlying integer value. The same cast is
                    // used for CashEquivalentType and BatchStatus.
                    if (itemSearchCriteria.ItemStatus != null)
                    {
                        db.AddParameter("@ItemStatus", DbType.Int32, (int)itemSearchCriteria.ItemStatus, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.CashEquivalentType != null)
                    {
                        db.AddParameter("@CashEquivalentType", DbType.Int32, (int)itemSearchCriteria.CashEquivalentType, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.IsForeign != null)
                    {
                        db.AddParameter("@IsForeign", DbType.Boolean, itemSearchCriteria.IsForeign, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.IsSendBack != null)
                    {
                        db.AddParameter("@IsSendBack", DbType.Boolean, itemSearchCriteria.IsSendBack, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.TransactionIdLow != null)
                    {
                        db.AddParameter("@TransactionIdLow", DbType.Int64, itemSearchCriteria.TransactionIdLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.TransactionIdHigh != null)
                    {
                        db.AddParameter("@TransactionIdHigh", DbType.Int64, itemSearchCriteria.TransactionIdHigh, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchIdLow != null)
                    {
                        db.AddParameter("@BatchIdLow", DbType.Int64, itemSearchCriteria.BatchIdLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchIdHigh != null)
                    {
                        db.AddParameter("@BatchIdHigh", DbType.Int64, itemSearchCriteria.BatchIdHigh, ParameterDirection.Input);
                    }

                    // Transaction and batch name bounds are always added and are not zero-trimmed,
                    // unlike the account and routing bounds.
                    db.AddParameter("@TransactionNameLow", DbType.String, itemSearchCriteria.TransactionNameLow, ParameterDirection.Input);
                    db.AddParameter("@TransactionNameHigh", DbType.String, itemSearchCriteria.TransactionNameHigh, ParameterDirection.Input);
                    db.AddParameter("@BatchNameLow", DbType.String, itemSearchCriteria.BatchNameLow, ParameterDirection.Input);
                    db.AddParameter("@BatchNameHigh", DbType.String, itemSearchCriteria.BatchNameHigh, ParameterDirection.Input);

                    // Date bounds are sent as DbType.DateTime, and only when set. Low and high are
                    // independent, so a search can have only a lower date or only an upper date.
                    if (itemSearchCriteria.BatchCreateDateLow != null)
                    {
                        db.AddParameter("@BatchCreateDateLow", DbType.DateTime, itemSearchCriteria.BatchCreateDateLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchCreateDateHigh != null)
                    {
                        db.AddParameter("@BatchCreateDateHigh", DbType.DateTime, itemSearchCriteria.BatchCreateDateHigh, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchApprovedDateLow != null)
                    {
                        db.AddParameter("@BatchApprovedDateLow", DbType.DateTime, itemSearchCriteria.BatchApprovedDateLow, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchApprovedDateHigh != null)
                    {
                        db.AddParameter("@BatchApprovedDateHigh", DbType.DateTime, itemSearchCriteria.BatchApprovedDateHigh, ParameterDirection.Input);
                    }

                    // These account bounds were trimmed of leading zeros earlier, so the procedure
                    // receives them without zero padding.
                    db.AddParameter("@AccountLow", DbType.String, itemSearchCriteria.AccountLow, ParameterDirection.Input);
                    db.AddParameter("@AccountHigh", DbType.String, itemSearchCriteria.AccountHigh, ParameterDirection.Input);
                    db.AddParameter("@DepositAccountLow", DbType.String, itemSearchCriteria.DepositAccountLow, ParameterDirection.Input);
                    db.AddParameter("@DepositAccountHigh", DbType.String, itemSearchCriteria.DepositAccountHigh, ParameterDirection.Input);
                    db.AddParameter("@PolicyAccountLow", DbType.String, itemSearchCriteria.PolicyAccountLow, ParameterDirection.Input);
                    db.AddParameter("@PolicyAccountHigh", DbType.String, itemSearchCriteria.PolicyAccountHigh, ParameterDirection.Input);
                    db.AddParameter("@SuspenseAccountLow", DbType.String, itemSearchCriteria.SuspenseAccountLow, ParameterDirection.Input);
                    db.AddParameter("@SuspenseAccountHigh", DbType.String, itemSearchCriteria.SuspenseAccountHigh, ParameterDirection.Input);

                    // The user Id filters follow the same rule as the other optional values. They
                    // are added only when the criterion has a value.
                    if (itemSearchCriteria.ReviewedByUserId != null)
                    {
                        db.AddParameter("@ReviewedByUserId", DbType.Int32, itemSearchCriteria.ReviewedByUserId ?? 0, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.LastAccessUserId != null)
                    {
                        db.AddParameter("@LastAccessUserId", DbType.Int32, itemSearchCriteria.LastAccessUserId??0, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.IsItemReserved != null)
                    {
                        db.AddParameter("@IsItemReserved", DbType.Boolean, itemSearchCriteria.IsItemReserved ?? false, ParameterDirection.Input);
                    }

                    if (itemSearchCriteria.BatchStatus != null)
                    {
                        db.AddParameter("@BatchStatus", DbType.Int32, (int)itemSearchCriteria.BatchStatus, ParameterDirection.Input);
                    }

                    // The debug flag is passed through to the procedure as @debug, and only when
                    // it is set.
                    if(itemSearchCriteria.IsDebug != null)
                    {
                        db.AddParameter("@debug", DbType.Boolean, itemSearchCriteria.IsDebug ?? false, ParameterDirection.Input);
                    }

                    using (var returnData = db.Command.ExecuteReader()) // Bad coding as ItemNSF.IsWriteOff is the only cause of duplicate records. Because of the Show Write Off column
                    {                                                   // there are duplicate records since Item has only one-to-many entity relation ItemNSF over entity relations  Item and Batch
                                                                        // therefor for each ItemNSF one item is loaded.
                                                                        // This issue needs to be handles in spItemSearch by using sql distinct but that's not supported in queries with memo fields
                                                                        // which we need to do in order to optimize performance.
                        while (returnData.Read())
                        {
                            // Get comes from the repository base and turns the current reader row
                            // into an Item. It is called once per row, so an item that spans
                            // several rows is added several times.
                            itemList.Add(Get(returnData));
                        }
                    }
                }
            }

            //de-duplicate the items
            if(itemList.Count > 0)
            {
                //de-dup
                itemList = itemList.GroupBy(x => x.Id)
                                   .Select(x => x.First())
                                   .ToList();
                //then sort the list
                SortItemList(itemSearchCriteria, itemList);
            }
            // Returns a list, possibly empty, in which each Id appears once.
            return itemList;
        }

        /// <summary>
        /// Sorts itemList in place by applying each requested field in turn. Because LINQ OrderBy
        /// is a stable sort, the last field in SortByFields becomes the main key, and earlier
        /// fields only decide ties. Example: [Amount, BatchId] groups items by BatchId, and within
        /// each batch keeps them in ascending Amount.
        /// </summary>
        private void SortItemList(ItemSearchCriteria itemSearchCriteria, List<Item> itemList)
        {
            // With no sort fields the list keeps the order it had after de-duplication, which is
            // the reader order of the first row seen for each Id.
            if(itemSearchCriteria.SortByFields == null || itemSearchCriteria.SortByFields.Count == 0)
            {
                return;
            }

            // Keeps the caller's list instance, because each OrderBy(...).ToList() below replaces
            // the local variable with a new list. The caller only sees the result if it is copied
            // back into this instance.
            List<Item> originalList = itemList;

            // Fields are applied in list order. Listing the same field twice sorts by that key
            // again.
            foreach(ItemSearchCriteria.ItemSearchCriteriaSortBy sortBy in itemSearchCriteria.SortByFields)
            {
                // Each case sorts ascending by one property. Values that have no case fall to
                // default and are ignored.
                switch (sortBy)
                {
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.Amount:
                        itemList = itemList.OrderBy(i => i.Amount).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.SequenceNumber:
                        // A null Sequence sorts as 0, so items without a sequence number sit
                        // together with items whose sequence is 0.
                        itemList = itemList.OrderBy(i => i.Sequence??0).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.TransactionName:
                        // Transaction and batch name sorting reads the names from each item's
                        // Context, not from the item itself.
                        itemList = itemList.OrderBy(i => i.Context.TransactionName).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.BatchName:
                        itemList = itemList.OrderBy(i => i.Context.BatchName).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.CheckNumber:
                        // Check numbers are compared as strings here, not as numbers.
                        itemList = itemList.OrderBy(i => i.CheckNumber).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.ItemId:
                        itemList = itemList.OrderBy(i => i.Id).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.TransactionId:
                        itemList = itemList.OrderBy(i => i.TransactionId).ToList();
                        break;
                    case ItemSearchCriteria.ItemSearchCriteriaSortBy.BatchId:
                        itemList = itemList.OrderBy(i => i.BatchId).ToList();
                        break;
                    default:
                        break;
                }
                
            }

            // If any case ran, the sorted order is copied back into the caller's list. If every
            // field hit the default case, the local variable still points at the original list and
            // nothing needs copying.
            if (!ReferenceEquals(originalList, itemList))
            {
                // Clear comes before AddRange, so the list ends up holding exactly the sorted
                // items once each, with no leftover entries.
                originalList.Clear();
                originalList.AddRange(itemList);
            }
        }

        /// <summary>
        /// Strips leading '0' characters from the twelve text range bounds on the criteria object
        /// itself. Both the stored procedure call and any later reader of the same criteria see the
        /// trimmed values.
        /// </summary>
        private void RemoveLeadingZerosOnCharSearchCriteria(ItemSearchCriteria itemSearchCriteria)
        {
            // Null, empty and whitespace-only bounds are left as they are. Any other value has
            // only its leading zeros removed. Example: "0012340" becomes "12340", and "0000"
            // becomes an empty string.
            if(!string.IsNullOrWhiteSpace(itemSearchCriteria.AccountLow))
            {
                itemSearchCriteria.AccountLow = itemSearchCriteria.AccountLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.AccountHigh))
            {
                itemSearchCriteria.AccountHigh = itemSearchCriteria.AccountHigh.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.DepositAccountLow))
            {
                itemSearchCriteria.DepositAccountLow = itemSearchCriteria.DepositAccountLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.DepositAccountHigh))
            {
                itemSearchCriteria.DepositAccountHigh = itemSearchCriteria.DepositAccountHigh.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.PolicyAccountLow))
            {
                itemSearchCriteria.PolicyAccountLow = itemSearchCriteria.PolicyAccountLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.PolicyAccountHigh))
            {
                itemSearchCriteria.PolicyAccountHigh = itemSearchCriteria.PolicyAccountHigh.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.SuspenseAccountLow))
            {
                itemSearchCriteria.SuspenseAccountLow = itemSearchCriteria.SuspenseAccountLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.SuspenseAccountHigh))
            {
                itemSearchCriteria.SuspenseAccountHigh = itemSearchCriteria.SuspenseAccountHigh.TrimStart('0');
            }

            // Routing bounds are trimmed the same way as the account bounds before they are sent
            // as @RTLow and @RTHigh.
            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.RoutingLow))
            {
                itemSearchCriteria.RoutingLow = itemSearchCriteria.RoutingLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.RoutingHigh))
            {
                itemSearchCriteria.RoutingHigh = itemSearchCriteria.RoutingHigh.TrimStart('0');
            }

            // Check number bounds are trimmed too. They then line up with the string check number
            // values sent to the procedure.
            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.CheckNumberLow))
            {
                itemSearchCriteria.CheckNumberLow = itemSearchCriteria.CheckNumberLow.TrimStart('0');
            }

            if (!string.IsNullOrWhiteSpace(itemSearchCriteria.CheckNumberHigh))
            {
                itemSearchCriteria.CheckNumberHigh = itemSearchCriteria.CheckNumberHigh.TrimStart('0');
            }
        }

    }
}
