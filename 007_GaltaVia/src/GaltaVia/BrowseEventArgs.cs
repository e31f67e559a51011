/*
 * Carries one browse navigation request between pages and controls: what to do (Action), at which
 * level (Level), which record or position was picked (SelectedID, SelectedIndex, SelectedElement)
 * and which item statuses to filter on (StatusFilter). The constructors fill different subsets of
 * these. Unless a constructor is given them, StatusFilter starts as All and Level as File.
 * ItemStatus translates between the filter and the model's EItemStatus, and when the filter is All
 * it falls back to ItemStatusFromAction, which derives a status from the action itself.
 * StatusFilterText turns a filter into display text.
 */
using System;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;

namespace GaltaVia
{
	[Serializable]
    public class BrowseEventArgs : EventArgs
	{
		/// <summary>
		/// Members Next through DuplicateDetail take consecutive values 0 to 13, and every later
		/// member is an explicit alias of one of those. Aliased names therefore compare equal,
		/// cannot both appear as case labels in one switch, and ToString on such a value may give
		/// either name.
		/// </summary>
		public enum BrowseLevel : int
		{
			Next = 0,
			File,
			CashLetter,
			Bundle,
			Item,
			Day,
			// levels the browse pages and controls name; the plural and list names are the levels above
			None,
			Date,
			Daily,
			Institution,
			Agent,
			Lockbox,
			BalanceSummary,
			DuplicateDetail,
			/// <summary>
			/// Aliases from here on must keep explicit values: a member added after them without
			/// one would take the previous value plus one, e.g. after Bundles = Bundle (3) it would
			/// become 4, the same as Item.
			/// </summary>
			Days = Day,
			Files = File,
			Items = Item,
			BundleList = Bundle,
			FileCashLetter = CashLetter,
			// the return-deposit pages' names of the cash-letter and bundle levels (X9Wrapper switches on those)
			BrowseBundles = CashLetter,
			Categories = CashLetter,
			BrowseItems = Bundle,
			Bundles = Bundle,
		}
		/// <summary>
		/// Values 0 to 5 are fixed here, while the three deposit statuses borrow their numbers from
		/// EItemStatus. StatusFilterText lists all nine as case labels, which the compiler accepts
		/// only when they are distinct.
		/// </summary>
		public enum BrowseStatus
		{
			Presented = 0,
			MarkedForReturn = 1,
			Returned = 2,
			WaitingReview = 3,
			InvalidForReturn = 4,
			All = 5,
			MarkedForDeposit = (int)EItemStatus.MarkedForDeposit,
			Deposited = (int)EItemStatus.Deposited,
			InvalidForDeposit = (int)EItemStatus.InvalidForDeposit
		}
		/// <summary>
		/// Every member has an explicit number, so inserting or reordering members does not shift
		/// existing values; a new member needs its own unused number.
		/// </summary>
		public enum BrowseAction : int
		{
			GoBack = 0,
			ShowFiles = 1,
			ShowCashLetters = 2,
			ShowBundles = 3,
			ShowItems = 4,
			ShowItem = 5,
			ShowDuplicates = 6,
			ShowDupsReturned = 7,
			ShowMarkedReturn = 8,
			ShowReturned = 9,
			RemoveFile = 10,
			ShowCustomCategory = 11,
			PrintFile = 12,
			ShowWaitingReview = 13,
			ShowMarkedDeposit = 14,
			ShowDeposited = 15,
			ShowDupsDeposited = 16,
			ShowItemsByLevel = 17,	// takes an Level parameter specifying what level to show items for
			// actions the browse pages and controls raise
			BackToFiles = 18,
			Edit = 19,
			ViewItemDetail = 20,
			ViewDups = 21,
			ShowFilesForDateRange = 22,
			RePrintLettersByFile = 23,
			ViewExceptions_Edit = 24,
			ViewExceptions_Notes = 25,
			ViewExceptions_Miscellaneous = 26,
			ViewExceptions_MiscellaneousSmall = 27,
			ViewExceptions_UseOfCheckProtection = 28,
			ViewExceptions_Date = 29,
			ViewExceptions_StaleDated = 30,
			ViewExceptions_PostDated = 31,
			ViewExceptions_Large = 32,
			SelectFile = 33,
			SelectFileItems = 34,
			SelectFileItemsByGroupLevel = 35,
			SelectFileDuplicates = 36,
			SelectFileDupsReturned = 37,
			SelectFileDupsDeposited = 38,
			SelectFileMarkedReturn = 39,
			SelectFileMarkedDeposit = 40,
			SelectFileReturned = 41,
			SelectFileDeposited = 42,
			SelectFileWaitingReview = 43,
			SelectCashLetter = 44,
			SelectBundle = 45,
			SelectShow = 46,
			SetCurrentFileID = 47,
			Selected = 48,
			SelectionMade = 49,
			ShowDetail = 50,
			ShowDuplicateChecks = 51,
			ShowMarkedReturned = 52,
			ShowMarkedForDeposit = 53,
			ScanningErrorsAction = 54,
			ItemSelectedAction = 55,
			GalleyCategoryAction = 56,
		}

