/*
 * Links coupon items to the check items that follow them in an ordered list, and flags coupons
 * whose totals do not agree with those checks. GetSequentialItemTypesAmountTotal sums a run of
 * same-type items, and MarkOutOfOrderCoupons uses it to compare a coupon run with the next check
 * run. SetItemUsingCoupon and ReorderCouponsAndChecks record the preceding coupon's Id on an item.
 * When MatchPays is set, they also copy the coupon amount into an item that lacks one, and
 * ReorderCouponsAndChecks then saves the whole list. CouponsMode gates MarkOutOfOrderCoupons and
 * SetItemUsingCoupon but not ReorderCouponsAndChecks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;

namespace ElroRia.Data
{
    public class RemittanceManager
    {
        private readonly InstanceConfig _instanceConfig;
        private Logger _logger = new Logger(AuditType.GeneralItem);

        public RemittanceManager(InstanceConfig instanceConfig)
        {
            _instanceConfig = instanceConfig;
            
            if (_instanceConfig == null)
            {
                throw new ArgumentNullException(nameof(instanceConfig), "Configuration settings must be specified and cannot be null.");
            }
        }
        
        /// <summary>
        /// Sums Amount, with null counted as 0, from startIndex onward and stops at the first item
        /// whose ItemType differs; a null ItemType compares as 0. A negative start, such as -1 from
        /// a failed FindIndex, gives 0, and so does a start past the end. Example: Coupon 50,
        /// Coupon 30, Check 80 from index 0 for Coupon gives 80.
        /// </summary>
        public decimal GetSequentialItemTypesAmountTotal(List<Item> itemList, int startIndex, int itemType)
        {
            decimal itemAmountTotal = 0;
            
            if(startIndex < 0)
                return itemAmountTotal;
                    
            for (int i = startIndex; i < itemList.Count; i++)
            {
                if (itemList[i].ItemType.GetValueOrDefault(0) != itemType)
                {
                    break;
                }

                itemAmountTotal += itemList[i].Amount.GetValueOrDefault();
            }

            return itemAmountTotal;
        }

        /// <summary>
        /// The totals are compared only for a coupon at index i when tempIndex equals i - 1;
        /// otherwise tempIndex just moves to i. Example: Coupon 50, Coupon 30, Check 80. At i = 1
        /// the coupon run from index 0 totals 80, and the check run from the first check at or
        /// after i also totals 80. Nothing is flagged and tempIndex moves to 1, just before the
        /// check. With Check 70 instead, the coupon at index 0 is flagged and set to
        /// WaitingForReview.
        /// </summary>
        public void MarkOutOfOrderCoupons(List<Item> itemList)
        {
            if (!_instanceConfig.CouponsMode)
                return;
            
            int tempIndex = 0;
            decimal couponAmountSum, itemAmountSum;
            bool itemAmountSumMatches;
            
            for (int i = 0; i < itemList.Count; i++)
            {
                if (itemList[i].ItemType.GetValueOrDefault() == (int)ItemType.Coupon)
                {
                    itemAmountSumMatches = false;
                    int tempCurItemIndex = 0;

                    if (tempIndex == i - 1)
                    {
                        couponAmountSum = GetSequentialItemTypesAmountTotal(itemList, tempIndex, (int)ItemType.Coupon);
                        
                        tempCurItemIndex = itemList.FindIndex(i, item => item.ItemType == (int)ItemType.Check);
                        itemAmountSum = GetSequentialItemTypesAmountTotal(itemList, tempCurItemIndex, (int)ItemType.Check);

                        // A zero check total also fails; that covers a coupon with no check after
                        // it, since FindIndex returns -1 and the sum is then 0.
                        if(couponAmountSum != itemAmountSum || itemAmountSum == 0)
                        {
                            itemList[i-1].AddFocus(ErrorFocus.CouponOutOfOrder);
                            itemList[i-1].ItemStatus = (int)ItemStatus.WaitingForReview;   
                        }
                        else
                        {
                            itemAmountSumMatches = true;
                        }    
                    }

                    // A coupon in the last position has no check after it, so it is always
                    // flagged.
                    if (i == itemList.Count - 1)
                    {
                        itemList[i].AddFocus(ErrorFocus.CouponOutOfOrder);
                        itemList[i].ItemStatus = (int)ItemStatus.WaitingForReview;
                    }

                    if (itemAmountSumMatches)
                    {
                        tempIndex = tempCurItemIndex - 1;
                    }
                    else
                    {
                        tempIndex = i;   
                    }
                }
            }
        }

        /// <summary>
        /// Returns the coupon amount still left for the next item. CouponItemId is set whenever
        /// CouponsMode is on, even when MatchPays is off. Example: with lastCouponAmount 120 and an
        /// item with no Amount, the item gets 120 and 0 is returned, so the next item keeps its own
        /// amount.
        /// </summary>
        public decimal SetItemUsingCoupon(Item item, decimal lastCouponAmount, long? lastCouponItemId)
        {
            if (!_instanceConfig.CouponsMode)
                return lastCouponAmount;

            item.CouponItemId = lastCouponItemId;

            if (!_instanceConfig.MatchPays)
                return lastCouponAmount;
            
            if (lastCouponAmount > 0 && item.Amount.GetValueOrDefault() == 0)
            {
                item.Amount = lastCouponAmount;
                item.ResetFocus(AmountFocus.Passed);
                
                if (!item.IsFocusFlagSet()) 
                    item.ItemStatus = (int)ItemStatus.ReadyForExport;
                
                lastCouponAmount = 0;
            }

            return lastCouponAmount;
        }

        /// <summary>
        /// No item is moved in the list. Each item gets a ReviewDateTime one second after the one
        /// before it. Each non-coupon gets the Id of the latest coupon above it, or -1 if there is
        /// none. Only the first item after a coupon takes the coupon amount, and only when its CAR
        /// is null or 0 and MatchPays is on. Returns false for a null or empty list or for a failed
        /// save; the changes made in memory stay either way.
        /// </summary>
        public bool ReorderCouponsAndChecks(List<Item> itemList)
        {
            if (itemList == null || itemList.Count <= 0)
                return false;
            
            decimal couponAmount = 0;
            long currentCouponId = -1;
            int itemIndex = 0;
            DateTime currentDateTime = DateTime.Now;

            foreach (var item in itemList)
            {
                item.ReviewDateTime = currentDateTime;
                currentDateTime = currentDateTime.AddSeconds(1);
                
                if (item.ItemType.GetValueOrDefault() == (int)ItemType.Coupon)
                {
                    couponAmount = item.Amount.GetValueOrDefault();
                    currentCouponId = item.Id;
                    itemIndex = 0;
                    UpdateCouponStatus(item, ErrorFocus.Passed);
                }
                else
                {
                    itemIndex++;
                    item.CouponItemId = currentCouponId;

                    if (itemIndex == 1) // This is the first item for this coupon
                    {
                        if (item.CAR.GetValueOrDefault() == 0 && _instanceConfig.MatchPays)
                        {
                            item.Amount = couponAmount;
                            item.ResetFocus(AmountFocus.Passed);
                
                            if (!item.IsFocusFlagSet()) 
                                item.ItemStatus = (int)ItemStatus.ReadyForExport;
                        }
                    }
                }
            }
            
            try
            {
                var itemRepository = new ItemRepository();
                itemRepository.Save(itemList);
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogErrorMessage(ex, "Cannot save reordered coupons to the database.");
                return false;
            }

        }
        
        /// <summary>
        /// Sets ReadyForExport only when all four focus fields are null or 0 after the new focus is
        /// added; otherwise the coupon is set to WaitingForReview.
        /// </summary>
        private static void UpdateCouponStatus(Item coupon, ErrorFocus toErrorFocus)
        {
            coupon.AddFocus(toErrorFocus);
            
            if (coupon.ImageFocus.GetValueOrDefault() == 0
                && coupon.AmountFocus.GetValueOrDefault() == 0
                && coupon.MicrFocus.GetValueOrDefault() == 0
                && coupon.ErrorFocus.GetValueOrDefault() == 0)
            {
                coupon.ItemStatus = (int)ItemStatus.ReadyForExport;
            }
            else
            {
                coupon.ItemStatus = (int)ItemStatus.WaitingForReview;
            }
        }
    }
}
