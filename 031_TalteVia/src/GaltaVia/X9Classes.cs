using System;
using System.Collections;
using System.Xml.Serialization;
using System.IO;

namespace GaltaVia
{
    /// <summary>
    /// Serializable so it can be kept in session or ViewState between requests.
    /// </summary>
    [Serializable()]
    public class BreadCrumb
    {
        /// <summary>
        /// Holds the selected file, cash letter, bundle and item at each browse level.
        /// </summary>
        public long FileID { get; set; }
        public string FileName { get; set; }
        public long CashLetterID { get; set; }
        public string CashLetterName { get; set; }
        public long BundleID { get; set; }
        public string BundleName { get; set; }
        public long ItemID { get; set; }
        public long ReturnItemID { get; set; }
        public long CreditItemID { get; set; }
        public string ItemName { get; set; }
        public System.Collections.ArrayList path { get; set; }
        public int ItemCount { get; set; }
        /// <summary>
        /// Null leaves items unfiltered by status.
        /// </summary>
        public MelsaRia.X9SQL.EItemStatus? ItemStatus { get; set; }
        public bool DuplicatesOnly { get; set; }
        public DateTime? Day { get; set; }
        public int? ItemCategoryID { get; set; }

        public BreadCrumb()
        {
            DuplicatesOnly = false;
        }
    }

#if X9WEB_G1 // the older BrowseEventArgs; 007 GaltaVia/BrowseEventArgs.cs is the copy built
    [Serializable()]
    public class BrowseEventArgs : EventArgs
    {
        /// <summary>
        /// The numeric values follow declaration order starting at 0, so inserting a member shifts
        /// every later value.
        /// </summary>
        public enum BrowseAction
        {
            GoBack = 0,
            ShowFiles,
            ShowCashLetters,
            ShowBundles,
            ShowItems,
            ShowItem,
            ShowDuplicates,
            ShowDupsReturned,
            ShowMarkedReturn,
            ShowReturned,
            RemoveFile,
            ShowCustomCategory,
            PrintFile,
            ShowWaitingReview
        }
        /// <summary>
        /// Next is 0, so a default or unset level reads as Next, not File.
        /// </summary>
        public enum BrowseLevel
        {
            Next = 0,
            File,
            CashLetter,
            Bundle,
            Item
        }

        /// <summary>
        /// All is last, so it is not the default value; the constructors set it explicitly.
        /// </summary>
        public enum BrowseStatus
        {
            Presented = 0,
            MarkedForReturn,
            Returned,
            WaitingReview,
            InvalidForReturn,
            All
        }

        public long SelectedID { get; set; }
        public int SelectedIndex { get; set; }
        public string SelectedElement { get; set; }
        public BrowseAction Action { get; set; }
        public BrowseLevel Level { get; set; }
        public BrowseStatus StatusFilter { get; set; }
        public int ElementCount { get; set; }
        public long ReturnItemID { get; set; }
        public long CreditItemID { get; set; }
        public int ActionContext { get; set; }
        public MelsaRia.X9SQL.EItemStatus? OverrideItemStatus { get; set; }

        /// <summary>
        /// Built fresh on each read from the three IDs, so changes to them show in the next read.
        /// </summary>
        public MelsaRia.X9SQL.ItemIdentifier ItemIdentifier
        {
            get { return new MelsaRia.X9SQL.ItemIdentifier(this.SelectedID, this.ReturnItemID, this.CreditItemID); }
        }