		/// <summary>
		/// Starts at 0 in the parameterless constructor and also feeds ItemIdentifier.
		/// </summary>
		public long SelectedID { get; set; }
		public int SelectedIndex { get; set; }
		public string SelectedElement { get; set; }
		public BrowseAction Action { get; set; }
		public BrowseLevel Level { get; set; }
		public BrowseStatus StatusFilter { get; set; }
		/// <summary>
		/// Every constructor that takes no count sets this to 1; the parameterless constructor does
		/// not assign it, so there it stays 0.
		/// </summary>
		public int ElementCount { get; set; }

		/// <summary>
		/// Only the constructor taking ReturnItemID and CreditItemID sets these to caller values;
		/// every other constructor sets them to 0, so ItemIdentifier sees zeros for them unless
		/// they are assigned afterwards.
		/// </summary>
		public long ReturnItemID { get; set; }
		public long CreditItemID { get; set; }

		/// <summary>
		/// No constructor leaves this at anything but 0; a caller must assign it afterwards to
		/// carry a context.
		/// </summary>
		public int ActionContext { get; set; }

		/// <summary>
		/// Only the DateTime? constructor assigns it; with every other constructor it stays null.
		/// </summary>
		public DateTime? Day { get; set; }

		/// <summary>
		/// Itentify item by it's SelectedID or ReturnItemID or CreditItemID.
		/// </summary>
		public ItemIdentifier ItemIdentifier { get { return new ItemIdentifier(SelectedID, ReturnItemID, CreditItemID); } }

        /// <summary>
        /// No constructor touches these four; they stay null until a caller sets them.
        /// </summary>
        public int? ItemCategoryID { get; set; }
        public int? OverrideItemCategoryID { get; set; }
        public string BundleName { get; set; }
        public EItemStatus? OverrideItemStatus { get; set; }

        /// <summary>
        /// Every named BrowseStatus member has a case, so the default branch is reached only by a
        /// number cast into the enum that matches no member; ToString then gives its digits, which
        /// go through InsertSpacesBeforeCaps. WaitingReview is shown as "Marked for Review", not
        /// under its member name.
        /// </summary>
        public static string StatusFilterText(BrowseStatus status)
        {
            switch(status)
            {
                case BrowseStatus.All: return "All";
                case BrowseStatus.Presented: return "Presented";
                case BrowseStatus.MarkedForReturn: return "Marked for Return";
                case BrowseStatus.Returned: return "Returned";
                case BrowseStatus.WaitingReview: return "Marked for Review";
                case BrowseStatus.InvalidForReturn: return "Invalid for Return";
                case BrowseStatus.Deposited: return "Deposited";
                case BrowseStatus.MarkedForDeposit: return "Marked for Deposit";
                case BrowseStatus.InvalidForDeposit: return "Invalid for Deposit";
                default:
                    return status.ToString().InsertSpacesBeforeCaps();
            }
        }

