/*
 * Carries every input that X9Routing.ProcessRoutingItem needs for one item, and runs such items on
 * a shared thread pool. ItemThreadPool.Enqueue wraps the static ProcessIndependentItem as the pool
 * callback. Each worker casts the queued object back to ItemRoutingObject and routes it with a
 * fresh X9Routing. When the result says the system is down, the worker logs a warning and sleeps
 * before taking more work.
 */
using MelsaRia.Tools.Threading;
using MelsaRia.X9Lib;
using System;
using System.Data.SqlClient;
using System.Threading;

namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Packages all data required by X9Routing.ProcessRoutingItem()
	/// 
	/// Results are enqueued in an ItemThreadPool object (below)
	/// That object will invoke X9Routing.ProcessRoutingItem() utilizing this class
	/// </summary>
	public class ItemRoutingObject : BaseSmallTaskObject
	{
		public ItemIdentifier ItemIdentifier { get; set; }

		public ConnectionInfo Conn { get; set; }
		public decimal ItemAmount { get; set; }
		public string MatchDepositAccountNum { get; set; }

		public string CheckNum { get; set; }

		public DateTime? CheckDate { get; set; }

		public DateTime? DepositDate { get; set; }

		public string CheckAccountNum { get; set; }

		public string SequenceNum { get; set; }
		public string BOFDSequenceNum { get; set; }

		public char? ReturnReasonCode { get; set; }

		//Clearing Status Of Returns
		public EReturnClearingStatus? ReturnClearingStatus { get; set; }

		public EMatchType? MatchType { get; set; }
		public EItemStatus? ItemStatus { get; set; }

		public long? MatchFirstItemID { get; set; }

		public int? ItemCategoryID { get; set; }
		public int? PreviousItemCategoryID { get; set; }
		public int? PrimaryItemCategoryID { get; set; }

		public string /*NULLABLE*/ PayeeName { get; set; }

		public string /*NULLABLE*/ PayorBankName { get; set; }

		public int? /*NULLABLE*/ ItemChannelID { get; set; }
		public string /*NULLABLE*/ ItemChannelShortName { get; set; }

		public DateTime? /*NULLABLE*/ OriginalCashLetterDate { get; set; }

		public decimal? /*NULLABLE*/ OriginalItemAmount { get; set; }

		public string ReturnRoutingNum { get; set; }

		public string CheckDigit { get; set; }

		public bool? IsReturnDuplicate { get; set; }

		public bool? IsPaperCapture { get; set; }

		public string PaperCaptureSourceGL { get; set; }

		public bool? PaperCaptureGenLetter { get; set; }

		public EChargedOffStatus? ChargedOffStatus { get; set; }

		public bool? AccountIsClosed { get; set; }

		public DateTime? CashLetterBusinessDate { get; set; }

		/// <summary>
		/// Recomputed on every read from ReturnRoutingNum and CheckDigit; it has no setter.
		/// </summary>
		public string RoutingNum9 { get { return X9Common.RoutingNum9(ReturnRoutingNum, CheckDigit); } }

		public string AccessNumber { get; set; }

		public long? ReturnRef { get; set; }
		public string RRN { get; set; }

		public bool IsSplit { get; set; }
		public string SplitAccountNum { get; set; }
		public string SplitAccountType { get; set; }
		public string SplitAccountSubType { get; set; }
		public decimal SplitItemAmount { get; set; }
		public long? SplitItemAccountID { get; set; }

		public string OnUs { get; set; }
		public string AuxOnUs { get; set; }
		public string TransCode { get; set; }

		/// <summary>
		/// Uses SplitAccountNum when IsSplit and MatchDepositAccountNum otherwise; a null or empty
		/// result becomes "", so callers never get null.
		/// </summary>
		public string CurrentDepositAccount { get
			{
				string result = MatchDepositAccountNum;
				if (IsSplit) result = SplitAccountNum;
				if (string.IsNullOrEmpty(result)) result = "";
				return result;
			} }

		/// <summary>
		/// Paired with CurrentDepositAccount: a split item reports its split amount, and any other
		/// item reports the full ItemAmount.
		/// </summary>
		public decimal CurrentItemAmount { get
			{
				if (IsSplit) return SplitItemAmount;
				return ItemAmount;
			} }
	}

	class ItemThreadPool : BaseLargeTaskThreadPooler
	{
		static void ProcessIndependentItem(Object o)
		{
			X9Routing Routing = new X9Routing();
			// The same fixed flags and null are passed for every queued item. A new X9Routing is
			// built per item, so routing instances are not shared between workers.
			RoutingResult rr = Routing.ProcessRoutingItem((ItemRoutingObject)o, false, true, null, false);
			if (rr.RoutingRule == ERoutingRule.SystemDown)
			{
				DBLogger logger = new DBLogger();
				logger.AuditType = EAuditType.Server;
				logger.LogWarningMessage($"System is down. Suspending routing for {X9Settings.WaitSystemDownMs}ms");
				// The sleep blocks only this worker thread, so other workers keep routing until
				// they also get SystemDown.
				Thread.Sleep(X9Settings.WaitSystemDownMs);
			}
		}

		/// <summary>
		/// Callers queue items here; the pool decides when, and on which thread, each item runs.
		/// </summary>
		public bool Enqueue(ItemRoutingObject o)
		{
			var callback = new ThreadPoolDelegate(ProcessIndependentItem);
			if (callback == null) { throw new Exception("ItemThreadPool Delagate is null"); }
			return base.Enqueue(callback, o);
		}
	}
}
