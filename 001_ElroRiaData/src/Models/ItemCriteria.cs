using ElroRia.Data;
using ElroRia.Data.Types;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// A set of criteria for getting items.
    /// </summary>
    [Serializable]
    public class ItemCriteria : ItemCriteriaBase
    {
        /// <summary>
        /// Only return checks with a sequence >= this property.
        /// </summary>
        public long? SequenceFrom { get; set; }

        /// <summary>
        /// Only return checks with a sequence <= this property
        /// </summary>
        public long? SequenceTo { get; set; }

        /// <summary>
        /// Whether or not to exclude rejects from the search
        /// </summary>
        public bool? ExcludeRejects { get; set; } = false;

        /// <summary>
        /// OrderBy
        /// </summary>
        public ItemOrderBy OrderBy { get; set; }

        /// <summary>
        /// Default Constructor.
        /// </summary>
        public ItemCriteria()
        {
            // Both bounds start open; a null bound means no limit on that side.
            SequenceFrom = null;
            SequenceTo = null;
        }
    }

    /// <summary>
    /// Contains the item criteria for the coding center item criteria dialog which controls which items to display, the sorting method, etc.
    /// </summary>
    [Serializable]
    public class ItemCriteriaBase
    {
        /// <summary>
        /// Retrieves only items in a batch with this id.
        /// </summary>
        public long? BatchId { get; set; }

        /// <summary>
        /// Gets only items from a file with this id.
        /// </summary>
        public long? FileId { get; set; }

        /// <summary>
        /// Gets only items from a transaction with this id.
        /// </summary>
        public long? TransactionId { get; set; }

        /// <summary>
        /// Status by which to retrieve items.
        /// </summary>
        public ItemStatus? ItemStatus { get; set; }

        /// <summary>
        /// Retrieves items only with this item type.
        /// </summary>
        public ItemType? ItemType { get; set; }

        /// <summary>
        /// If true, retrieves only rejected items.
        /// </summary>
        public bool? FocusOnImage { get; set; }

        /// <summary>
        /// If true, retrieves only microed items.
        /// </summary>
        public bool? FocusOnMicr { get; set; }

        /// <summary>
        /// If true, retrieves only items with an amount problem.
        /// </summary>
        public bool? FocusOnAmount { get; set; }

        /// <summary>
        /// If true, retrieves only items with an error of any kind.
        /// </summary>
        public bool? FocusOnError { get; set; }

        /// <summary>
        /// If true, retrieves only duplicate items.
        /// </summary>
        public bool? FocusOnDuplicate { get; set; } 

        /// <summary>
        /// if true, retrieves only items with an account problem.
        /// </summary>
        public bool? FocusOnAccount { get; set; }

        /// <summary>
        /// If true, retrieves items ordered by ascending.
        /// </summary>
        public bool OrderAsc { get; set; }

        /// <summary>
        /// A set of filters specifying any error focus marks.
        /// </summary>
        public List<ErrorFocus> ErrorFocusFilters { get; set; }

        /// <summary>
        /// Filter items by the given currency type.
        /// </summary>
        public CurrencyType? Currency { get; set; }

        /// <summary>
        /// Holds the coding center single focus setting.
        /// </summary>
        public SingleExceptionFocus? SingleFocus
        {
            // Checks run in a fixed order, so if several flags are set only the first one matched
            // is reported; Micr wins over Account, Amount, Image and Duplicate.
            get
            {
                if (FocusOnMicr == true)
                {
                    return SingleExceptionFocus.Micr;
                }
                else if (FocusOnAccount == true)
                {
                    return SingleExceptionFocus.Account;
                }
                else if (FocusOnAmount == true)
                {
                    return SingleExceptionFocus.Amount;
                }
                else if (FocusOnImage == true)
                {
                    return SingleExceptionFocus.Image;
                }
                else if (FocusOnDuplicate == true)
                {
                    return SingleExceptionFocus.Duplicate;
                }
                else
                {
                    // FocusOnError is not checked, so a criteria with only FocusOnError set
                    // reports All.
                    return SingleExceptionFocus.All;
                }
            }

            // Every setting clears all focus flags and the error focus filter list first, so the
            // result has at most one flag set.
            set
            {
                // reset everything to a good default
                ErrorFocusFilters = new List<ErrorFocus>();
                FocusOnAmount = false;
                FocusOnMicr = false;
                FocusOnImage = false;
                FocusOnError = false;
                FocusOnDuplicate = false;
                FocusOnAccount = false;
                // Null and All both leave every flag false; there is no value that sets
                // FocusOnError here.
                if (value != null)
                {
                    switch (value.Value)
                    {
                        case SingleExceptionFocus.Micr:
                            FocusOnMicr = true;
                            break;
                        case SingleExceptionFocus.Amount:
                            FocusOnAmount = true;
                            break;
                        case SingleExceptionFocus.Account:
                            FocusOnAccount = true;
                            break;
                        case SingleExceptionFocus.Image:
                            FocusOnImage = true;
                            break;
                        case SingleExceptionFocus.Duplicate:
                            FocusOnDuplicate = true;
                            break;
                        default:
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ItemCriteriaBase()
        {
            // The flags are initialized here as false rather than null so the SingleFocus getter
            // starts at All.
            this.ItemStatus = Data.Types.ItemStatus.NoStatus;
            this.FocusOnAmount = false;
            this.FocusOnMicr = false;
            this.FocusOnImage = false;
            this.FocusOnError = false;
            this.FocusOnDuplicate = false;
            this.FocusOnAccount = false;
            this.Currency = (CurrencyType?)null;
            this.ErrorFocusFilters = new List<ErrorFocus>();

            // Called last so OrderAsc starts as true; Default() resets only OrderAsc, not the
            // filters.
            Default();
        }

        /// <summary>
        /// Resets the item criteria to default.
        /// </summary>
        public void Default()
        {
            OrderAsc = true;
        }
    }
}
