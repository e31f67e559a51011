/*
 * Holds the totals for one item category plus eight parallel sub-status slots. SubCounts turns the
 * slots into SubCount objects. It uses X9Settings to map each slot to an item status and uses the
 * category's business unit to decide which empty slots to keep.
 */
using System;

namespace MelsaRia.X9SQL.Query
{
    public class SubCount
    {
        public DynItemStatus ItemStatus { get; set; }
        public int Count { get; set; }
        public decimal Amount { get; set; }

        /// <summary>
        /// The three-argument form stores an amount, while the two-argument form sets the amount to
        /// zero.
        /// </summary>
        public SubCount(DynItemStatus itemStatus, int count, decimal amount)
        {
            this.ItemStatus = itemStatus;
            this.Count = count;
            this.Amount = amount;
        }
        public SubCount(DynItemStatus itemStatus, int count)
        {
            this.ItemStatus = itemStatus;
            this.Count = count;
            this.Amount = decimal.Zero;
        }
    }
    public class ItemCategorySummary
    {
        public int? ItemCategoryID { get; set; }
        public int? TotalCount { get; set; }
        public decimal? TotalAmount { get; set; }
        
        /// <summary>
        /// Parallel arrays in which slot i lives at index i-1, the same index used in
        /// X9Settings.SubCategoryItemStatus.
        /// </summary>
        public int[] SubCount { get; set; }
        public decimal[] SubAmount { get; set; }

        public System.Collections.Generic.List<SubCount> SubCounts
        {
            get
            {
                // The list is rebuilt on every read and the setter discards its value. A null
                // category or an unknown business unit gives an empty list.
                System.Collections.Generic.List<SubCount> list = new System.Collections.Generic.List<SubCount>();
                if (this.ItemCategoryID != null)
                {
                    BusinessUnit bu = X9Settings.GetBusinessUnit(this.ItemCategoryID.Value);
                    if (bu == null)
                    {
                        return list;
                    }
                    for (int i = 1; i <= 8; ++i)
                    {
                        EItemStatus? substatus = null;
                        substatus = X9Settings.SubCategoryItemStatus[i - 1];
                        // A slot with no configured status is skipped even when its count is
                        // non-zero.
                        if (substatus.HasValue)
                        {
                            decimal amount = SubAmount[i - 1];
                            int count = SubCount[i - 1];
                            DynItemStatus ditem = new DynItemStatus(substatus.Value);
                            // A count of 3 is always listed, but a count of 0 is listed only when
                            // the business unit's SubQueues contains that status's int value.
                            if (count > 0 || bu.SubQueues.Contains((int)ditem))
                            {
                                list.Add(new SubCount(ditem, count, amount));
                            }
                        }
                    }
                }
                return list;
            } set { }
        }
        public string FullName { get { return X9Settings.GetItemCategoryFullName(this.ItemCategoryID); } internal set { } }

        public ItemCategorySummary()
        {
            // The size of 8 keeps the getter's indexes 0 to 7 in range.
            SubCount = new int[8]; SubAmount = new decimal[8]; 
        }
    }
}