		/// <summary>
		/// Starts as a GoBack request at File level with filter All and an empty SelectedElement;
		/// ElementCount, Day and the nullable overrides keep their defaults.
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
		/// <summary>
		/// Selection by id at File level with filter All and ElementCount 1.
		/// </summary>
		public BrowseEventArgs(BrowseAction Action, long SelectedID, string SelectedElement)
		{
			this.SelectedID = SelectedID;
			this.ReturnItemID = 0;
			this.CreditItemID = 0;
			this.SelectedElement = SelectedElement;
			this.SelectedIndex = 0;
			this.Action = Action;
			Level = BrowseLevel.File;
			StatusFilter = BrowseStatus.All;
			ElementCount = 1;
		}
		/// <summary>
		/// The only constructor that takes the return and credit item ids, so ItemIdentifier can
		/// find the item by any of the three.
		/// </summary>
		public BrowseEventArgs(BrowseAction Action, long SelectedID, long ReturnItemID, long CreditItemID, string SelectedElement)
		{
			this.SelectedID = SelectedID;
			this.ReturnItemID = ReturnItemID;
			this.CreditItemID = CreditItemID;
			this.SelectedElement = SelectedElement;
			this.SelectedIndex = 0;
			this.Action = Action;
			Level = BrowseLevel.File;
			StatusFilter = BrowseStatus.All;
			ElementCount = 1;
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
			ElementCount = 1;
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
			ElementCount = 1;
		}
        /// <summary>
        /// This overload identifies the selection by Day; SelectedID keeps 0. Unlike the others, it
        /// also replaces filter All with a concrete status, as traced below.
        /// </summary>
        public BrowseEventArgs(BrowseAction Action, DateTime? Day, string SelectedElement, int SelectedIndex, BrowseLevel Level)
		{
			this.Action = Action;
			this.SelectedID = SelectedID;
			this.ReturnItemID = 0;
			this.CreditItemID = 0;
			this.SelectedIndex = SelectedIndex;
			this.SelectedElement = SelectedElement;
			this.Level = Level;
			this.StatusFilter = BrowseStatus.All;
			ElementCount = 1;
            // StatusFilter is still All here, so the getter chain yields ItemStatusFromAction or
            // Presented, and the ItemStatus setter writes it back into StatusFilter. Example:
            // ShowReturned gives Returned, so StatusFilter ends as Returned; ShowDuplicates gives
            // null, so StatusFilter ends as Presented.
            this.ItemStatus = ItemStatusFromAction ?? EItemStatus.Presented;
            this.Day = Day;
		}
		/// <summary>
		/// Same as the index-and-level overload but with a caller-chosen filter, which ItemStatus
		/// then reads ahead of the action.
		/// </summary>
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
			ElementCount = 1;
			this.ActionContext = 0;
		}
		/// <summary>
		/// Caller supplies both the filter and ElementCount.
		/// </summary>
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
			this.ActionContext = ActionContext;
		}
		/// <summary>
		/// Caller supplies ElementCount while the filter stays All.
		/// </summary>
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

		/// <summary>
		/// Takes the browse status and converts it to the model's Item Status
		/// Note that because the status and actions enums are not independent, the get will fall back to
		/// the action enum only where the status enum is not meaningful. Setting the ItemStatus will not set
		/// the action enum.
		/// </summary>
		public EItemStatus ItemStatus
		{
			get
			{
				// StatusFilter wins when it names a concrete status; only All is not matched here
				// and falls through to the action.
				switch(StatusFilter)
				{
					case BrowseStatus.MarkedForReturn:
						return EItemStatus.MarkedForReturn;
					case BrowseStatus.Presented:
						return EItemStatus.Presented;
					case BrowseStatus.Returned:
						return EItemStatus.Returned;
					case BrowseStatus.WaitingReview:
						return EItemStatus.WaitingReview;
					case BrowseStatus.InvalidForReturn:
						return EItemStatus.InvalidForReturn;
					case BrowseStatus.Deposited:
						return EItemStatus.Deposited;
					case BrowseStatus.MarkedForDeposit:
						return EItemStatus.MarkedForDeposit;
					case BrowseStatus.InvalidForDeposit:
						return EItemStatus.InvalidForDeposit;
 				}
				// Reached only for All: e.g. All with ShowDupsReturned yields Returned, while All
				// with ShowFiles gets null from ItemStatusFromAction and so Presented.
				return ItemStatusFromAction ?? EItemStatus.Presented;		// Default to showing the presented status
			}
			// Maps the eight EItemStatus values named below to their BrowseStatus twins, so
			// reading ItemStatus right after returns the same value. Any other EItemStatus leaves
			// StatusFilter unchanged, and this setter can never restore All.
			set
			{
				switch(value)
				{
					case EItemStatus.MarkedForReturn :
						StatusFilter = BrowseStatus.MarkedForReturn;
						break;
					case EItemStatus.Presented:
						StatusFilter = BrowseStatus.Presented;
						break;
					case EItemStatus.Returned:
						StatusFilter = BrowseStatus.Returned;
						break;
					case EItemStatus.WaitingReview:
						StatusFilter = BrowseStatus.WaitingReview;
						break;
					case EItemStatus.InvalidForReturn :
						StatusFilter = BrowseStatus.InvalidForReturn;
						break;
                    case EItemStatus.MarkedForDeposit:
                        StatusFilter = BrowseStatus.MarkedForDeposit;
                        break;
                    case EItemStatus.Deposited:
                        StatusFilter = BrowseStatus.Deposited;
                        break;
                    case EItemStatus.InvalidForDeposit:
                        StatusFilter = BrowseStatus.InvalidForDeposit;
                        break;
				}
			}
		}

		/// <summary>
		/// Returns the item status that results from the current action enum
		/// </summary>
	    public EItemStatus? ItemStatusFromAction
	    {
	        // Only the seven Show actions mapped below yield a status; ShowDuplicates, ShowFiles,
	        // ShowItemsByLevel and every other action give null, which ItemStatus and the
	        // DateTime? constructor replace with Presented.
	        get
	        {
				switch(Action)
				{
					case BrowseAction.ShowItems :
						return EItemStatus.Presented;
					case BrowseAction.ShowDuplicates:
						return null;						// Special Case, no status
					// Gives the same status as ShowReturned; DuplicatesOnlyFromAction is what
					// tells the two apart.
					case BrowseAction.ShowDupsReturned:
                        return EItemStatus.Returned;
					case BrowseAction.ShowWaitingReview :
						return EItemStatus.WaitingReview;
					case BrowseAction.ShowMarkedReturn :
						return EItemStatus.MarkedForReturn;
					case BrowseAction.ShowReturned :
						return EItemStatus.Returned;
                    case BrowseAction.ShowDeposited:
                        return EItemStatus.Deposited;
                    case BrowseAction.ShowMarkedDeposit:
                        return EItemStatus.MarkedForDeposit;
					case BrowseAction.ShowFiles:
						return null;
					case BrowseAction.ShowItemsByLevel:
						return null;
					default:
						return null;
				}
			}
		}

		/// <summary>
		/// True only for ShowDuplicates and ShowDupsReturned, so a duplicates-only restriction can
		/// be read apart from the status ItemStatusFromAction gives for them (null and Returned).
		/// </summary>
		public bool DuplicatesOnlyFromAction
		{
			get
			{
				return
					Action == BrowseAction.ShowDuplicates
					|| Action == BrowseAction.ShowDupsReturned;
			}
		}
	}
}
