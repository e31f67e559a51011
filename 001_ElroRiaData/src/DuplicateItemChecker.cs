using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;

namespace ElroRia.Data
{
    /// <summary>
    /// Flags items whose MICR data matches an item already in the database, and items that match
    /// each other within the same list.
    /// </summary>
    public class DuplicateItemChecker : BaseRepository
    {
        private readonly Logger _logger = new Logger();

        public DuplicateItemChecker(string connectionString) : base(connectionString)
        {
        }

        public DuplicateItemChecker()
        {
        }

        /// <summary>
        ///     Takes a list of items and identfies whether or not they have
        ///     a duplicate already in the database.
        /// </summary>
        /// <remarks>
        ///     If a duplicate is found, the Item object is modified in teh following manner:
        ///     - Duplicate id is added to the item
        ///     - The item is marked as waiting for review
        /// </remarks>
        /// <param name="itemList">List of Items to evaluate for duplicates</param>
        public void MarkDuplicates(List<Item> itemList)
        {
            //work only on the items with MICR lines
            try
            {
                // Only items that have a MICR line are sent to the database lookup. The lookup
                // returns pairs of item id to duplicate id.
                var items = itemList.Where(x => !string.IsNullOrEmpty(x.MicrLine)).ToList();

                foreach (var duplicate in new ItemRepository(ConnectionString).GetDuplicates(items))
                {
                    // Results are matched back to the caller's list by Id, so the Items in
                    // itemList are modified in place.
                    var item = itemList.Find(i => i.Id == duplicate.Key);
                    item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    item.DuplicateId = duplicate.Value;
                    item.AddFocus(ErrorFocus.Duplicate);
                }

                // Runs after the database pass. When an item is a duplicate in both passes,
                // DuplicateId ends up as the value set here, but both focus flags are kept.
                GetDuplicatesWithinSet(itemList);
            }
            catch (Exception ex)
            {
                var msg =
                    $"An error occurred while performing duplicate detection on items. Error message: {ex.Message}";
                _logger.LogErrorMessage(ex, msg);
                throw new Exception(msg);
            }
        }

        /// <summary>
        ///     Takes a single item and identfies whether or not there is
        ///     a duplicate already in the database.
        /// </summary>
        /// <remarks>
        ///     If a duplicate is found, the Item object is modified in teh following manner:
        ///     - Duplicate id is added to the item
        ///     - The item is marked as waiting for review
        /// </remarks>
        /// <param name="item">Item to evaluate for duplicates</param>
        public void MarkDuplicates(Item item)
        {
            var itemList = new List<Item>();
            item.RemoveFocus(ErrorFocus.Duplicate);
            item.RemoveFocus(ErrorFocus.DuplicateInCurrentBatch);
            itemList.Add(item);
            MarkDuplicates(itemList);
        }

        /// <summary>
        ///     Identifies duplicates items by grouping them
        ///     by their digital signature.
        /// </summary>
        /// <remarks>
        ///     If a duplicate is found, the Item object is modified in teh following manner:
        ///     - Duplicate id is added to the item
        ///     - The item is marked as waiting for review
        /// </remarks>
        /// <param name="itemList"></param>
        private void GetDuplicatesWithinSet(List<Item> itemList)
        {
            var hashedItems =
                itemList.Where(x => !string.IsNullOrWhiteSpace(x.MicrLine) && x.ItemStatus != (int)ItemStatus.Exclusion)
                    .GroupBy(d => new {d.Account, d.Amount, d.RoutingNumber, d.CheckNumber})
                    .ToDictionary(x => x.Key, x => x.ToList());

            foreach (var pair in hashedItems)
            {
                // A group of one has no duplicate. Only the first two members of a group are used
                // as reference ids.
                if (pair.Value.Count < 2) continue;
                var id1 = pair.Value[0].Id;
                var id2 = pair.Value[1].Id;

                foreach (var duplicate in pair.Value)
                {
                    var item = itemList.Find(i => i.Id == duplicate.Id);
                    item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    // The second item points at the first, and every other member points at the
                    // second. For example, with ids 10, 11 and 12 in a group, 10 and 12 get
                    // DuplicateId 11, and 11 gets DuplicateId 10.
                    if (duplicate.Id == id2)
                        item.DuplicateId = id1;
                    else
                        item.DuplicateId = id2;

                    item.AddFocus(ErrorFocus.DuplicateInCurrentBatch);
                }
            }
        }
    }
}
