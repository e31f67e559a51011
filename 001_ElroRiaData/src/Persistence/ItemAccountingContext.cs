using ElroRia.Data.Models;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// This class is used to get an item's accounting records. The ReviewedBy user name is stored in the base class's ReviewedByUserName property.
    /// This class is not expected to be called outside of the persitence layer.
    /// </summary>
    internal class ItemAccountingContext : ItemAccounting
    {
        /// <summary>
        /// Builds a fully populated record in one step, so every property is set from the arguments
        /// and no default from the base class survives. Only isAgent is non-nullable here; the
        /// other values may come in as null.
        /// </summary>
        public ItemAccountingContext(
            string reviewedByUserName, int? reviewedByUserId, int? cashEquivalentType, bool? isForeign, long? transactionId,
            string checkTypeName, string generalLedgerAccount, bool isAgent
            ) 
        {
            this.ReviewedByUserName = reviewedByUserName;
            this.ReviewedByUserId = reviewedByUserId;
            this.CashEquivalentType = cashEquivalentType;
            this.IsForeign = isForeign;
            this.TransactionId = transactionId;
            this.CheckTypeName = checkTypeName;
            this.GeneralLedgerAccount = generalLedgerAccount;
            this.IsAgent = isAgent;
        }
    }
}
