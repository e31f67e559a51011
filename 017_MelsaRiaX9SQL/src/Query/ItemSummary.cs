/*
 * Holds one row of item-summary data for a grouping such as a file, cash letter, bundle or vendor,
 * mostly as nullable values filled from outside. Derived properties are computed on every read:
 * channel text from ChannelID, combined return and deposit totals, the balance check against the
 * control totals, and load and routing time spans and rates. Those properties have empty setters,
 * so assigning them has no effect. The timing and rate getters log a failure with the row's FileID
 * and return null instead of throwing.
 */
using System;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Query
{
	public class ItemSummary : IDisposable
	{
		/// <summary>
		/// Names the grouping the row describes; X9Calc recalculates by cash letter, file, bundle
		/// and vendor.
		/// </summary>
		public EGroupBy? GroupBy { get; set; }

		public long? GroupID { get; set; }

		public DateTime? Day { get; set; }

		public ECalcStatus? CalcStatus { get; set; }

		public int? ChannelID { get; set; }

		/// <summary>
		/// Looked up through X9Settings on each read, so it follows any later change to ChannelID.
		/// </summary>
		public string ChannelText
		{
			get => X9Settings.ChannelText(ChannelID);
			set { }
		}

		public string ChannelShortText
		{
			get => X9Settings.ChannelShortText(ChannelID);
			set { }
		}

		public bool? FileReleased { get; set; }

		public long? FileReleaseUserID { get; set; }

		public int? Priority { get; set; }

		public long? SummaryID { get; set; }

		public int? ItemCategoryID { get; set; }

		internal int? TotalCount { get; set; }

		internal decimal? TotalAmount { get; set; }

		public bool? FlagForDeletion { get; set; }

		public DateTime? RecordedDateTime { get; set; }

		public DateTime? LastUpdatedDateTime { get; set; }

		public DateTime? RecordedDateOnly { get; set; }

		public string FileName { get; set; }

		public bool? FileExists { get; set; }

		public bool? IsReturnFile { get; set; }

		public bool? IsIncoming { get; set; }

		public bool? IsProcessing { get; set; }

		public bool? FileExported { get; set; }

		public bool? ImagesExported { get; set; }

		public string X9BundleID { get; set; }

		public string X9CashLetterID { get; set; }

		public long? FileID { get; set; }

		public long? FileRef { get; set; }

		/// <summary>
		/// Unlike most values here this is not nullable, so a row that never set it reads false.
		/// </summary>
		public bool FileLoadIsComplete { get; set; }

		public long? BundleID { get; set; }

		public long? CLID { get; set; }

		public string VendorIdentifier { get; set; }

		public string VendorName { get; set; }

		public string X9TransactionID { get; set; }

		public int? NumFiles { get; set; }

		public int? NumReturnFiles { get; set; }

		public int? NumItemsInReturnFile { get; set; }

		public decimal? TotalItemAmountInReturnFile { get; set; }

		public int? NumCashLetters { get; set; }

		public int? NumBundles { get; set; }

		public int? NumItems { get; set; }

		internal int? NumDistinctItems { get; set; }

		public int? NumCreditItems { get; set; }

		public decimal? TotalItemAmount { get; set; }

		public int? NumDuplicateItemsDetected { get; set; }

		public int? NumDuplicateItemsMarkedForReturn { get; set; }

		public int? NumDuplicateItemsReturned { get; set; }

		public decimal? TotalDuplicateItemAmount { get; set; }

		public int? NumItemsComplete
		{
			get => 0;
			set { }
		}

		public decimal? TotalCompleteItemAmount
		{
			get => default(decimal);
			set { }
		}

		public int? NumItemsWaitingReview { get; set; }

		public decimal? TotalWaitingReviewItemAmount { get; set; }

		public int? NumItemsMarkedForReturn { get; set; }

		public int? NumItemsReturned { get; set; }

		public decimal? TotalReturnedItemAmount { get; set; }

		public decimal? TotalMarkedForReturnItemAmount { get; set; }

		public int? NumItemsMarkedForDeposit { get; set; }

		public int? NumItemsDeposited { get; set; }

		public decimal? TotalDepositedItemAmount { get; set; }

		public decimal? TotalMarkedForDepositItemAmount { get; set; }

		public int? NumDuplicateItemsDeposited { get; set; }

		public List<ItemCategorySummary> TotalItemCategories { get; set; }

		internal int? SubCount1 { get; set; }

		internal int? SubCount2 { get; set; }

		internal int? SubCount3 { get; set; }

		internal int? SubCount4 { get; set; }

		internal int? SubCount5 { get; set; }

		internal int? SubCount6 { get; set; }

		internal int? SubCount7 { get; set; }

		internal int? SubCount8 { get; set; }

		internal decimal? SubAmount1 { get; set; }

		internal decimal? SubAmount2 { get; set; }

		internal decimal? SubAmount3 { get; set; }

		internal decimal? SubAmount4 { get; set; }

		internal decimal? SubAmount5 { get; set; }

		internal decimal? SubAmount6 { get; set; }

		internal decimal? SubAmount7 { get; set; }

		internal decimal? SubAmount8 { get; set; }

		public decimal? TotalReturnedWithMarkedItemAmount
		{
			// A missing part counts as 0, so this never returns null: a returned amount of 100
			// with a null marked amount gives 100.
			get
			{
				decimal total = default(decimal);
				if (TotalReturnedItemAmount.HasValue)
				{
					total += TotalReturnedItemAmount.Value;
				}
				if (TotalMarkedForReturnItemAmount.HasValue)
				{
					total += TotalMarkedForReturnItemAmount.Value;
				}
				return total;
			}
			set { }
		}

		/// <summary>
		/// Works like the returned total: deposited plus marked for deposit, with a missing part
		/// counted as 0.
		/// </summary>
		public decimal? TotalDepositedWithMarkedItemAmount
		{
			get
			{
				decimal total = default(decimal);
				if (TotalDepositedItemAmount.HasValue)
				{
					total += TotalDepositedItemAmount.Value;
				}
				if (TotalMarkedForDepositItemAmount.HasValue)
				{
					total += TotalMarkedForDepositItemAmount.Value;
				}
				return total;
			}
			set { }
		}

		public string OriginRoutingNum { get; set; }

		public string OriginName { get; set; }

		public int? NumItemsVendorComplete { get; set; }

		public decimal? TotalVendorCompleteItemAmount { get; set; }

		public int? NumItemsVendorIncomplete { get; set; }

		public decimal? TotalVendorIncompleteItemAmount { get; set; }

		public int? NumItemsVendorMatchedWithSeqNum { get; set; }

		public decimal? TotalVendorMatchedWithSeqNumItemAmount { get; set; }

		public int? NumItemsVendorMatchedWithFullMicr { get; set; }

		public decimal? TotalVendorMatchedWithFullMicrItemAmount { get; set; }

		public int? NumItemsVendorMatchedWithPartialMicr { get; set; }

		public decimal? TotalVendorMatchedWithPartialMicrItemAmount { get; set; }

		public int? NumItemsVendorMatchedWithImage { get; set; }

		public decimal? TotalVendorMatchedWithImageItemAmount { get; set; }

		public int? NumItemsVendorUnMatched { get; set; }

		public decimal? TotalVendorUnMatchedItemAmount { get; set; }

		public bool? IsBalanced
		{
			get
			{
				bool? result = default(bool?);
				// A missing value on either side of either comparison gives null rather than
				// false.
				if (!ControlAmount.HasValue || !TotalItemAmount.HasValue || !ControlItems.HasValue || !NumItems.HasValue)
				{
					return null;
				}
				// Counts are compared only when the amounts match, so amounts 500 and 500 with
				// items 10 and 9 give false.
				result = ControlAmount == TotalItemAmount;
				if (result == true)
				{
					result = ControlItems == NumItems;
				}
				return result;
			}
			set { }
		}

		/// <summary>
		/// These are the expected totals that IsBalanced and BalanceErrorMessages check against
		/// TotalItemAmount and NumItems.
		/// </summary>
		public decimal? ControlAmount { get; set; }

		public int? ControlItems { get; set; }

		public int? NumItemsDuplicateSuspectWaitingReview { get; set; }

		public int? NumItemsMicrSuspectWaitingReview { get; set; }

		public int? NumItemsAmountSuspectWaitingReview { get; set; }

		public int? NumItemsIqaSuspectWaitingReview { get; set; }

		public int? NumItemsBofdSuspectWaitingReview { get; set; }

		public int? NumItemsWaitingSuperReview { get; set; }

		/// <summary>
		/// DatebaseLoadDateTime, RoutingDateTime and RecordedLongDateTime feed the timing
		/// properties below; RecordedDateTime is not used by them.
		/// </summary>
		public DateTime? DatebaseLoadDateTime { get; set; }

		public DateTime? RoutingDateTime { get; set; }

		public ECheckListStatus? RoutingPass { get; set; }

		public DateTime? RecordedLongDateTime { get; set; }

		public TimeSpan? DatabaseLoadTimeSpan
		{
			get
			{
				try
				{
					// Load time minus recorded time. The result is null when either is missing,
					// and negative when the load stamp is earlier.
					return RecordedLongDateTime.HasValue ? DatebaseLoadDateTime.HasValue ? new TimeSpan?(DatebaseLoadDateTime.Value - RecordedLongDateTime.Value) : default(TimeSpan?) : default(TimeSpan?);
				}
				catch (Exception ex)
				{
					new DBLogger
					{
						FileID = FileID
					}.LogErrorMessage(ex, "Unable to determine database load time span");
					return default(TimeSpan?);
				}
			}
			set { }
		}

		public TimeSpan? RoutingTimeSpan
		{
			get
			{
				try
				{
					// Measured from database load to routing, and only when RoutingPass is
					// Success; any other status gives null.
					return RoutingDateTime.HasValue && DatebaseLoadDateTime.HasValue && RoutingPass == ECheckListStatus.Success ? new TimeSpan?(RoutingDateTime.Value - DatebaseLoadDateTime.Value) : default(TimeSpan?);
				}
				catch (Exception ex)
				{
					new DBLogger
					{
						FileID = FileID
					}.LogErrorMessage(ex, "Unable to determine routing time span");
					return default(TimeSpan?);
				}
			}
			set { }
		}

		public double? ItemRoutingRatePerMinute
		{
			get
			{
				try
				{
					// Gives items per minute of routing: 600 items over a 2-minute span gives 300.
					// A zero span gives positive infinity, because double division does not throw.
					if (!RoutingTimeSpan.HasValue || !NumItems.HasValue || NumItems <= 0)
					{
						return null;
					}
					double? num = NumItems == null ? null : new double?(NumItems.GetValueOrDefault());
					double value = RoutingTimeSpan.Value.TotalMinutes;
					return (!num.HasValue) ? null : new double?(num.GetValueOrDefault() / value);
				}
				catch (Exception ex)
				{
					DBLogger dbLogger = new DBLogger
					{
						FileID = FileID
					};
					dbLogger.LogErrorMessage(ex, "Unable to determine average item routing seconds");
					return default(double?);
				}
			}
			set { }
		}

		public double? ItemLoadRatePerMinute
		{
			get
			{
				try
				{
					// Computes the same rate over the database load span, so a negative load span
					// gives a negative rate.
					if (!DatabaseLoadTimeSpan.HasValue || !NumItems.HasValue || NumItems <= 0)
					{
						return null;
					}
					double? num = NumItems == null ? null : new double?(NumItems.GetValueOrDefault());
					double value = DatabaseLoadTimeSpan.Value.TotalMinutes;
					return (!num.HasValue) ? null : new double?(num.GetValueOrDefault() / value);
				}
				catch (Exception ex)
				{
					DBLogger dbLogger = new DBLogger
					{
						FileID = FileID
					};
					dbLogger.LogErrorMessage(ex, "Unable to determine average item database load seconds");
					return default(double?);
				}
			}
			set { }
		}

		public string BalanceErrorMessages
		{
			get
			{
				string messages = string.Empty;
				int? numItems = NumItems;
				int? controlItems = ControlItems;
				// Null on both sides counts as equal, but null against a value is a mismatch,
				// whereas IsBalanced returns null in that case. For example, NumItems 10 with
				// ControlItems null produces the count message.
				if (!(numItems.GetValueOrDefault() == controlItems.GetValueOrDefault() && numItems.HasValue == controlItems.HasValue))
				{
					messages = string.Format(Strings.ItemCountsMismatch, NumItems, ControlItems);
				}
				decimal? totalItemAmount = TotalItemAmount;
				decimal? controlAmount = ControlAmount;
				if (!(totalItemAmount.GetValueOrDefault() == controlAmount.GetValueOrDefault() && totalItemAmount.HasValue == controlAmount.HasValue))
				{
					// A blank line separates the two messages, and a balanced row returns the
					// empty string.
					if (!string.IsNullOrWhiteSpace(messages))
					{
						messages += "\n\n";
					}
					messages += string.Format(Strings.ItemsAmountMismatch, TotalItemAmount, ControlAmount);
				}
				return messages;
			}
			set { }
		}

		/// <summary>
		/// The class holds nothing to release, so disposing has no effect.
		/// </summary>
		public void Dispose()
		{
		}
	}
}
