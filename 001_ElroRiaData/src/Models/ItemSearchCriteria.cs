using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Item search criteria
    /// </summary>
    public class ItemSearchCriteria
    {
        /// <summary>
        /// Section list
        /// </summary>
        public List<long> SectionIdList { get; set; }

        /// <summary>
        /// Sequence from
        /// </summary>
        public long? SeqLow { get; set; }

        /// <summary>
        /// Sequence to
        /// </summary>
        public long? SeqHigh { get; set; }
        
        /// <summary>
        /// Transaction name from
        /// </summary>
        public string TransactionNameLow { get; set; }

        /// <summary>
        /// Transaction name to
        /// </summary>
        public string TransactionNameHigh { get; set; }

        /// <summary>
        /// Batch name from
        /// </summary>
        public string BatchNameLow { get; set; }

        /// <summary>
        /// Batch name to
        /// </summary>
        public string BatchNameHigh { get; set; }

        /// <summary>
        /// Batch create date from
        /// </summary>
        public DateTime? BatchCreateDateLow { get; set; }

        /// <summary>
        /// Batch create date to
        /// </summary>
        public DateTime? BatchCreateDateHigh { get; set; }

        /// <summary>
        /// Batch approved date from
        /// </summary>
        public DateTime? BatchApprovedDateLow { get; set; }

        /// <summary>
        /// Batch approved date to
        /// </summary>
        public DateTime? BatchApprovedDateHigh { get; set; }

        /// <summary>
        /// Deposit account from
        /// </summary>
        public string DepositAccountLow { get; set; }

        /// <summary>
        /// Deposit account to
        /// </summary>
        public string DepositAccountHigh { get; set; }

        /// <summary>
        /// Account from
        /// </summary>
        public string AccountLow { get; set; }

        /// <summary>
        /// Account to
        /// </summary>
        public string AccountHigh { get; set; }

        /// <summary>
        /// Policy account from
        /// </summary>
        public string PolicyAccountLow { get; set; }

        /// <summary>
        /// Policy account to
        /// </summary>
        public string PolicyAccountHigh { get; set; }

        /// <summary>
        /// Suspense account from
        /// </summary>
        public string SuspenseAccountLow { get; set; }

        /// <summary>
        /// Suspense account to
        /// </summary>
        public string SuspenseAccountHigh { get; set; }

        /// <summary>
        /// Routing from
        /// </summary>
        public string RoutingLow { get; set; }

        /// <summary>
        /// Routing to
        /// </summary>
        public string RoutingHigh { get; set; }

        /// <summary>
        /// Check number from
        /// </summary>
        public string CheckNumberLow { get; set; }

        /// <summary>
        /// Check number to
        /// </summary>
        public string CheckNumberHigh { get; set; }

        /// <summary>
        /// Amount from
        /// </summary>
        public decimal? AmountLow { get; set; }

        /// <summary>
        /// Amount to
        /// </summary>
        public decimal? AmountHigh { get; set; }

        /// <summary>
        /// Amount confidence from
        /// </summary>
        public int? AmountConfLow { get; set; }

        /// <summary>
        /// Amount confidence to
        /// </summary>
        public int? AmountConfHigh { get; set; }

        /// <summary>
        /// Micr confidence from
        /// </summary>
        public int? MicrConfLow { get; set; }

        /// <summary>
        /// Micr confidence to
        /// </summary>
        public int? MicrConfHigh { get; set; }

        /// <summary>
        /// Reviewers
        /// </summary>
        public int? ReviewedByUserId { get; set; }

        /// <summary>
        /// Last access
        /// </summary>
        public int? LastAccessUserId { get; set; }
        
        /// <summary>
        /// ItemReserved
        /// </summary>
        public bool? IsItemReserved { get; set; }

        /// <summary>
        /// CashEquivalentType
        /// </summary>
        public CashEquivalentType? CashEquivalentType { get; set; }
        
        /// <summary>
        /// IsForeign
        /// </summary>
        public bool? IsForeign { get; set; }

        /// <summary>
        /// Whether or not the user has sent this batch back to DE.
        /// </summary>
        public bool? IsSendBack { get; set; }

        /// <summary>
        /// ItemStatus
        /// </summary>
        public ItemStatus? ItemStatus { get; set; }

        /// <summary>
        /// BatchStatus
        /// </summary>
        public BatchStatus? BatchStatus { get; set; }

        /// <summary>
        /// ItemIdLow
        /// </summary>
        public long? ItemIdLow { get; set; }

        /// <summary>
        /// ItemIdHigh
        /// </summary>
        public long? ItemIdHigh { get; set; }

        /// <summary>
        /// TransactionIdLow
        /// </summary>
        public long? TransactionIdLow { get; set; }

        /// <summary>
        /// TransactionIdHigh
        /// </summary>
        public long? TransactionIdHigh { get; set; }

        /// <summary>
        /// BatchIdLow
        /// </summary>
        public long? BatchIdLow { get; set; }

        /// <summary>
        /// BatchIdHigh
        /// </summary>
        public long? BatchIdHigh { get; set; }

        /// <summary>
        /// IsDebug
        /// </summary>
        public bool? IsDebug { get; set; }

        /// <summary>
        /// SortByFields
        /// </summary>
        public List<ItemSearchCriteriaSortBy> SortByFields { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public ItemSearchCriteria() { SortByFields = new List<ItemSearchCriteriaSortBy>();  SectionIdList = new List<long>();  }

        /// <summary>
        /// Consts for sortby
        /// </summary>
        public enum ItemSearchCriteriaSortBy
        { 
            /// <summary>
            /// Members have no explicit values, so their integers follow declaration order; adding
            /// or reordering members changes the numbers of any stored or sent values.
            /// </summary>
            SequenceNumber, 
            TransactionName, 
            BatchName, 
            Routing, 
            CheckNumber, 
            Amount, 
            ItemId,
            BatchId,
            TransactionId
        }
    }
}
