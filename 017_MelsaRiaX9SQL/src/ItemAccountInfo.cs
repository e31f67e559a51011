/*
 * Holds one account's data tied to an item, plus notes and letters loaded on first use and pending
 * note and letter update objects. Most fields are nullable, and a null means not set;
 * AccountUpdated reports whether any of a fixed group of them holds a value. Notes and Letters
 * query the database through X9Settings.ConnectionString on first read and cache the result, and
 * the counts and joined texts are built from those lists. Reading UpdateNoteInfo or
 * UpdateLetterInfo sets its update flag, so the ItemAccountID setter saves and restores both flags
 * around its pushes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    public class ItemAccountInfo
    {
		private long? _ItemAccountID;
		public ItemIdentifier ItemIdentifier { get; set; }
		public long? ItemAccountID
		{
			get
			{
				return _ItemAccountID;
			}
			// Pushes the ID into both update objects, creating them if needed. Their getters set
			// NoteUpdated and LetterUpdated to true, so each flag is saved first and restored
			// afterwards; assigning an ID alone leaves the flags as they were.
			set
			{
				_ItemAccountID = value;
				bool wasUpdated = LetterUpdated;
				UpdateLetterInfo.ItemAccountID = value;
				LetterUpdated = wasUpdated;

				wasUpdated = NoteUpdated;
				UpdateNoteInfo.ItemAccountID = value;
				NoteUpdated = wasUpdated;
			}
		}
		public int? UserID { get; internal set; }
		public EReservation Reservation { get; set; }
		public bool? AutoComplete { get; set; }
		public bool? IsPosted { get; set; }
		public bool? IsPrimary { get; set; }
		public int? ItemCategoryID { get; set; }
		public string AccountNum { get; set; }
		/// <summary>
		/// Exposed publicly as Amount. AccountUpdated checks this property, so setting Amount
		/// counts as a change.
		/// </summary>
		internal decimal? DebitAmount { get; set; }
		public decimal? Amount
		{
			get
			{
				return DebitAmount;
			}
			set
			{
				DebitAmount = value;
			}
		}

        /// <summary>
        /// Has no public accessor; outside this class it is set only internally, and the copy
        /// constructor carries it over.
        /// </summary>
        internal decimal? CreditAmount { get; set; }
		public ECloseStatus? SplitCloseStatus { get; set; }
		public ECloseStatus? TargetCloseStatus { get; set; }
		public EChargedOffStatus? ChargedOffStatus { get; set; }
		public bool? AccountIsClosed { get; set; }
		public decimal? FeeAmount { get; set; }
        public string AccountType { get; set; }
		public string AccountSubType { get; set; }
		public DateTime? HoldDateTime { get; set; }
        public string CheckNumber { get; set; }

	    /// <summary>
	    /// A null, empty or whitespace AccountType falls back to a business unit's AccountType.
	    /// With no argument, the routing rules' SavingsAndCheckingItemCategoryID is the unit looked
	    /// up.
	    /// </summary>
	    public string GetAccountTypeWithFallback(int? fallbackBusinessUnitAccountTypeId = null)
	    {
		    if (string.IsNullOrWhiteSpace(AccountType))
		    {
			    if (!fallbackBusinessUnitAccountTypeId.HasValue)
			    {
				    fallbackBusinessUnitAccountTypeId = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
			    }
			    return X9Settings.GetBusinessUnit(fallbackBusinessUnitAccountTypeId.Value).AccountType;
		    }
		    else
		    {
			    return AccountType;
		    }
	    }

	    public string AccountSubTypeDesc
	    {
		    get
		    {
			    // Only these three codes map to a single label; any other value, null included,
			    // gives the combined label.
			    switch (AccountSubType)
			    {
				    case "SDA":
					    return "Savings";
				    case "MMA":
					    return "MMSA";
				    case "DDA":
					    return "Checking";
				    default:
					    return "Checking/Savings/MMSA";
			    }
		    }
	    }

		public string AccessNumber { get; set; }
		public decimal? AvailableBalance { get; set; }
		public decimal? ClosingBalance { get; set; }
		public string ProductCode { get; set; }
		public int ProductCodeAsInt
		{
			get
			{
				return ProductCode.ToInteger();
			}
		}
		public bool? IsCreditOnly { get; set; }
		public string FullName { get; set; }
		public string Address1 { get; set; }
		public string Address2 { get; set; }
		public string Address3 { get; set; }
		public string Address4 { get; set; }
		public string City { get; set; }
		public string StateProvince { get; set; }
		public string PostalCode { get; set; }
		public string CountryCode { get; set; }
		public DateTime? LastUpdated { get; set; }
		public string PayeeName { get; set; }
		public string BankName { get; set; }
		public decimal? DepositAmount { get; set; }
		public EOverdrawnStatus? OverdrawnStatus { get; set; }
		/// <summary>
		/// A null status is shown as NotDetermined, and the enum name gets spaces inserted before
		/// its capitals. Assignments are ignored.
		/// </summary>
		public string OverdrawnStatusText
		{
			get
			{
				if (OverdrawnStatus != null)
				{
					return ((EOverdrawnStatus)OverdrawnStatus).ToString().InsertSpacesBeforeCaps();
				}
				else
				{
					return EOverdrawnStatus.NotDetermined.ToString().InsertSpacesBeforeCaps();
				}
			}
			set
			{
			}
		}
		private List<AccountNoteUpdateInfo> _Notes;
		/// <summary>
		/// The first read queries notes by ItemAccountID, even when it is null, and caches them.
		/// Later reads return the cached list without refreshing it.
		/// </summary>
		public List<AccountNoteUpdateInfo> Notes
		{
			get
			{
				if (_Notes == null)
				{
					var options = DbCommon.GetOptions(X9Settings.ConnectionString);
					_Notes = DbAccountNote.Get(options, ItemAccountID);
				}
				return _Notes;
			}
			set
			{
			}
		}

		/// <summary>
		/// Set on any read of UpdateNoteInfo, even a read that changes nothing.
		/// </summary>
		internal bool NoteUpdated { get; set; }
		private AccountNoteUpdateInfo _UpdateNoteInfo;
		public AccountNoteUpdateInfo UpdateNoteInfo
		{
			get
			{
				if (_UpdateNoteInfo == null)
				{
					_UpdateNoteInfo = new AccountNoteUpdateInfo();
				}
				NoteUpdated = true;
				return _UpdateNoteInfo;
			}
			set
			{
			}
		}

		internal bool LetterUpdated { get; set; }
		private AccountLetterInfo _UpdateLetterInfo;
		public AccountLetterInfo UpdateLetterInfo
		{
			get
			{
				if (_UpdateLetterInfo == null)
				{
					_UpdateLetterInfo = new AccountLetterInfo();
				}
				LetterUpdated = true;
				return _UpdateLetterInfo;
			}
			set
			{
			}
		}

		/// <summary>
		/// True when any listed field has a value. ItemAccountID, Reservation, IsPosted, IsPrimary,
		/// AccountSubType, FeeAmount, HoldDateTime, CheckNumber, PayeeName, LastUpdated,
		/// ReversePosting, AccountIsClosed and OverdrawnStatus are not checked. With only
		/// AccountSubType set, the result is false.
		/// </summary>
		internal bool AccountUpdated
		{
			get
			{
				return (UserID.HasValue || ItemCategoryID.HasValue || AccountNum != null || DebitAmount.HasValue || CreditAmount.HasValue || SplitCloseStatus.HasValue || TargetCloseStatus.HasValue || ChargedOffStatus.HasValue || AccountType != null || AccessNumber != null || AvailableBalance.HasValue || ClosingBalance.HasValue || ProductCode != null || IsCreditOnly.HasValue || FullName != null || Address1 != null || Address2 != null || Address3 != null || Address4 != null || City != null || StateProvince != null || PostalCode != null || CountryCode != null || DepositAmount.HasValue || BankName != null || ManualHoldFound.HasValue || DueDate.HasValue || AutoComplete.HasValue);
			}
		}

		public DateTime? DueDate { get; set; }
		public bool? ManualHoldFound { get; set; }
		public bool? ReversePosting { get; set; }

		/// <summary>
		/// Reading this triggers the Notes database load if it has not run yet.
		/// </summary>
		public int? NumNotes
		{
			get
			{
				return this.Notes.Count();
			}
			set
			{
			}
		}
		/// <summary>
		/// Reading this triggers the Letters database load if it has not run yet.
		/// </summary>
		public int? NumLetters
		{
			get
			{
				return this.Letters.Count();
			}
			set
			{
			}
		}
		private List<AccountLetterInfo> _Letters;
		public List<AccountLetterInfo> Letters
		{
			get
			{
				if (_Letters == null)
				{
					var options = DbCommon.GetOptions(X9Settings.ConnectionString);
					_Letters = DbAccountLetter.GetAccountLetters(options, ItemAccountID);
				}
				return _Letters;
			}
			set
			{
			}
		}
		/// <summary>
		/// Each letter's Text is followed by a space, so letters "A" and "B" give "A B " with a
		/// trailing space.
		/// </summary>
		public string LetterText
		{
			get
			{
				if (NumLetters == 0)
				{
					return "No Letter";
				}
				var sb = new StringBuilder();
				foreach (var l in Letters)
				{
					sb.AppendFormat("{0} ", l.Text);
				}
				return sb.ToString();
			}
			set
			{
			}
		}

		/// <summary>
		/// Returns an empty string when there are no notes; otherwise each note's PostingNoteText
		/// is followed by a space.
		/// </summary>
		public string PostingNoteText
		{
			get
			{
				if (NumNotes == 0)
				{
					return "";
				}
				var sb = new StringBuilder();
				foreach (var l in Notes)
				{
					sb.AppendFormat("{0} ", l.PostingNoteText);
				}
				return sb.ToString();
			}
		}
		/// <summary>
		/// A null SplitCloseStatus is shown as NotClosed, formatted as the plain enum name.
		/// </summary>
		public string StatusText
		{
			get
			{
				var sb = new StringBuilder();
				sb.AppendFormat("{0}", SplitCloseStatus.GetValueOrDefault(ECloseStatus.NotClosed));
				return sb.ToString();
			}
		}
		/// <summary>
		/// Address1 is always written first, even when empty. Lines two to four are added only when
		/// they are not blank, and a final "City, State Postal" line always follows. Address1 "A1",
		/// blank Address2, City "X", State "Y", Postal "Z" gives "A1\nX, Y Z".
		/// </summary>
		public string MemberAddress
		{
			get
			{
				var sb = new StringBuilder();
				sb.Append(Address1);
				if (!String.IsNullOrWhiteSpace(Address2))
				{
					sb.AppendFormat("\n{0}", Address2);
				}
				if (!String.IsNullOrWhiteSpace(Address3))
				{
					sb.AppendFormat("\n{0}", Address3);
				}
				if (!String.IsNullOrWhiteSpace(Address4))
				{
					sb.AppendFormat("\n{0}", Address4);
				}
				sb.AppendFormat("\n{0}, {1} {2}", City, StateProvince, PostalCode);
				return sb.ToString();
			}
			set
			{
			}
		}
		/// <summary>
		/// Sets the defaults both constructors rely on: no reservation requirement and a fresh
		/// ItemIdentifier.
		/// </summary>
		private void Init()
		{
			this.Reservation = EReservation.NoRequirement;
			this.ItemIdentifier = new ItemIdentifier();
		}
        public ItemAccountInfo()
        {
			Init();
        }

		/// <summary>
		/// Copies most fields but not IsPosted, IsPrimary, AccountSubType, FeeAmount, HoldDateTime,
		/// CheckNumber, PayeeName, OverdrawnStatus, ReversePosting, AccountIsClosed or the cached
		/// notes and letters. AutoComplete is set to true, which alone makes AccountUpdated true
		/// for the copy.
		/// </summary>
		public ItemAccountInfo(ItemAccountInfo from)
        {
			Init();
			this.AutoComplete = true;
	        this.ItemIdentifier = from.ItemIdentifier;
	        // Goes through the property setter, so the copy's update objects are created with this
	        // ID while their flags stay false.
	        this.ItemAccountID = from.ItemAccountID;
			this.UserID = from.UserID;
			this.Reservation = from.Reservation;
			this.ItemCategoryID = from.ItemCategoryID;
			this.AccountNum = from.AccountNum;
	        this.DebitAmount = from.DebitAmount;
	        this.CreditAmount = from.CreditAmount;
			this.SplitCloseStatus = from.SplitCloseStatus;
			this.TargetCloseStatus = from.TargetCloseStatus;
			this.ChargedOffStatus = from.ChargedOffStatus;
			this.AccountType = from.AccountType;
			this.AccessNumber = from.AccessNumber;
			this.AvailableBalance = from.AvailableBalance;
			this.ClosingBalance = from.ClosingBalance;
			this.ProductCode = from.ProductCode;
			this.IsCreditOnly = from.IsCreditOnly;
			this.FullName = from.FullName;
			this.Address1 = from.Address1;
			this.Address2 = from.Address2;
			this.Address3 = from.Address3;
			this.Address4 = from.Address4;
			this.City = from.City;
			this.StateProvince = from.StateProvince;
			this.PostalCode = from.PostalCode;
			this.CountryCode = from.CountryCode;
			this.LastUpdated = from.LastUpdated;
			this.DepositAmount = from.DepositAmount;
			this.BankName = from.BankName;
			this.DueDate = from.DueDate;
			this.ManualHoldFound = from.ManualHoldFound;
        }
    }
}
