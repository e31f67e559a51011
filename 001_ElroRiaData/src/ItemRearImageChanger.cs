/*
 * Moves one scanned page of one item into the rear-image slot of another item and repairs the item
 * that gave it up. MoveRearImage checks the two ids, loads both items, and stores the target's
 * current rear page before MovePageToRear overwrites it. If the target had a rear page, SwapPages
 * puts it into the slot the source lost. If not, ShiftPages closes the gap in the source and, when
 * the source belongs to a transaction, pulls the later items' pages one place forward and saves
 * those items. The two items are then saved together, and the caller gets both through out
 * parameters.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ElroRia.Data
{
    public class ItemRearImageChanger
    {
        /// <summary>
        /// Created once in the constructor and used for every load and save, including the
        /// transaction items saved inside ShiftPages.
        /// </summary>
        private ItemRepository _itemRepository;

        public ItemRearImageChanger()
        {
            _itemRepository = new ItemRepository();
        }
        /// <summary>
        /// toFrontImageItemId names the item that receives the page as its rear image, and
        /// fromItemId names the item that gives it up. isRearImageCurrentlyFrontPage picks whether
        /// the front or the rear page of that item is taken. Both out items hold the changed state
        /// that was saved.
        /// </summary>
        public void MoveRearImage(long toFrontImageItemId, long fromItemId, bool isRearImageCurrentlyFrontPage, out Item toItem, out Item fromItem)
        {
            // Zero or negative ids are rejected here, before any load, with ArgumentNullException
            // even though the value is a number.
            if (toFrontImageItemId <= 0)
            {
                throw new System.ArgumentNullException(nameof(toFrontImageItemId)
                    , "Item id of front image must be specified.");
            }
            if (fromItemId <= 0)
            {
                throw new System.ArgumentNullException(nameof(fromItemId)
                    , "Item id of rear image must be specified.");
            }
            // Moving a page onto the same item is refused, because the swap and shift steps below
            // work on two distinct records.
            if (fromItemId == toFrontImageItemId)
            {
                throw new System.InvalidOperationException("Item id of front and rear images are already the same.");
            }
            //Store before modifying
            fromItem = _itemRepository.Get(fromItemId);
            if (fromItem == null)
            {
                throw new InvalidDataException("Cannot locate item corresponding to rear image item id " + fromItemId);
            }

            toItem = _itemRepository.Get(toFrontImageItemId);
            if (toItem == null)
            {
                throw new InvalidDataException("Cannot locate item corresponding to front image item id " + toFrontImageItemId);
            }

            // These defaults remain only when toItem has no rear page; in that case the branch
            // below takes ShiftPages and never reads them.
            int? originalRearIndex = 0;
            string originalRearImagePath = string.Empty;
            string originalInputRearImagePath = string.Empty;
            string originalRearExtractPath = string.Empty;

            // The target's rear page is captured here because MovePageToRear overwrites all four
            // rear fields. Only RearImagePath decides whether a rear page counts as present.
            if (!string.IsNullOrWhiteSpace(toItem.RearImagePath))
            {
                originalRearIndex = toItem.RearImageIndex;
                originalRearImagePath = toItem.RearImagePath;
                originalInputRearImagePath = toItem.InputRearImagePath;
                originalRearExtractPath = toItem.RearImageExtractPath;
            }

            // Both branches do the same steps and differ only in which page of fromItem is taken.
            // Example: fromItem has front page 3 and rear page 4, and toItem has rear page 9. With
            // the flag true, toItem gets page 3 as its rear, and fromItem gets page 9 as its front
            // and keeps page 4 as its rear.
            if (isRearImageCurrentlyFrontPage)
            {
                MovePageToRear(fromItem, toItem, true);
                if (string.IsNullOrWhiteSpace(originalRearImagePath))
                {
                    //No rear in item because rear image is front in other item
                    ShiftPages(fromItem, toItem, true);
                }
                else
                {
                    SwapPages(fromItem, true, originalRearImagePath, originalRearIndex, originalInputRearImagePath, originalRearExtractPath);
                }
            }
            else
            {
                MovePageToRear(fromItem, toItem, false);
                if (string.IsNullOrWhiteSpace(originalRearImagePath))
                {
                    //No rear in item because rear image is front in other item
                    ShiftPages(fromItem, toItem, false);
                }
                else
                {
                    SwapPages(fromItem, false, originalRearImagePath, originalRearIndex, originalInputRearImagePath, originalRearExtractPath);
                }
            }

            //Set focus
            toItem.RemoveFocus(ImageFocus.RearMissing);

            //Save in db
            List<Item> items = new List<Item>(2);
            items.Add(toItem);
            items.Add(fromItem);
            // Save must report one row per item, so any other count is treated as failure.
            // Transaction items renumbered by ShiftPages were saved earlier and are not part of
            // this count.
            if (_itemRepository.Save(items) != 2)
            {
                throw new System.Exception("Error occurred trying to set new rear image for specified front image.  Items could not be saved to database.");
            }
        }

        /// <summary>
        /// All four fields of a page (path, index, input path, extract path) move together here and
        /// in every other method of this class.
        /// </summary>
        private void MovePageToRear(Item fromItem, Item toItem, bool fromFrontPage)
        {
            toItem.RearImagePath = fromFrontPage ? fromItem.FrontImagePath : fromItem.RearImagePath;
            toItem.RearImageIndex = fromFrontPage ? fromItem.FrontImageIndex : fromItem.RearImageIndex;
            toItem.InputRearImagePath = fromFrontPage ? fromItem.InputFrontImagePath : fromItem.InputRearImagePath;
            toItem.RearImageExtractPath = fromFrontPage ? fromItem.FrontImageExtractPath : fromItem.RearImageExtractPath;
            //Leave fromItem as is - it is still missing the rear image with only that specific rear page moved
        }

        /// <summary>
        /// Closes the gap left in fromItem when no page came back in exchange. With frontMoved
        /// true, its rear page becomes its front. Either way its rear slot is emptied, and the loop
        /// below fills it again if a later item in the same transaction is shifted.
        /// </summary>
        private void ShiftPages(Item fromItem, Item toItem, bool frontMoved)
        {
            if (frontMoved)
            {
                //Move rear code front over top of fromItem front code
                fromItem.FrontImagePath = fromItem.RearImagePath;
                fromItem.FrontImageIndex = fromItem.RearImageIndex;
                fromItem.InputFrontImagePath = fromItem.InputRearImagePath;
                fromItem.FrontImageExtractPath = fromItem.RearImageExtractPath;
            }
            //clear rear code from item
            fromItem.RearImagePath = string.Empty;
            fromItem.RearImageIndex = 0;
            fromItem.InputRearImagePath = string.Empty;
            fromItem.RearImageExtractPath = string.Empty;

            // An item with no TransactionId, or one of zero, gets only the local change above.
            if (fromItem.TransactionId.GetValueOrDefault() > 0)
            {
                //Renumber all items after current item
                var transactionId = fromItem.TransactionId.GetValueOrDefault();
                List<Item> itemsInTransaction = this._itemRepository.GetItemsByTransaction(transactionId, false);
                // fromItem and toItem are dropped from the loaded list so that only the in-memory
                // copies the caller saves are changed. If an item is not found, FirstOrDefault
                // gives null and Remove just returns false.
                itemsInTransaction.Remove(itemsInTransaction.FirstOrDefault(i => i.Id == toItem.Id));
                itemsInTransaction.Remove(itemsInTransaction.FirstOrDefault(i => i.Id == fromItem.Id));
                // Sorting by front index, with a missing index counted as 0, gives the page order
                // the shift walks in.
                itemsInTransaction = itemsInTransaction.OrderBy(i => i.FrontImageIndex.GetValueOrDefault()).ToList();

                Item lastItem = fromItem;
                foreach (Item currentItem in itemsInTransaction)
                {
                    // An item is shifted only when its front page lies after the previous item's
                    // current front page. Example: fromItem now has front 4, item A has 5/6 and
                    // item B has 7/8. fromItem gets rear 5, A becomes 6/7, and B becomes 8 with no
                    // rear.
                    if (currentItem.FrontImageIndex.GetValueOrDefault() > lastItem.FrontImageIndex.GetValueOrDefault())
                    {
                        //Set rear edge code of the last item modified to the front of the current item
                        lastItem.RearImagePath = currentItem.FrontImagePath;
                        lastItem.RearImageIndex = currentItem.FrontImageIndex;
                        lastItem.InputRearImagePath = currentItem.InputFrontImagePath;
                        lastItem.RearImageExtractPath = currentItem.FrontImageExtractPath;

                        //Move rear edge code to front edge code
                        currentItem.FrontImagePath = currentItem.RearImagePath;
                        currentItem.FrontImageIndex = currentItem.RearImageIndex;
                        currentItem.InputFrontImagePath = currentItem.InputRearImagePath;
                        currentItem.FrontImageExtractPath = currentItem.RearImageExtractPath;

                        //clear rear edge code - the next shifted item's front fills it, the last one keeps none
                        currentItem.RearImagePath = string.Empty;
                        currentItem.RearImageIndex = 0;
                        currentItem.InputRearImagePath = string.Empty;
                        currentItem.RearImageExtractPath = string.Empty;
                    }
                    // lastItem is updated even for skipped items, so the next comparison uses that
                    // item's front index.
                    lastItem = currentItem;
                }

                //modified list will not include the last item in the transaction since it does not have a rear edge
                //remove that item if there's no picture to fix
                int countItemsInTransaction = itemsInTransaction.Count;
                if (countItemsInTransaction > 0)
                {
                    // The last item has nothing behind it to pull forward. If its rear slot was
                    // already empty, the shift leaves it with neither page, and it is not saved.
                    if (itemsInTransaction[countItemsInTransaction - 1] != null && string.IsNullOrWhiteSpace(itemsInTransaction[countItemsInTransaction - 1].FrontImagePath)
                        && string.IsNullOrWhiteSpace(itemsInTransaction[countItemsInTransaction - 1].RearImagePath))
                    {
                        itemsInTransaction.Remove(itemsInTransaction.FirstOrDefault(i => i.Id == itemsInTransaction[countItemsInTransaction - 1].Id));
                    }
                }

                if (itemsInTransaction.Count > 0)
                {
                    //Save items from transaction that were modified - fromItem and toItem are saved by the caller
                    this._itemRepository.Save(itemsInTransaction);
                }
            }
        }

        /// <summary>
        /// Puts toItem's former rear page into the slot fromItem just gave away, so the two items
        /// trade pages and no other item changes.
        /// </summary>
        private void SwapPages(Item fromItem, bool isFront, string originalRearImagePath, int? originalRearIndex, string originalInputRearImagePath, string originalRearExtractPath)
        {
            //try to put back in place (swap)
            if (isFront)
            {
                fromItem.FrontImagePath = originalRearImagePath;
                fromItem.FrontImageIndex = originalRearIndex;
                fromItem.InputFrontImagePath = originalInputRearImagePath;
                fromItem.FrontImageExtractPath = originalRearExtractPath;
            }
            else
            {
                fromItem.RearImagePath = originalRearImagePath;
                fromItem.RearImageIndex = originalRearIndex;
                fromItem.InputRearImagePath = originalInputRearImagePath;
                fromItem.RearImageExtractPath = originalRearExtractPath;
            }
        }
    }
}
