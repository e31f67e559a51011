/*
 * Holds configuration for how a business unit handles items and how items are routed between
 * queues. BusinessUnit bundles one unit's primary queue, amount and day thresholds, return-code
 * lists, email lists and editing flags. Several of its derived properties read through to its
 * BusinessQueue or to the static X9Settings. RoutingRules maps named routing destinations to
 * BusinessQueue instances and exposes each one's category ID. BusinessUnit.CanCloseSplits passes
 * the unit's own category to the RoutingRules held by X9Settings.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// Per-unit settings; the constructor creates every collection and status set empty, but leaves
	/// BusinessQueue unassigned.
	/// </summary>
	public class BusinessUnit
	{
		public BusinessQueue BusinessQueue { get; set; }
		public string AccountType { get; set; }
		/// <summary>
		/// Reads through to BusinessQueue, so BusinessQueue must be assigned before this,
		/// BusinessUnitName or CanCloseSplits is read, or a NullReferenceException follows.
		/// </summary>
		public int ItemCategoryID
		{
			get
			{
				return BusinessQueue.ItemCategoryID;
			}
		}
		public int UnmatchedItemCategoryID { get; set; }
		public int UnmatchedSubQueue { get; set; }
		public bool RouteToThisUsingAccount { get; set; }
		public string GeneralLedgerAccount { get; set; }
		public string CostCenter { get; set; }
		public List<BusinessQueue> Queues { get; set; }
		public List<BusinessQueue> ReassignQueues { get; set; }
		public DynItemStatuses SubQueues { get; set; }
		public DynReviewActions ReviewActions { get; set; }
		public decimal AmountRedepositThreshold { get; set; }
		public decimal AmountSecurityThreshold { get; set; }
		public decimal AmountSecurityNonNsfThreshold { get; set; }
		public decimal AmountLateReturnThreshold { get; set; }
		public int DaysLateReturnThreshold { get; set; }
		public int TimesReturned { get; set; }
		public DynCloseStatuses CloseStatuses { get; set; }
		public DynOverdrawnStatuses OverdrawnStatuses { get; set; }
		public List<AccountProductDef> AccountProductCodes { get; set; }
		public List<Char> ReturnCodes { get; set; }
		public List<Char> AutoDepositReturnCodes { get; set; }
		public List<Char> AutoAdjustReturnCodes { get; set; }
		public List<Char> SecurityExceptionReturnCodes { get; set; }
		/// <summary>
		/// Joins the codes with ", " and no trailing separator, using an empty builder to detect
		/// the first code: ['A','B'] gives "A, B", one code gives just that code, and an empty list
		/// gives an empty string.
		/// </summary>
		public string SecurityExceptionReturnCodesText
		{
			get
			{
				StringBuilder sb = new StringBuilder();
				foreach (char ch in this.SecurityExceptionReturnCodes)
				{
					if (sb.Length == 0)
					{
						sb.AppendFormat("{0}", ch);
					}
					else
					{
						sb.AppendFormat(", {0}", ch);
					}
				}
				return sb.ToString();
			}
		}
		public DateTime? SummaryEmailTime { get; set; }
		public List<string> SummaryEmails { get; set; }
		public List<string> AlertEmails { get; set; }
		public string UserGroup { get; set; }
		public string SuperUserGroup { get; set; }
		public DetailPage DefaultDetailPage { get; set; }
		public bool AllowEditing { get; set; }
		public bool AllowMicrEditing { get; set; }
		public bool AllowAccountEditing { get; set; }
		public DateTime BusinessConfigFileDate { get; set; }
		public string BusinessUnitName
		{
			get
			{
				string _result = "";
				// Any exception from the lookup, including one from an unassigned BusinessQueue,
				// is swallowed and the name comes back as an empty string.
				try
				{
					_result = X9Settings.GetItemCategoryFullName(this.ItemCategoryID);
				}
				catch { }
				return _result;
			}
		}
		public bool AutoPay { get; set; }
		/// <summary>
		/// True only when this unit's category equals the overdrawn-accounts, security or
		/// business-default category in the shared routing rules.
		/// </summary>
		public bool CanCloseSplits => X9Settings.RoutingRules.CanCloseSplits(ItemCategoryID);
		public BusinessUnit()
		{
			this.Queues = new List<BusinessQueue>();
			this.ReassignQueues = new List<BusinessQueue>();
			this.SubQueues = new DynItemStatuses();
			this.ReviewActions = new DynReviewActions();
			this.CloseStatuses = new DynCloseStatuses();
			this.OverdrawnStatuses = new DynOverdrawnStatuses();
			this.AccountProductCodes = new List<AccountProductDef>();
			this.ReturnCodes = new List<Char>();
			this.AutoDepositReturnCodes = new List<Char>();
			this.AutoAdjustReturnCodes = new List<Char>();
			this.SecurityExceptionReturnCodes = new List<Char>();
			SummaryEmails = new List<string>();
			AlertEmails = new List<string>();
			this.AllowEditing = false;
			this.AllowMicrEditing = false;
			this.AllowAccountEditing = false;
			// The only non-zero numeric default; the amount thresholds and TimesReturned start at
			// zero.
			DaysLateReturnThreshold = 5;
			AutoPay = false;
		}
	}

	/// <summary>
	/// Maps each routing destination to a queue, and each ...ItemCategoryID property reads its
	/// queue's category at call time, so replacing a queue changes the ID at once.
	/// </summary>
	public class RoutingRules
	{
		public int CompleteItemCategoryID => CompleteQueue.ItemCategoryID;
		public BusinessQueue CompleteQueue { get; set; }
		public int RedepositOrReturnItemCategoryID => RedepositOrReturnQueue.ItemCategoryID;
		public BusinessQueue RedepositOrReturnQueue { get; set; }
		public int UnmatchedItemCategoryID => UnmatchedQueue.ItemCategoryID;
		/// <summary>
		/// ExceptionsCategoryID, UnmatchedItemCategoryID and DuplicateReturnItemCategoryID all
		/// resolve to UnmatchedQueue, so reassigning that one queue moves all three.
		/// </summary>
		public int ExceptionsCategoryID => UnmatchedQueue.ItemCategoryID;
		public int SavingsAndCheckingItemCategoryID
		{
			get
			{
				// When this setting is on, savings and checking items use the unmatched queue's
				// category; otherwise the fixed category 3 is returned.
				if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
					return UnmatchedQueue.ItemCategoryID;
				}
				return 3;
			}
		}
		public BusinessQueue BusinessDefaultQueue { get; set; }
		public int BusinessDefaultItemCategoryID => BusinessDefaultQueue.ItemCategoryID;
		public BusinessQueue OverdrawnAccountsQueue { get; set; }
		public int OverdrawnAccountsItemCategoryID => OverdrawnAccountsQueue.ItemCategoryID;
		public BusinessQueue LoanCollectionQueue { get; set; }
		public int LoanCollectionItemCategoryID => LoanCollectionQueue.ItemCategoryID;
		public BusinessQueue ConsumerLoansQueue { get; set; }
		public int ConsumerLoansItemCategoryID => ConsumerLoansQueue.ItemCategoryID;
		public BusinessQueue UnmatchedQueue { get; set; }
		public int MatchedOnlyItemCategoryID => MatchedOnlyQueue.ItemCategoryID;
		public BusinessQueue MatchedOnlyQueue { get; set; }
		public int SplitPaymentItemCategoryID => SplitPaymentQueue.ItemCategoryID;
		public BusinessQueue SplitPaymentQueue { get; set; }
		public int SecurityItemCategoryID => SecurityQueue.ItemCategoryID;
		public BusinessQueue SecurityQueue { get; set; }
		public int WaitingItemCategoryID => WaitingQueue.ItemCategoryID;
		public BusinessQueue WaitingQueue { get; set; }
		public int DuplicateReturnItemCategoryID => UnmatchedItemCategoryID;
		public EItemStatus MatchedOnlySubQueue { get; set; }
		/// <summary>
		/// Every queue property gets a new BusinessQueue, so the category getters can be read
		/// before real queues are assigned.
		/// </summary>
		public RoutingRules()
		{
			MatchedOnlyQueue = new BusinessQueue();
			WaitingQueue = new BusinessQueue();
			RedepositOrReturnQueue = new BusinessQueue();
			SecurityQueue = new BusinessQueue();
			BusinessDefaultQueue = new BusinessQueue();
			OverdrawnAccountsQueue = new BusinessQueue();
			LoanCollectionQueue = new BusinessQueue();
			SplitPaymentQueue = new BusinessQueue();
			UnmatchedQueue = new BusinessQueue();
			ConsumerLoansQueue = new BusinessQueue();
			CompleteQueue = new BusinessQueue();
		}

		/// <summary>
		/// The int? operand is compared with lifted equality, so a null category matches none of
		/// the three and returns false.
		/// </summary>
		public bool CanCloseSplits(int? cat)
		{
			if (cat == OverdrawnAccountsItemCategoryID
				|| cat == SecurityItemCategoryID
				|| cat == BusinessDefaultItemCategoryID
				)
			{
				return true;
			}
			return false;
		}
	}
}