        /// <summary>
        /// Display text for a status filter; WaitingReview is shown as "Marked for Review", and any
        /// unnamed value gives "Unknown".
        /// </summary>
        public static string StatusFilterText(BrowseStatus status)
        {
            switch (status)
            {
                case GaltaVia.BrowseEventArgs.BrowseStatus.All:
                    return "All";
                case GaltaVia.BrowseEventArgs.BrowseStatus.Presented:
                    return "Presented";
                case GaltaVia.BrowseEventArgs.BrowseStatus.MarkedForReturn:
                    return "Marked for Return";
                case GaltaVia.BrowseEventArgs.BrowseStatus.Returned:
                    return "Returned";
                case GaltaVia.BrowseEventArgs.BrowseStatus.WaitingReview:
                    return "Marked for Review";
                case GaltaVia.BrowseEventArgs.BrowseStatus.InvalidForReturn:
                    return "Invalid for Return";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// All has no item status of its own and reads back as Presented.
        /// </summary>
        public MelsaRia.X9SQL.EItemStatus ItemStatus
        {
            get
            {
                switch (StatusFilter)
                {
                    case GaltaVia.BrowseEventArgs.BrowseStatus.MarkedForReturn:
                        return MelsaRia.X9SQL.EItemStatus.MarkedForReturn;
                    case GaltaVia.BrowseEventArgs.BrowseStatus.Presented:
                        return MelsaRia.X9SQL.EItemStatus.Presented;
                    case GaltaVia.BrowseEventArgs.BrowseStatus.Returned:
                        return MelsaRia.X9SQL.EItemStatus.Returned;
                    case GaltaVia.BrowseEventArgs.BrowseStatus.WaitingReview:
                        return MelsaRia.X9SQL.EItemStatus.WaitingReview;
                    case GaltaVia.BrowseEventArgs.BrowseStatus.InvalidForReturn:
                        return MelsaRia.X9SQL.EItemStatus.InvalidForReturn;
                    case GaltaVia.BrowseEventArgs.BrowseStatus.All:
                    default:
                        return MelsaRia.X9SQL.EItemStatus.Presented;
                }
            }
            // Item statuses with no matching filter leave StatusFilter as it was.
            set
            {
                switch (value)
                {
                    case MelsaRia.X9SQL.EItemStatus.MarkedForReturn:
                        this.StatusFilter = GaltaVia.BrowseEventArgs.BrowseStatus.MarkedForReturn;
                        break;
                    case MelsaRia.X9SQL.EItemStatus.Presented:
                        this.StatusFilter = GaltaVia.BrowseEventArgs.BrowseStatus.Presented;
                        break;
                    case MelsaRia.X9SQL.EItemStatus.Returned:
                        this.StatusFilter = GaltaVia.BrowseEventArgs.BrowseStatus.Returned;
                        break;
                    case MelsaRia.X9SQL.EItemStatus.WaitingReview:
                        this.StatusFilter = GaltaVia.BrowseEventArgs.BrowseStatus.WaitingReview;
                        break;
                    case MelsaRia.X9SQL.EItemStatus.InvalidForReturn:
                        this.StatusFilter = GaltaVia.BrowseEventArgs.BrowseStatus.InvalidForReturn;
                        break;
                    default:
                        break;
                }
            }
        }


        /// <summary>
        /// Maps the browse action to the item status the list is filtered by; null means no status
        /// filter.
        /// </summary>
        public MelsaRia.X9SQL.EItemStatus? ItemStatusFromAction
        {
            get
            {
                switch(this.Action)
                {
                    case BrowseAction.ShowItems:
                        return MelsaRia.X9SQL.EItemStatus.Presented;
                    // Duplicates are listed whatever their status, while ShowDupsReturned limits
                    // them to Returned.
                    case BrowseAction.ShowDuplicates:
                        return null;
                    case BrowseAction.ShowDupsReturned:
                        return MelsaRia.X9SQL.EItemStatus.Returned;
                    case BrowseAction.ShowWaitingReview:
                        return MelsaRia.X9SQL.EItemStatus.WaitingReview;
                    case BrowseAction.ShowMarkedReturn:
                        return MelsaRia.X9SQL.EItemStatus.MarkedForReturn;
                    case BrowseAction.ShowReturned:
                        return MelsaRia.X9SQL.EItemStatus.Returned;
                    default:
                        return null;
                }
            }
        }


        /// <summary>
        /// True for both duplicate actions, so either one lists duplicates only.
        /// </summary>
        public bool DuplicatesOnlyFromAction
        {
            get
            {
                return ((this.Action == BrowseAction.ShowDuplicates) || (this.Action == BrowseAction.ShowDupsReturned));
            }
        }


        /// <summary>
        /// Defaults to GoBack at File level with no status filter; ElementCount stays 0 here, while
        /// the other constructors set it to 1 or to the given count.
        /// </summary>
        public BrowseEventArgs()
        {
            SelectedID = 0;
            ReturnItemID = 0;
            CreditItemID = 0;
            SelectedElement = "";
            SelectedIndex = 0;
            Action = BrowseAction.GoBack;
            Level = BrowseLevel.File;
            StatusFilter = BrowseStatus.All;
            ActionContext = 0;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement)
        {
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedElement = SelectedElement;
            this.SelectedIndex = 0;
            this.Action = Action;
            this.Level = BrowseLevel.File;
            this.StatusFilter = BrowseStatus.All;
            this.ElementCount = 1;
        }

        /// <summary>
        /// The only constructor that takes the return and credit item IDs for an item.
        /// </summary>
        public BrowseEventArgs(BrowseAction Action, long SelectedID, long ReturnItemID, long CreditItemID, string SelectedElement)
        {
            this.SelectedID = SelectedID;
            this.ReturnItemID = ReturnItemID;
            this.CreditItemID = CreditItemID;
            this.SelectedElement = SelectedElement;
            this.SelectedIndex = 0;
            this.Action = Action;
            this.StatusFilter = BrowseStatus.All;
            this.Level = BrowseLevel.File;
            this.ElementCount = 1;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement, BrowseLevel Level)
        {
            this.Action = Action;
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedIndex = 0;
            this.SelectedElement = SelectedElement;
            this.Level = Level;
            this.StatusFilter = BrowseStatus.All;
            this.ElementCount = 1;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement, int SelectedIndex, BrowseLevel Level)
        {
            this.Action = Action;
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedIndex = SelectedIndex;
            this.SelectedElement = SelectedElement;
            this.Level = Level;
            this.StatusFilter = BrowseStatus.All;
            this.ElementCount = 1;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement, int SelectedIndex, BrowseLevel Level, BrowseStatus Status)
        {
            this.Action = Action;
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedIndex = SelectedIndex;
            this.SelectedElement = SelectedElement;
            this.Level = Level;
            this.StatusFilter = Status;
            this.ElementCount = 1;
            this.ActionContext = 0;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement, int SelectedIndex, BrowseLevel Level, BrowseStatus Status, int ElementCount)
        {
            this.Action = Action;
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedIndex = SelectedIndex;
            this.SelectedElement = SelectedElement;
            this.Level = Level;
            this.StatusFilter = Status;
            this.ElementCount = ElementCount;
            // Assigns the property to itself, so ActionContext keeps its default of 0.
            this.ActionContext = ActionContext;
        }

        public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement, int SelectedIndex, BrowseLevel Level, int ElementCount)
        {
            this.Action = Action;
            this.SelectedID = SelectedID;
            this.ReturnItemID = 0;
            this.CreditItemID = 0;
            this.SelectedIndex = SelectedIndex;
            this.SelectedElement = SelectedElement;
            this.Level = Level;
            this.StatusFilter = BrowseStatus.All;
            this.ElementCount = ElementCount;
        }

    }

#endif
}
