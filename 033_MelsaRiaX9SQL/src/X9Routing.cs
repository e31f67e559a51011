/*
 * Routes returned check items into business-unit queues and posts the adjustments that go with
 * each routing decision. DoRoutingWork loads the items waiting for routing, turns each row into an
 * ItemRoutingObject with GetItemRoutingObject and enqueues it on an ItemThreadPool. When the queue
 * is empty it runs waiting member adjustments and marks files whose routing has finished.
 * RouteItemSync routes one return item on demand through ProcessRoutingItem. ProcessRoutingItem
 * first enriches the item from clearing history with EvaluateHistory, then applies an ordered
 * chain of routing rules, moves the item between business units and writes the result back to the
 * item and its account. Accounting-system or busy-database failures in the background path put the
 * item back into the waiting category so it is picked up again.
 */
using System;
using System.Threading;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// Has no instance fields. Each method builds its own ConnectionInfo, query object and
	/// DBLogger, and reads shared configuration and services from X9Settings and X9ServerGlobals.
	/// </summary>
	public class X9Routing
	{
		/// <summary>
		/// Treats an exception as "service down" only when its message contains the exact substring
		/// "Down". string.Contains is case-sensitive here, so "Service Down" matches and "service
		/// down" does not.
		/// </summary>
		private static bool IsServiceDown(Exception ex)
		{
			var retv = false;
			if (ex.Message.Contains("Down"))
			{
				retv = true;
			}
			return retv;
		}

		/// <summary>
		/// Treats an exception as "busy" only when its message contains "Timeout" with that exact
		/// casing. For example, "Request Timeout" matches and "timed out" does not.
		/// </summary>
		private static bool IsServiceBusy(Exception ex)
		{
			var retv = false;
			if (ex.Message.Contains("Timeout"))
			{
				retv = true;
			}
			return retv;
		}

		/// <summary>
		/// Posts every waiting, non-batch debit adjustment through X9Item.AdjustMember, one row at
		/// a time. Any exception, including a missing accounting service, is logged and swallowed,
		/// so the caller's routing pass carries on.
		/// </summary>
		private void DoMemberAdjustments(DBLogger log, bool assumeHealthy)
		{
			try
			{
				var conn = new ConnectionInfo(X9Settings.ConnectionString);
                var criteria = new ItemAdjustmentCriteria
                {
                    AdjStatus = EItemAdjustmentStatus.Waiting,
                    IsBatch = false,
                    IsDebit = true
                };
                MelsaRia.X9SQL.Query.X9Query xq = new MelsaRia.X9SQL.Query.X9Query(conn);
				// The list is fetched only after the existence check reports rows. An empty
				// fetched list still returns quietly, without checking the accounting service.
				if (xq.HasItemAdjustments(criteria))
				{
                    var rows = xq.GetItemAdjustments(criteria);
					if (rows.Count == 0)
						return;

					// This throw is caught by the handler below. A missing accounting service
					// therefore becomes a logged error and no adjustment in the batch is
					// attempted.
					if (X9ServerGlobals.AccountingService == null)
						throw new Exception("Accounting services not available");

					foreach (ItemAdjustmentInfo itemAdj in rows)
					{
						// Each adjustment gets its own X9Item and a fresh connection, built from
						// the row's item identifier. The out result of AdjustMember is discarded.
						X9Item item = new X9Item(new ConnectionInfo(X9Settings.ConnectionString), itemAdj.ItemIdentifier);
                        item.AdjustMember(itemAdj.ItemAdjustmentID, out _, assumeHealthy);

						// The stop flag is checked after each adjustment, so a shutdown waits for
						// the current adjustment to finish and leaves the rest for a later run.
						if (X9Settings.Stopping)
							break;
					}
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex);
			}
		}

		/// <summary>
		/// Returns true only when at least one item was found and handed to the thread pool, and
		/// the accounting service still reports running afterwards. An empty queue, or a stopped
		/// accounting service, gives false.
		/// </summary>
		public bool DoRoutingWork(DBLogger log, int nRoutingThreads)
		{
			bool retv = false;

			var conn = new ConnectionInfo(X9Settings.ConnectionString);
			MelsaRia.X9SQL.Query.X9Query xq = new MelsaRia.X9SQL.Query.X9Query(conn);

			// The setting chooses the source. In returns mode, every routing item with no file or
			// item filter is loaded. Otherwise only forward items are loaded.
			var rows = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? xq.GetRoutingItems(null, null, false) : xq.GetRoutingForwardItems(null, null);
			// Idle passes do the housekeeping. Waiting member adjustments run only in returns
			// mode, and CompleteFiles always runs. When rows exist, neither of these runs on this
			// pass.
			if (rows.Count == 0)
			{
				if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
					DoMemberAdjustments(log, false);

				CompleteFiles();
			}
            if (rows.Count > 0)
            {
                // A new pool is created and started with nRoutingThreads workers on every pass
                // that finds items.
                ItemThreadPool threadPool = null;
                if (threadPool == null)
                {
                    threadPool = new ItemThreadPool();
                    threadPool.Start(nRoutingThreads);
                }

                var duration = new Benchmark();
                log.LogInformationMessage(string.Format("Found {0} items waiting for server processing", rows.Count));
				foreach (ItemRoutingInfo ir in rows)
				{
					// Rows are converted before enqueueing, so workers receive routing objects
					// with their own connection rather than query rows.
					ItemRoutingObject iro = GetItemRoutingObject(ir);
					threadPool.Enqueue(iro);
				}

				// The benchmark and the "routed" message are recorded only after Wait returns, so
				// the logged duration spans the whole pool run.
				threadPool.Wait();
				log.Benchmark = duration.Duration;

				log.LogInformationMessage(string.Format("Server routed {0} items.", rows.Count));
				retv = true;
			}

			// Overrides a successful pass. Even when items were routed, the method returns false
			// if the accounting service is no longer flagged as running.
			if (!X9ServerGlobals.IsAccountingServiceRunning)
				retv = false;

			return retv;
		}

        /// <summary>
        /// Routes a single return item with syncRouting set to true. The item must resolve to
        /// exactly one routing row. Any other count, a null id or an exception yields
        /// ERoutingRule.GeneralError with the last logged message, audited as ManualRematch.
        /// </summary>
        public RoutingResult RouteItemSync(int? userID, long? returnItemID, bool autoClose, bool reRouting)
        {
			RoutingResult retv = new RoutingResult();

			DBLogger log = new DBLogger();
			// Built before the try so the catch can tag its log entry with the item, even when
			// returnItemID is null.
			var itemIdentifier = new ItemIdentifier(EItemType.ReturnItem, returnItemID);
			try
			{
				// A null id throws into the catch below, so the caller gets GeneralError with the
				// "Return item not found for routing" message.
				if (returnItemID == null)
					throw new Exception("ReturnItemID is not set");

				var conn = new ConnectionInfo();
                MelsaRia.X9SQL.Query.X9Query xq = new MelsaRia.X9SQL.Query.X9Query(conn);

                // reRouting is passed to the query as well as to ProcessRoutingItem.
                var rows = xq.GetRoutingItems(-999L, returnItemID, reRouting);

                // For example, zero rows logs "0 return item found for routing. Expected 1", and
                // two rows logs the same text with 2.
                if (rows.Count == 1)
				{
					ItemRoutingObject iro = GetItemRoutingObject(rows[0]);
					retv = ProcessRoutingItem(iro, true, autoClose, userID, reRouting);
				} else 
				{
					log.LogErrorMessage(itemIdentifier, EAuditType.ManualRematch, null, string.Format("{0} return item found for routing. Expected 1", rows.Count));
					retv.RoutingRule = ERoutingRule.GeneralError;
					retv.Message = log.LastMessage;
				}

            }
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, itemIdentifier, EAuditType.ManualRematch, null, "Return item not found for routing");
                retv.RoutingRule = ERoutingRule.GeneralError;
                retv.Message = log.LastMessage;
            }

            return retv;
        }

		/// <summary>
		/// Copies one query row into a new routing object and gives it its own default
		/// ConnectionInfo. A few fields are renamed on the way: ReturnStatus becomes
		/// ReturnClearingStatus and RoutingNum becomes ReturnRoutingNum.
		/// </summary>
		internal ItemRoutingObject GetItemRoutingObject(ItemRoutingInfo item)
		{
			ItemRoutingObject iro = new ItemRoutingObject();
			// Uses the parameterless ConnectionInfo constructor, unlike DoRoutingWork and
			// DoMemberAdjustments, which pass X9Settings.ConnectionString.
			iro.Conn = new ConnectionInfo();
			iro.ItemIdentifier = item.ItemIdentifier;
			iro.ItemCategoryID = item.ItemCategoryID;
			iro.PreviousItemCategoryID = item.PreviousItemCategoryID;
			iro.PrimaryItemCategoryID = item.PrimaryItemCategoryID;
			// Trimmed only when present. A null account number stays null, which later rules and
			// EvaluateHistory test with IsNullOrEmpty.
			if (item.MatchDepositAccountNum != null)
				iro.MatchDepositAccountNum = item.MatchDepositAccountNum.Trim();
			iro.ItemAmount = item.ItemAmount;
			iro.ReturnReasonCode = item.ReturnReasonCode;
			iro.ReturnClearingStatus = item.ReturnStatus;
			iro.ItemStatus = item.ItemStatus;
			iro.MatchType = item.MatchType;
			iro.MatchFirstItemID = item.MatchFirstItemID;
			iro.PayeeName = item.PayeeName;
			iro.PayorBankName = item.PayorBankName;
			iro.CheckNum = item.CheckNum;
			iro.CheckAccountNum = item.CheckAccountNum;
			iro.SequenceNum = item.SequenceNum;
			iro.BOFDSequenceNum = item.BOFDSequenceNum;
			iro.CheckDate = item.CheckDate;
			iro.DepositDate = item.DepositDate;
			iro.ReturnRoutingNum = item.RoutingNum;
			iro.CheckDigit = item.CheckDigit;
			iro.ReturnRef = item.ReturnRef;
			iro.RRN = item.RRN;
			iro.AccessNumber = item.AccessNumber;
			iro.ItemChannelID = item.ItemChannelID;
			iro.ItemChannelShortName = item.ItemChannelShortName;
			iro.OriginalCashLetterDate = item.OriginalCashLetterDate;
			iro.OriginalItemAmount = item.OriginalItemAmount;
			iro.IsSplit = item.IsSplit;
			iro.SplitAccountNum = item.SplitAccountNum;
			iro.SplitItemAmount = item.SplitItemAmount;
			// Null split type and subtype become empty strings. This gives later IsNullOrEmpty
			// tests and the accounting calls a non-null value.
			iro.SplitAccountType = item.SplitAccountType == null ? "" : item.SplitAccountType;
			iro.SplitAccountSubType = item.SplitAccountSubType == null ? "" : item.SplitAccountSubType;
			iro.SplitItemAccountID = item.SplitItemAccountID;
			iro.IsReturnDuplicate = item.IsReturnDuplicate;
			iro.ChargedOffStatus = item.ChargedOffStatus;
			iro.CashLetterBusinessDate = item.CashLetterBusinessDate;
			iro.IsPaperCapture = item.IsPaperCapture;
			iro.PaperCaptureSourceGL = item.PaperCaptureSourceGL;
			iro.PaperCaptureGenLetter = item.PaperCaptureGenLetter;
			iro.OnUs = item.OnUs;
			iro.AuxOnUs = item.AuxOnUs;
			iro.TransCode = item.TransCode;

			return iro;
		}

		/// <summary>
		/// Keeps the local first category and both category fields of the update in step. The
		/// charged-off and by-account rules assign firstCategoryID and ItemCategoryID directly
		/// instead, which leaves OriginalItemCategoryID at its earlier value.
		/// </summary>
		private void SetFirstCategoryID(int value, ref int firstCategoryID, ref ItemUpdateInfo iui)
		{
			firstCategoryID = value;
			iui.ItemCategoryID = value;
			iui.OriginalItemCategoryID = value;
		}

		/// <summary>
		/// Routes one item and returns the chosen rule, category and status. Three early exits
		/// return without touching the item: the item cannot be built (Unmatched), the accounting
		/// service is missing (SystemDown), or no business day is found (NoBusinessDay). After
		/// these checks, each routing rule runs only while IsRouting is true and clears it when it
		/// matches, so rule order decides which rule wins.
		/// </summary>
		internal RoutingResult ProcessRoutingItem(ItemRoutingObject iro, bool syncRouting, bool autoClose, int? userID, bool reRouting)
		{
			DBLogger log = new DBLogger("Item");
			log.ForceTechyInfo = true;
			X9Item item = null;
			// Starts at the unmatched category so the error handlers have a category to record,
			// even if a failure happens before any rule sets one.
			int firstCategoryID = X9Settings.RoutingRules.UnmatchedItemCategoryID;
			RoutingResult retV = new RoutingResult();
			try
			{
				item = new X9Item(iro.Conn, iro.ItemIdentifier);
				item.UserID = DbUser.GetUserID(iro.Conn, userID);
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, "Unable to define item, so routing will not continue for this unknown item.");
				retV.RoutingRule = ERoutingRule.Unmatched;
				retV.Message = log.LastMessage;
				return retV;
			}

            ItemUpdateInfo iui = new ItemUpdateInfo();
			ItemUpdateExInfo iuiEx = new ItemUpdateExInfo();
            ItemAdjustmentInfo ami = new ItemAdjustmentInfo();
			ItemAccountInfo uAccount = new ItemAccountInfo();

			Benchmark benchmark = new Benchmark();
			
			// The throw lands in the matching catch. A null accounting service therefore returns
			// SystemDown with the "Waiting for connectivity" message, and nothing is written to
			// the item.
			try
			{
				if (X9ServerGlobals.AccountingService == null)
				{
					throw new Exception("Accounting servcies object is null");
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Waiting for connectivity to the accounting system.");
				retV.Message = log.LastMessage;
				retV.RoutingRule = ERoutingRule.SystemDown;
				return retV;
			}

			DateTime? businessDay;
			try
			{
				// Only the existence of a business date for today is tested here. A null result is
				// turned into an exception, so both null and failure return NoBusinessDay.
				businessDay = X9Calendar.GetBusinessDate(DateTime.Now, 0);
				if (businessDay == null)
					throw new Exception("Business day is null.");
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Unable to get business day.");
				retV.Message = log.LastMessage;
				retV.RoutingRule = ERoutingRule.NoBusinessDay;
				return retV;
			}

			try
			{
				//Property values
				int unmatchedItemCategoryID = X9Settings.RoutingRules.UnmatchedItemCategoryID;
				// Set only by the unmatched rule. It later stops UpdateQueueInfo from running for
				// that item.
				bool ShortCircuitDetected = false;
				bool IsRouting = true;

				// The automatic benchmark starts only for background routing with auto-close
				// enabled.
				if (autoClose && !syncRouting)
				{
					item.ItemBenchmarkStart(EBenchmarkType.Automatic);
				}

				if (syncRouting)
				{
					// Only a positive user id marks the item as manually processed. A null or zero
					// id leaves the flag unset.
					if ((userID ?? 0) > 0)
						iuiEx.ManuallyProcessed = true;
				}

				// A null, -1 or waiting category is replaced by the unmatched category.
				// SetFirstCategoryID below reads .Value, which needs a non-null category.
				if (iro.ItemCategoryID == null ||
					iro.ItemCategoryID == -1 ||
					iro.ItemCategoryID == X9Settings.RoutingRules.WaitingItemCategoryID)
				{
					iro.ItemCategoryID = unmatchedItemCategoryID;
				}

				//Business unit lookup
				BusinessUnit buSaveChecking = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
				// At this point firstCategoryID still holds the unmatched category. buCurrent is
				// looked up again after the rules have chosen the final category.
				BusinessUnit buCurrent = X9Settings.GetBusinessUnit(firstCategoryID);
                int lastSplitItemCategoryID2 = unmatchedItemCategoryID;

                //GL values
				try
				{
					//Setup item status
					iui.Reservation = EReservation.NoRequirement;
                    iui.ItemStatus = EItemStatus.Unmatched;
					iui.RoutingRule = ERoutingRule.Unmatched;
					iui.ReturnStatus = iro.ReturnClearingStatus;

					SetFirstCategoryID(iro.ItemCategoryID.Value, ref firstCategoryID, ref iui);

					iuiEx.Reservation = EReservation.NoRequirement;
					iuiEx.CheckDate = iro.CheckDate;

					//History lookup
					ami.ItemIdentifier = iro.ItemIdentifier;
					ami.MemberAccount = iro.CurrentDepositAccount;
					ami.AccountType = iro.SplitAccountType;
					ami.AccountSubType = iro.SplitAccountSubType;
					ami.Amount = iro.CurrentItemAmount;
					ami.AccessNumber = iro.AccessNumber;
					ami.RoutingNum = iro.ReturnRoutingNum;
					ami.TargetItemStatus = EItemStatus.Research;
					ami.TargetCloseStatus = ECloseStatus.NotClosed;
					ami.OverdrawnStatus = EOverdrawnStatus.NotDetermined;

					// Must run before the rules. It can fill in the deposit account, deposit date,
					// channel, duplicate flag, clearing status and match type that the rules below
					// read.
					EvaluateHistory(ref iro, ref iui, ref iuiEx, ref ami, ref log, ref item);

					//Clean up accounts - there should only be 0-1
					var itemAccounts = item.GetAccounts(new System.Collections.Generic.List<MelsaRia.X9SQL.Query.EItemDetailField> { MelsaRia.X9SQL.Query.EItemDetailField.AccountDefaultinfo });

					try
					{
						// When the item has no account row yet, one is added with the match
						// account and the full item amount. Otherwise the split item account id
						// from the routing row is used.
						if (itemAccounts.Count == 0)
						{
							uAccount.ItemAccountID = item.AddAccount(iro.MatchDepositAccountNum, "", "", iro.ItemAmount);
						}
						else
						{
							uAccount.ItemAccountID = iro.SplitItemAccountID;
						}
						ami.ItemAccountID = uAccount.ItemAccountID;
					}
					catch (Exception innerEx)
					{
						throw new Exception("Unable to add item account", innerEx);
					}

					try
					{
						// For splits, walks the accounts in returned order. It starts summing
						// DebitAmount (null counts as 0) at the account equal to the current
						// deposit account, and remembers the category of the account just before
						// it. For example, with A (category 5, 100), B (category 7, 40) and C
						// (category 9, 60) and current account B, the amount is 100 and the last
						// split category is 5. If B were first, the category stays unmatched. If
						// no account matches, the amount stays 0.
						lastSplitItemCategoryID2 = unmatchedItemCategoryID;
						if (iro.IsSplit)
						{
							var summOn = false;
							ami.Amount = 0;
                            int? lastSplitItemCategoryID = null;
                            foreach (var account in itemAccounts)
							{
								if (account.AccountNum == iro.CurrentDepositAccount)
								{
									if (lastSplitItemCategoryID != null)
									{
										lastSplitItemCategoryID2 = lastSplitItemCategoryID.Value;
									}
									summOn = true;
								}
								if (summOn)
								{
									ami.Amount += account.DebitAmount ?? 0;
								}
								else
								{
									lastSplitItemCategoryID = account.ItemCategoryID;
								}
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to calculate the business transfer amount for a split", ex);
					}

					try
					{
						if (IsRouting)
						{
							// A null match type stops routing with MatchingError in the unmatched
							// category.
							if (iro.MatchType == null)
							{
								SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
								iui.ItemStatus = EItemStatus.Unmatched;
								iui.RoutingRule = ERoutingRule.MatchingError;
								IsRouting = false;
							}
							
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine Matching Error routing status", ex);
					}

					try
					{
						if (IsRouting)
						{
							// Both automatic and manual unmatched items stop here and set the
							// short-circuit flag, which later skips the queue-info update.
							if (iro.MatchType == EMatchType.Unmatched ||
								iro.MatchType == EMatchType.ManualUnmatched)
							{
								SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
								iui.ItemStatus = EItemStatus.Unmatched;
								iui.RoutingRule = ERoutingRule.Unmatched;
								ShortCircuitDetected = true;
                                IsRouting = false;
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine unmatching routing rule", ex);
					}

					try
					{
						if (IsRouting)
						{
							// An unknown clearing status sends the item to Research as
							// UnknownHistory. Paper-capture items and items whose account was
							// entered by hand are exempt.
							if (iro.ReturnClearingStatus == EReturnClearingStatus.Unknown)
							{
								if (iro.IsPaperCapture == false &&
									iro.MatchType != EMatchType.ManualMatchAccountManuallyEntered)
								{
									SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
									iui.RoutingRule = ERoutingRule.UnknownHistory;
									iui.ItemStatus = EItemStatus.Research;
									IsRouting = false;
								}
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine unknown history routing rule", ex);
					}

					try
					{
						// Only non-split items need a current deposit account at this point.
						// Without one they stop with NoAccountIn937 and stay Unmatched.
						if (IsRouting && 
							!iro.IsSplit && 
							string.IsNullOrEmpty(iro.CurrentDepositAccount))
						{
							SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
							iui.ItemStatus = EItemStatus.Unmatched;
							iui.RoutingRule = ERoutingRule.NoAccountIn937;
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine no account in 937 routing rule", ex);
					}

                    // Defaults set before the inquiry. ConvertToAccountInfo may overwrite them,
                    // including the credit-only flag that later rules read.
                    uAccount.IsCreditOnly = false;
					uAccount.ItemIdentifier = iro.ItemIdentifier;
                    uAccount.Amount = iro.CurrentItemAmount;

					try
					{
						// The inquiry also runs for hand-entered account matches that are still
						// Unmatched, even after an earlier rule stopped routing. The cast of
						// OriginalCashLetterDate throws when it is null, which ends in the "Unable
						// to lookup account" error path.
						if (IsRouting == true || (iro.MatchType == EMatchType.ManualMatchAccountManuallyEntered && iro.ItemStatus == EItemStatus.Unmatched))
						{
                            // The previous business day relative to the original cash letter date.
                            // Both dates are sent as strings formatted by ToYYYYMMDD.
                            var businessDayMinusOne = ((DateTime)iro.OriginalCashLetterDate).AddBusinessDays(-1);
                            var accountingResult = X9ServerGlobals.AccountingService.AccountInquiry(
                                iro.ItemIdentifier,
                                iro.RRN,
                                iro.CurrentDepositAccount,
                                (double)iro.CurrentItemAmount,
                                iro.ItemChannelShortName,
                                ((DateTime)iro.OriginalCashLetterDate).ToYYYYMMDD(),
                                businessDayMinusOne.ToYYYYMMDD(),
                                syncRouting);

                            // On a hit, the account details are copied into uAccount. For splits,
                            // the split type and subtype are replaced by what the inquiry
                            // returned.
                            if (accountingResult.AccountFound)
                            {
                                AccountingServicesWithRetry.ConvertToAccountInfo(iro.CurrentDepositAccount, accountingResult, ref uAccount);
                                if (iro.IsSplit)
                                {
                                    // iro.SplitAccountType/Subtype are only used to make sure the first "transfer" adjustment is done correctly
                                    // the retV.AccountType/Subtype should only be used if the account type is not known.  This may
                                    // become an issue if, for some odd reason, EBO thinks the account type is C-Checking but DM thinks
                                    // it is a S-Savings account.  This logic almost does not handle retV.SplitPaymentSuspect.
                                    iro.SplitAccountType = accountingResult.AccountType;
                                    iro.SplitAccountSubType = accountingResult.AccountSubType;
                                }

								uAccount.DepositAmount = 0;
                                //We don't know the original deposit amount...we DO know this item amount, but it isn't
                                //going to be right when the # items on it is not one!
                                if (iro.IsSplit &&
                                    !string.IsNullOrEmpty(iro.SplitAccountType))
                                {
                                    // iro.SplitAccountType/Subtype are only used to make sure the first "transfer" adjustment is done correctly
                                    // the retV.AccountType/Subtype should only be used if the account type is not known.  This may
                                    // become an issue if, for some odd reason, EBO thinks the account type is C-Checking but DM thinks
                                    // it is a S-Savings account.  This logic almost does not handle retV.SplitPaymentSuspect.
                                    uAccount.AccountType = iro.SplitAccountType;
                                    uAccount.AccountSubType = iro.SplitAccountSubType;
                                    ami.AccountType = iro.SplitAccountType;
                                    ami.AccountSubType = iro.SplitAccountSubType;
                                }
                                else 
								{
                                    // The adjustment's type and subtype are set again from the
                                    // inquiry a few statements below in every case, so only
                                    // uAccount keeps the split type chosen above.
                                    ami.AccountType = accountingResult.AccountType;
                                    ami.AccountSubType = accountingResult.AccountSubType;
                                }

					            uAccount.BankName = X9ServerGlobals.AccountingService.BankLookUp(iro.ItemIdentifier, iro.RoutingNum9, syncRouting);
								iuiEx.IsSplitPaymentSuspect = accountingResult.SplitPaymentSuspect;
								ami.AccessNumber = accountingResult.AccessNumber;
								ami.AccountName = accountingResult.MemberInfo.fullname;
								ami.AccountType = accountingResult.AccountType;
								ami.AccountSubType = accountingResult.AccountSubType;
								// Stored as 1 when the available balance (null counts as 0) minus
								// the current amount is negative, and 0 otherwise. For example, a
								// balance of 50.00 against an amount of 80.00 gives -30.00, which
								// stores 1.
								ami.OverdrawnStatus = (EOverdrawnStatus)(((uAccount.AvailableBalance ?? 0M) - iro.CurrentItemAmount) < 0.0M ? 1 : 0);
							    uAccount.OverdrawnStatus = ami.OverdrawnStatus;
								iro.ChargedOffStatus = uAccount.ChargedOffStatus;
								//used by closed-ness in routing
								iro.AccountIsClosed = uAccount.AccountIsClosed == true;

								//Add the member accounts, this is only done for items that are not splits
								try
								{
									// For non-split items, the member-account list is replaced:
									// all existing rows are deleted, then one row is added per
									// inquiry account. A failed row is logged and skipped. The
									// same rowMem instance is reused, with its fields overwritten
									// on each pass.
									if (iro.IsSplit == false)
									{
										var oMessage = new System.Text.StringBuilder();

                                        var options = DbCommon.GetOptions();
                                        DbItemMemberAccount.DeleteAll(options, uAccount.ItemIdentifier);

                                        var rowMem = new ItemMemberAccountInfo();
										foreach (var ac in accountingResult.AccountList)
										{
											try
											{
												rowMem.ItemIdentifier = uAccount.ItemIdentifier;
												rowMem.AccountNum = ac.number;
												rowMem.AccountType = ac.type;
												rowMem.AccountSubType = ac.subtype;

                                                DbItemMemberAccount.Add(options, rowMem);

                                                oMessage.AppendFormat("{0}-{1} ", ac.type, ac.number);
											}
											catch (Exception exInner)
											{
												log.LogErrorMessage(exInner, uAccount.ItemIdentifier, EAuditType.Routing, null, "Error adding member account, processing will continue");
											}
										}

										log.LogItemInformationMessage(uAccount.ItemIdentifier, EAuditType.Routing, null, "Member Accounts: " + oMessage.ToString());
									}
								}
								catch (Exception ex)
								{
									log.LogErrorMessage(ex, uAccount.ItemIdentifier, EAuditType.Routing, null, "Error adding member accounts, processing will continue");
								}
							}
							else 
							{
								// No account found stops routing. Splits go to Research with
								// SplitAccountNotFoundInSystem. Other items get
								// AccountNotFoundInSystem and keep the status already set.
								IsRouting = false;
								if (iro.IsSplit)
								{
									iui.RoutingRule = ERoutingRule.SplitAccountNotFoundInSystem;
									iui.ItemStatus = EItemStatus.Research;
								}
								else 
								{
									iui.RoutingRule = ERoutingRule.AccountNotFoundInSystem;
								}
							}
						}
					}
					catch (X9Exception)
					{
						throw;
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to lookup account", ex);
					}

					try
					{
                        // Runs for hand-entered account matches even when routing has already
                        // stopped, so it can replace a rule set earlier. It is skipped when the
                        // account was not found at all.
                        if (IsRouting == true || iro.MatchType == EMatchType.ManualMatchAccountManuallyEntered)
						{
                            if (string.IsNullOrEmpty(uAccount.AccessNumber) &&
								iui.RoutingRule != ERoutingRule.AccountNotFoundInSystem)
							{
								IsRouting = false;
								iui.RoutingRule = ERoutingRule.AccountFoundWithNoAccessNumber;
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for AccountFoundWithNoAccessNumber", ex);
					}
				
					try
					{
						// Non-split return duplicates go to the duplicate-return category with
						// Exceptions status.
						if (IsRouting == true && !iro.IsSplit && iro.IsReturnDuplicate == true)
						{
							SetFirstCategoryID(X9Settings.RoutingRules.DuplicateReturnItemCategoryID, ref firstCategoryID, ref iui);
							iui.RoutingRule = ERoutingRule.DuplicateReturn;
							iui.ItemStatus = EItemStatus.Exceptions;
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for duplicate return", ex);
					}

					try
					{
						// Applies only to automatic, non-split matches, relying on enum order with
						// ManualMatchTypes as the dividing value. For example, an original amount
						// of 100.00 against a current amount of 90.00 stops routing. An original
						// amount of 0 or null skips the check.
						if (IsRouting && !iro.IsSplit && iro.MatchType < EMatchType.ManualMatchTypes && iro.MatchType != EMatchType.ManualMatchAccountManuallyEntered)
						{
							if (iro.CurrentItemAmount != iro.OriginalItemAmount &&
								iro.OriginalItemAmount > 0)
							{
								SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
								iui.RoutingRule = ERoutingRule.OriginalAmountDoesNotMatch;
								iui.ItemStatus = EItemStatus.Research;
								IsRouting = false;
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for original amount does not match", ex);
					}

					try
					{
						if (IsRouting == true && iro.ChargedOffStatus == EChargedOffStatus.ChargedOff)
						{
							// Charged-off items go to the loan-collection category. The category
							// is assigned directly rather than through SetFirstCategoryID.
							firstCategoryID = X9Settings.RoutingRules.LoanCollectionItemCategoryID;
							iui.ItemCategoryID = firstCategoryID;
							iui.RoutingRule = ERoutingRule.ChargedOff;
							iui.ItemStatus = EItemStatus.Research;
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine charged off routing rule", ex);
					}

					try
					{
						// Closed accounts go to Research in the unmatched category. Splits get
						// their own rule value.
						if (IsRouting == true && iro.AccountIsClosed == true)
						{
							SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
							iui.ItemStatus = EItemStatus.Research;
							if (iro.IsSplit == true)
							{
								iui.RoutingRule = ERoutingRule.AccountIsClosedSplit;
							}
							else
							{
								iui.RoutingRule = ERoutingRule.AccountIsClosed;
							}
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for closed account or closed account split", ex);
					}

					try
					{
						if (IsRouting == true)
						{
							// A match by account type changes the category and rule but leaves
							// IsRouting true. The later rules can still override it, and the final
							// fallback keeps ByAccount.
							BusinessUnit buByAccount = GetBusinessUnitByAccountType(uAccount);
							if (buByAccount != null)
							{
								firstCategoryID = buByAccount.ItemCategoryID;
								iui.ItemCategoryID = firstCategoryID;
								iui.RoutingRule = ERoutingRule.ByAccount;
								iui.ItemStatus = EItemStatus.Research;
								log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Routing, null,
															  string.Format(
																  "Looked up {0} business unit using {1} account type.",
                                                                  buByAccount.BusinessUnitName, uAccount.AccountType));
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for account routing by business unit", ex);
					}

					// Looked up again from the final category. A missing unit is only logged here,
					// but several later steps read buCurrent.ItemCategoryID directly, so a null
					// unit ends in the exception handler.
					buCurrent = X9Settings.GetBusinessUnit(firstCategoryID);
					if (buCurrent == null)
					{
						log.LogErrorMessage(item.ItemIdentifier, EAuditType.Routing, null, "Business unit is not found for category " + firstCategoryID.ToString());
					}

					// The default adjustment type. The redeposit rule changes it to
					// FRBandRedeposit, and later steps branch on that value.
					ami.AdjType = EItemAdjustmentType.FRBandBusinessUnit;

					try
					{
						// The late-return check applies only to non-paper, non-split, first-return
						// items that are still routing in the savings-and-checking category and
						// have a cash letter business date.
						if (IsRouting == true &&
							iro.IsPaperCapture == false &&
							!iro.IsSplit &&
							buCurrent != null &&
							firstCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID &&
							iro.ReturnClearingStatus == EReturnClearingStatus.First &&
							iro.CashLetterBusinessDate != null)
						{
							log.TechyInfo = log.TechyInfo + string.Format(
								" (LateReturns AmountLateReturnThreshold:{0}  DaysLateReturnThreshold:{4} AvailableBalance:{1} OverdrawnStatus:{2} DepositDate:{3})",
								buCurrent.AmountLateReturnThreshold, uAccount.AvailableBalance, ami.OverdrawnStatus,
								iro.DepositDate, buCurrent.DaysLateReturnThreshold);

                            DateTime? d = iro.CashLetterBusinessDate;
							// The cutoff is the business date X9Calendar returns for the cash
							// letter date moved back DaysLateReturnThreshold business days.
							var lateDate = X9Calendar.GetBusinessDate(d.Value, -1 * buCurrent.DaysLateReturnThreshold);
							if (lateDate == null)
							{
								throw new Exception("Unable to determine late date");
							}

							log.TechyInfo = log.TechyInfo + string.Format(" LateDate:{0}", lateDate);
							// All four conditions must hold. For example, with a threshold of
							// 500.00, an item of 750.00 on an overdrawn account with a deposit
							// date before the cutoff becomes a LateReturn. An amount threshold of
							// 0 turns the check off.
							if (buCurrent.AmountLateReturnThreshold > 0.00M &&
								iro.ItemAmount >= buCurrent.AmountLateReturnThreshold &&
								ami.OverdrawnStatus == EOverdrawnStatus.Overdrawn &&
								iro.DepositDate < lateDate)
							{
								iui.RoutingRule = ERoutingRule.LateReturn;
								iui.ItemStatus = EItemStatus.LateReturns;
								IsRouting = false;
							}
						}
					}
					catch (Exception ex)
					{
						// Unlike the other rules, a failure here is only logged and routing
						// continues.
						log.LogErrorMessage(ex, iro.ItemIdentifier, EAuditType.Routing, firstCategoryID, "Unable to determine if item is a late return. Routing will continue...");
					}

					try
					{

						// Credit-only accounts go to Research in the unmatched category. This uses
						// the flag as filled in by the account inquiry.
						if (IsRouting == true && uAccount.IsCreditOnly == true)
						{
							SetFirstCategoryID(unmatchedItemCategoryID, ref firstCategoryID, ref iui);
							iui.ItemStatus = EItemStatus.Research;
							if (iro.IsSplit == true)
							{
								iui.RoutingRule = ERoutingRule.CreditOnlySplit;
							}
							else
							{
								iui.RoutingRule = ERoutingRule.CreditOnly;
							}
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to deterime routing rule for credit only or credit only split", ex);
					}

					try
					{
						// A split-payment suspect reported by the inquiry is flagged only on
						// non-split items. The rule value depends on the credit-only flag.
						if (IsRouting == true && iuiEx.IsSplitPaymentSuspect == true && !iro.IsSplit)
						{
							if (uAccount.IsCreditOnly == true)
							{
								iui.RoutingRule = ERoutingRule.CreditOnlySplit;
							}
							else
							{
								iui.RoutingRule = ERoutingRule.SplitPayment;
							}
							iui.ItemStatus = EItemStatus.Research;
							IsRouting = false;
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determine routing rule for credit only split or split payment", ex);
					}

					try
					{
						if (IsRouting && !iro.IsSplit && buCurrent != null)
						{
							// Low-amount redeposits skip Unknown clearing status;
							// IsLowAmountRedeposit also needs First status and a reason code in the
							// auto-deposit list.
							if (iro.ReturnClearingStatus != EReturnClearingStatus.Unknown && X9Routing.IsLowAmountRedeposit(iro, buCurrent))
							{
								iui.RoutingRule = ERoutingRule.AutoRedeposit;
								iui.ItemStatus = EItemStatus.Redeposits;
								// The letter, posting note and hold are set up only when the
								// current unit is the unmatched category. If the hold cannot be
								// placed, the rule becomes RedepositNoHold.
								if (buCurrent.ItemCategoryID == unmatchedItemCategoryID)
								{
									uAccount.UpdateLetterInfo.LetterType = ELetterType.RedepositLetter;
									uAccount.UpdateLetterInfo.LetterStatus = ELetterStatus.Waiting;
									AddLocalPostingNote(item, iro, iui, ref uAccount);
									string errMsg;
									if (!item.PlaceHoldAndLetterForRedeposit(uAccount, iro.RRN, iro.CheckNum, buCurrent, out errMsg, syncRouting))
									{
										//! Do not place on hold
										iui.RoutingRule = ERoutingRule.RedepositNoHold;
									}
								}
								IsRouting = false;
								ami.AdjType = EItemAdjustmentType.FRBandRedeposit;
							}
						}
					}
					catch (Exception ex)
					{
						throw new Exception("Unable to determime routing rule for redeposit", ex);
					}

				}
				catch (X9Exception)
				{
					throw;
				}
				catch (Exception ex)
				{
					// Any failure in the rule chain other than X9Exception stops routing.
					// Processing then carries on with the adjustment steps below. Items without a
					// current account become GeneralErrorAndUnmatched, and the rest become
					// GeneralError with Exceptions status.
					IsRouting = false;

					if (string.IsNullOrEmpty(iro.CurrentDepositAccount))
                    {
						iui.RoutingRule = ERoutingRule.GeneralErrorAndUnmatched;
                        iui.ItemStatus = EItemStatus.Unmatched;
                        log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Item completed routing earlier than expected, and is unmatched.");
                    }
					else
                    {
						iui.RoutingRule = ERoutingRule.GeneralError;
						iui.ItemStatus = EItemStatus.Exceptions;
                        log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Item completed routing earlier than expected.");
                    }
				}

				//Do batch adjustment and batch assign (Short cut, unmatched)
				try
				{
					// The initial batch debit runs for automatic, non-split, non-paper items that
					// are not being routed again, posted against the current unit.
					if (iro.MatchType < EMatchType.ManualMatchTypes && iro.IsSplit == false)
					{
						if (iro.IsPaperCapture == false && !reRouting)
						{
							ami.IsDebit = true;
							ami.IsBatch = true;
							item.AdjustItemAsync(ami, buCurrent);
						}
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to do batch adjustment and batch reassign", ex);
				}

				try
				{
					// Paper-capture items post their initial adjustment against the
					// savings-and-checking unit only when a source ledger was recorded. The
					// adjustment type depends on whether that ledger is the Fed ledger.
					if (iro.IsPaperCapture == true && !iro.IsSplit)
					{
						if (iro.MatchType < EMatchType.ManualMatchTypes && !reRouting)
						{
							if (!string.IsNullOrWhiteSpace(iro.PaperCaptureSourceGL)) 
							{
                                if (iro.PaperCaptureSourceGL == X9Settings.FedGeneralLedger)
                                    ami.AdjType = EItemAdjustmentType.FRBandBusinessUnit;
                                else
                                    ami.AdjType = EItemAdjustmentType.PaperOverrideAndBusinessUnit;

                                ami.IsDebit = true;
								ami.IsBatch = true;
								item.AdjustItemAsync(ami, buSaveChecking);
							}
							else 
							{
								log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Routing, null, "Paper item does not require an initial general ledger adjustment (set during Paper Item Capture)");
							}

							// After the initial adjustment, the item moves from
							// savings-and-checking to the routed unit, unless it stayed in the
							// unmatched category.
							if (buCurrent != null && buCurrent.ItemCategoryID != unmatchedItemCategoryID)
							{
								ami.AdjType = EItemAdjustmentType.Bu2Bu;
                                item.BatchReassign(ami, buSaveChecking, buCurrent);
							}
						}
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to do batch adjustment and batch reassign for paper capture item", ex);
				}

				try
				{
					// For manual matches, the item moves from the unmatched unit to the routed
					// unit. This is skipped for manual unmatched items, redeposits, splits and
					// items still in the unmatched category.
					if (iro.MatchType > EMatchType.ManualMatchTypes)
					{
						if (iro.MatchType != EMatchType.ManualUnmatched &&
							buCurrent.ItemCategoryID != unmatchedItemCategoryID &&
							ami.AdjType != EItemAdjustmentType.FRBandRedeposit &&
							!iro.IsSplit)
						{
							BusinessUnit buCategory = X9Settings.GetBusinessUnit(unmatchedItemCategoryID);
							ami.AdjType = EItemAdjustmentType.Bu2Bu;
                            item.BatchReassign(ami, buCategory, buCurrent);
						}
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to do adjustment from S&C", ex);
				}

				//Do batch adjustment and batch assign (Split transfer)
				try
				{
					// For splits, the item moves from the previous split account's unit to the
					// current one. The business-default, overdrawn-accounts and security units are
					// replaced by savings-and-checking as the source.
					uAccount.ItemCategoryID = buCurrent.ItemCategoryID;
					if (iro.IsSplit)
					{
						item.LogSplitAccountInfo("Split Routing", "Split Routing", "Line 1179 in X9Routing.cs");

						int itemCategoryID = lastSplitItemCategoryID2;
						//HACKS - these business units shouldn't be splitted (simulation flow)
						if (lastSplitItemCategoryID2 == X9Settings.RoutingRules.BusinessDefaultItemCategoryID ||
							lastSplitItemCategoryID2 == X9Settings.RoutingRules.OverdrawnAccountsItemCategoryID ||
							lastSplitItemCategoryID2 == X9Settings.RoutingRules.SecurityItemCategoryID)
						{
                            log.TechyInfo = $"LastSplitItemCategoryID={lastSplitItemCategoryID2}, but using S&C";
							log.ForceTechyInfo = true;
							log.LogInformationMessage("Last split account was in Busines sDefault, Overdrawn Accounts or Security, so using Savings & Check General Ledger and Cost Center ");
							itemCategoryID = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
						}
						BusinessUnit buCurrentSplit = X9Settings.GetBusinessUnit(itemCategoryID);

						ami.AdjType = EItemAdjustmentType.Bu2BuSplit;
						ami.ItemCategoryID = buCurrent.ItemCategoryID;
						item.BatchReassign(ami, buCurrentSplit, buCurrent);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to do split batch adjustment and batch reassign", ex);
				}

				try
				{
					// Manual-match redeposits that are not paper items first move out of the
					// unmatched unit when needed, then move from the current unit to the redeposit
					// unit.
					if (iro.MatchType > EMatchType.ManualMatchTypes)
					{
						if (iro.MatchType != EMatchType.ManualUnmatched &&
							ami.AdjType == EItemAdjustmentType.FRBandRedeposit)
						{
							if (iro.IsPaperCapture == false)
							{

								if (buCurrent.ItemCategoryID != unmatchedItemCategoryID)
								{
									BusinessUnit buCategory = X9Settings.GetBusinessUnit(unmatchedItemCategoryID);
									ami.AdjType = EItemAdjustmentType.Bu2Bu;
									item.BatchReassign(ami, buCategory, buCurrent);
								}

								BusinessUnit buRedeposit = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
								ami.AdjType = EItemAdjustmentType.Bu2Redeposit;

								item.BatchReassign(ami, buCurrent, buRedeposit);
							}
						}
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to do batch adjustment and assignment from S&C for redeposit", ex);
				}

				try
				{
					//Add posting note
					if (uAccount.AccessNumber != null &&
						buCurrent.ItemCategoryID == unmatchedItemCategoryID &&
						iui.ItemStatus != EItemStatus.Redeposits)
					{
						AddLocalPostingNote(item, iro, iui, ref uAccount);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to add local posting note", ex);
				}

				bool actuallyAutoClose = false;
				// A savings-and-checking unit with no auto-adjust codes is logged as an error, but
				// routing carries on.
				if (IsRouting == true && buCurrent != null && buCurrent.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID && buCurrent.AutoAdjustReturnCodes.Count == 0)
				{
					log.LogErrorMessage(item.ItemIdentifier, EAuditType.Routing, null, "Savings & Checking has no associated auto adjust codes");
				}

				try
				{
					// Auto-close happens only when the reason code is one of the unit's
					// auto-adjust codes and the account is not credit-only. For example, with
					// codes "AB" and reason 'B', the item is adjusted to the member and closed.
					// With reason 'C', only an information message is logged.
					if (IsRouting == true && buCurrent != null && buCurrent.AutoAdjustReturnCodes.Count > 0)
					{
						if (autoClose &&
							uAccount.IsCreditOnly != true)
						{
							foreach (char c in buCurrent.AutoAdjustReturnCodes)
							{
								if (iro.ReturnReasonCode == c)
								{
									actuallyAutoClose = true;
									break;
								}
							}
							if (actuallyAutoClose)
							{
								ami.Amount = iro.CurrentItemAmount;
								ami.AdjType = EItemAdjustmentType.Member;
								ami.IsDebit = true;
								ami.IsBatch = false;
								ami.TargetItemStatus = EItemStatus.Completed;
								ami.TargetCloseStatus = ECloseStatus.Close;

								// In the synchronous path, the member adjustment is posted at
								// once. A failure sets Exceptions. Success sets AutoSendToMember,
								// with Research in the returned category, or Completed when that
								// category is the unmatched one.
								if (syncRouting)
								{
									if (iui.ItemCategoryID == unmatchedItemCategoryID)
									{
										uAccount.FeeAmount = X9Settings.FeeAmount;
										item.UpdateAccount(uAccount);
									}
									if (!item.MemberAdjustItemSync(ami, buCurrent, out int? toCategoryID))
									{
										iui.ItemStatus = EItemStatus.Exceptions;
                                    }
                                    else
									{
										iui.RoutingRule = ERoutingRule.AutoSendToMember;
										if (toCategoryID != null)
										{
											iui.ItemCategoryID = toCategoryID.Value;
                                            iui.ItemStatus = EItemStatus.Research;
										}
										if (toCategoryID == unmatchedItemCategoryID)
										{
											iui.ItemStatus = EItemStatus.Completed;
										}
									}

								}
								else
								{
									// In the background path, the adjustment is queued and the
									// item is left as Exceptions with AutoSendToMember. The
									// benchmark check at the end treats this pair as not needing
									// research.
									item.AdjustItemAsync(ami, buCurrent);
									iui.ItemStatus = EItemStatus.Exceptions;									
									iui.RoutingRule = ERoutingRule.AutoSendToMember;
								}

								if (!string.IsNullOrEmpty(iro.CurrentDepositAccount))
								{
									iuiEx.CurrentAccount = iro.CurrentDepositAccount;
								}

								IsRouting = false;
							}
							else
							{
								log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Routing, null, string.Format("Item not auto adjusted and closed. {0} is not in configured reason codes.", iro.ReturnReasonCode));
							}
						}
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to setup letter and member adjustment", ex);
				}

				var firstBusinessUnitCategoryID = firstCategoryID;
				// An item that passed every rule without a match keeps ByAccount if that rule was
				// set. Otherwise it falls back to UnknownHistory with Exceptions status.
				if (IsRouting == true)
				{
					if (iui.RoutingRule != ERoutingRule.ByAccount)
					{
						iui.RoutingRule = ERoutingRule.UnknownHistory;
						iui.ItemStatus = EItemStatus.Exceptions;
					}
				}

				try
				{
					//Reassign to next BU queue
					if (firstCategoryID != firstBusinessUnitCategoryID && !iro.IsSplit)
					{
						BusinessUnit buCategory = X9Settings.GetBusinessUnit(firstBusinessUnitCategoryID);
						if (buCategory.SubQueues.Contains(14))
						{
							ami.TargetItemStatus = iui.ItemStatus ?? EItemStatus.Exceptions;
						}
						else 
						{
							ami.TargetItemStatus = iui.ItemStatus ?? EItemStatus.Research;	
						}

						item.Reassign(ami, buCurrent, buCategory, false, out EAdjustType adjustType, out string reassignMessage, true, syncRouting);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to reassign to next business unit", ex);
				}

				try
				{
					//Update more info
					if (!ShortCircuitDetected)
					{
						item.UpdateQueueInfo(iui);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to update queue information", ex);
				}

				try
				{
                    //Update item and account
                    iuiEx.RoutingStatus = ERoutingStatus.Processed;
					item.Update(iui, iuiEx);

					retV.RoutingRule = iui.RoutingRule ?? ERoutingRule.Unmatched;
					// The account row is written only for matched items that did not end Unmatched
					// or NoAccountIn937. Items in the unmatched category also get the configured
					// fee.
					if (iro.MatchType != EMatchType.ManualUnmatched &&
						iro.MatchType != EMatchType.Unmatched &&
						iui.ItemStatus != EItemStatus.Unmatched &&
						iui.RoutingRule != ERoutingRule.NoAccountIn937)
					{
						if (iui.ItemCategoryID == unmatchedItemCategoryID)
						{
							uAccount.FeeAmount = X9Settings.FeeAmount;
						}
						item.UpdateAccount(uAccount);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to update item information", ex);
				}

				try
				{
					// The routed notification is sent only for manual match types.
					if (iro.MatchType > EMatchType.ManualMatchTypes)
					{
						Notification.ItemRouted(item.ItemIdentifier);
					}
				}
				catch (Exception ex)
				{
					throw new Exception("Unable to send notification", ex);
				}
				log.Benchmark = benchmark.Duration;
				// The audit line names the target category, account, rule, match type and return
				// reference. A missing first match id prints as -1.
				log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Routing, iui.ItemCategoryID, string.Format("Item {5} routed to {0}. Account:{3} RoutingRule:{1} MatchType:{2} MatchRef:{4}", X9Settings.GetItemCategoryFullName(iui.ItemCategoryID), iui.RoutingRule, iro.MatchType, iro.CurrentDepositAccount, iro.MatchFirstItemID ?? -1, iro.ReturnRef));
			}
			catch (X9Exception x9ex)
			{
				// Accounting outages or errors return SystemDown. In the background path, the item
				// is put back into the waiting category with routing status Waiting so a later
				// pass routes it again. In the synchronous path, nothing is written.
				if (x9ex.Result == ResultCode.AccountingSystemIsDown || x9ex.Result == ResultCode.AccountingSystemError)
				{
					retV.RoutingRule = ERoutingRule.SystemDown;
					if (!syncRouting)
					{
						item.Update(new ItemUpdateInfo { Reservation = EReservation.NoRequirement, ItemCategoryID = X9Settings.RoutingRules.WaitingItemCategoryID, RoutingRule = ERoutingRule.SystemDown, ItemStatus = EItemStatus.Unmatched }, new ItemUpdateExInfo { Reservation = EReservation.NoRequirement, RoutingStatus = ERoutingStatus.Waiting });
						iui.ItemCategoryID = X9Settings.RoutingRules.WaitingItemCategoryID;
						iui.ItemStatus = EItemStatus.Unmatched;
                        log.TechyInfo = x9ex.Message;
						log.ForceTechyInfo = true;
                        log.LogWarningMessage(item.ItemIdentifier, EAuditType.Routing, null, "Item will go back on the routing queue.");
					}
				}
				else
				{
					// Any other X9Exception result is reported as GeneralError, and its result
					// code is appended to the error message.
					retV.RoutingRule = ERoutingRule.GeneralError;
					HandleRoutingException(x9ex, log, item, firstCategoryID, x9ex.Result.ToString(), syncRouting);
				}
			}
			catch (Exception ex)
			{
                // Non-X9 failures leave the result rule at its default and go to the shared
                // handler without a suffix.
                HandleRoutingException(ex, log, item, firstCategoryID, "", syncRouting);
			}

			// Filled from iui even after a failure, so the caller sees whatever category and
			// status had been set when processing stopped.
			retV.Message = log.LastMessage;
			retV.ItemCategoryID = iui.ItemCategoryID;
			retV.ItemStatus = iui.ItemStatus;
			// Research timing starts for Research, LateReturns, and Exceptions other than the
			// queued auto-send. Unmatched items start the UnMatched benchmark instead.
			if (iui.ItemStatus == EItemStatus.Research ||
				(iui.ItemStatus == EItemStatus.Exceptions &&
				retV.RoutingRule != ERoutingRule.AutoSendToMember) ||
                iui.ItemStatus == EItemStatus.LateReturns)
			{
				item.ItemBenchmarkStart(EBenchmarkType.Research);
			}

			if (iui.ItemStatus == EItemStatus.Unmatched)
			{
				item.ItemBenchmarkStart(EBenchmarkType.UnMatched);
			}

			return retV;
		}

		/// <summary>
		/// Records a routing failure on the item. In the background path, a busy database sends the
		/// item back to the waiting category so it is retried. Every other case marks GeneralError,
		/// saves the error state with the first category, logs the message and, in the background
		/// path only, sends an error notification.
		/// </summary>
		private void HandleRoutingException(Exception ex, DBLogger log, X9Item item, int? firstCategoryID, string more, bool syncRouting)
		{
            try
            {
                if (DBHelper.DatabaseIsBusy(ex) && !syncRouting)
                {
					// Written twice: first the update on its own, then together with the extended
					// info that sets the routing status to Waiting.
					var iui = new ItemUpdateInfo { Reservation = EReservation.NoRequirement, ItemCategoryID = X9Settings.RoutingRules.WaitingItemCategoryID, ItemStatus = EItemStatus.Unmatched, RoutingRule = ERoutingRule.DatabaseIsBusyError };
					item.Update(iui);
					var iuiEx = new ItemUpdateExInfo { Reservation = EReservation.NoRequirement, RoutingStatus = ERoutingStatus.Waiting };
                    item.Update(iui, iuiEx);

                    log.TechyInfo = ex.Message;
					log.ForceTechyInfo = true;
                    log.LogWarningMessage(item.ItemIdentifier, EAuditType.Routing, null, "Item will go back on the routing queue.");
					return;
                }

                var iuiError = new ItemUpdateInfo { Reservation = EReservation.NoRequirement, RoutingRule = ERoutingRule.GeneralError };
                item.Update(iuiError);

                item.SaveErrorState(null, firstCategoryID);
				log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Item did not complete the routing process. The General Ledger Adjustments and other essential processing may not have completed. " + more);
                if (!syncRouting)
                {
                    Notification.Error(ex, item.ItemIdentifier, "Item Routing", log.LastMessage, false, false);
                }
            }
            catch (Exception exx)
            {
                item.SaveErrorState(null, null);
                log.LogErrorMessage(exx, "An error occurred in the exception handler for item routing. " + DBLogger.ExceptionMsg(ex));
                if (!syncRouting)
                {
                    Notification.Error(exx, "Item Routing", log.LastMessage, false);
                }
            }
        }

		/// <summary>
		/// Returns true only when the reason code and clearing status are set, the unit's threshold
		/// is positive, the amount is strictly below it, the status is First, and the reason code
		/// is in the unit's auto-deposit list. For example, with a threshold of 25.00 and codes
		/// "AC", a 20.00 first return with code 'A' qualifies, while 25.00 does not.
		/// </summary>
		internal static bool IsLowAmountRedeposit(ItemRoutingObject o, BusinessUnit bu)
		{
			bool retv = false;

			if (o.ReturnReasonCode == null || o.ReturnClearingStatus == null)
			{
				return false;
			}


			if (bu.AmountRedepositThreshold > 0.00M &&
				o.ItemAmount < bu.AmountRedepositThreshold &&
				o.ReturnClearingStatus == EReturnClearingStatus.First)
			{
				foreach (char c in bu.AutoDepositReturnCodes)
				{
					if (o.ReturnReasonCode == c)
					{
						retv = true;
						break;
					}
				}
			}
			return retv;
		}

		/// <summary>
		/// Returns the first configured business unit whose AccountType equals the account's, in
		/// X9Settings.BusinessUnits order, or null when none matches.
		/// </summary>
		private BusinessUnit GetBusinessUnitByAccountType(ItemAccountInfo accountInfo)
		{
			BusinessUnit retv = null;
			foreach (var bu in X9Settings.BusinessUnits)
			{
				if (bu.AccountType == accountInfo.AccountType)
				{
					retv = bu;
					break;
				}
			}
			return retv;
		}

		/// <summary>
		/// Add local posting note
		/// </summary>
		private bool AddLocalPostingNote(X9Item item, ItemRoutingObject o, ItemUpdateInfo iui, ref ItemAccountInfo uAccount)
		{
			bool retV = false;
			var log = new DBLogger();
			try
			{
				log.Subject = "Posting Note " + item.ItemIdentifier.IDAsNeg1.ToString();
				// A status is required because the note parts take a non-nullable value. A null
				// status is reported as a formatting error.
				if (!iui.ItemStatus.HasValue)
					throw new Exception("Item status is null");

				var itemNoteParts = new ItemNoteParts
				{
					ItemStatus = iui.ItemStatus.Value,
					ItemAmount = o.ItemAmount,
					RRN = o.RRN,
					CheckAccount = o.CheckAccountNum,
					DepositAccount = o.MatchDepositAccountNum,
					BankName = uAccount.BankName,
					CheckNumber = o.CheckNum,
					SequenceNum = o.SequenceNum,
					ReturnReasonCode = o.ReturnReasonCode == null ? ' ' : o.ReturnReasonCode.Value,
					DepositDate = o.DepositDate
				};
				uAccount.UpdateNoteInfo.Note = item.CreatePostingNote(itemNoteParts);
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, "Unable to format posting note");
			}
			return retV;
		}

		/// <summary>
		/// Marks files whose routing has finished. It considers only files that loaded successfully
		/// and are waiting for their routing pass. Non-return files are set to DoNotRun. Return
		/// files are set to Success once no routing items and no waiting non-batch debit
		/// adjustments remain for them. Files that still have work are left for a later pass.
		/// </summary>
		private void CompleteFiles()
		{
			var log = new DBLogger();
			// One try covers the whole loop, so an exception on one file skips the remaining files
			// until the next idle pass.
			try
			{
                var xq = new MelsaRia.X9SQL.Query.X9Query(X9Settings.ConnectionString);
                var rows = xq.GetFilesStillRouting();
				foreach (var fc in rows)
				{
					if (fc.RoutingPass != null &&
						fc.FileRef != -1L &&
						fc.DatabaseLoad == ECheckListStatus.Success &&
						fc.RoutingPass == ECheckListStatus.WaitingToRun)
					{
						log.FileRef = fc.FileRef;
                        var fileID = xq.GetFileID(fc.FileRef);
                        
                        if (fileID != null)
						{
							log.FileID = fileID;
                            var fI = DbFile.GetFile(DbCommon.GetOptions(), fileID.Value);
                            if (fI != null)
							{
                                log.Subject = fI.FileName;
                            }

                            var uFileCheck = new MelsaRia.X9SQL.Query.FileCheckList();
                            uFileCheck.FileRef = fc.FileRef;

							// Only return files get the completion check. Every other file is
							// marked DoNotRun so it no longer appears as still routing.
							if (!xq.IsReturnFile(fileID.Value))
							{
								uFileCheck.RoutingPass = ECheckListStatus.DoNotRun;
                                xq.UpdateFileCheckList(uFileCheck);
							}
							else
							{
								var returns = xq.GetRoutingItems(fileID, null, false);
								if (returns.Count <= 0)
								{
									var criteria = new ItemAdjustmentCriteria
									{
										AdjStatus = EItemAdjustmentStatus.Waiting,
										IsBatch = false,
										IsDebit = true,
										FileID = fileID.Value
									};

									// Completion needs both queues empty for this file: routing
									// items first, then waiting member adjustments.
									if (xq.GetItemAdjustments(criteria).Count <= 0)
									{
										uFileCheck.RoutingPass = ECheckListStatus.Success;
										xq.UpdateFileCheckList(uFileCheck);

										MelsaRia.Internal.Benchmark duration = new MelsaRia.Internal.Benchmark();
                                        if (fc.RoutingPass == ECheckListStatus.WaitingToRun)
                                        {
                                            if (fc.RoutingPassDateTime.HasValue)
											{
                                                // The duration is measured from when the routing
                                                // pass was recorded, by moving the benchmark's start
                                                // time back to that moment.
                                                duration.StartTime = fc.RoutingPassDateTime.Value;
                                                log.Benchmark = duration.Duration;
                                            }
                                        }

                                        log.AuditType = EAuditType.FileLoad;
						                log.LogInformationMessage("Completed initial routing");
                                        Notification.ReturnsRouted(fileID.Value);
									}
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, "Unable to determine if files have completed item routing.");
			}

		}

		/// <summary>
		/// Fills gaps in a non-split item from its clearing history and original-history row: best
		/// deposit account, original amount, deposit date, channel, duplicate flag and clearing
		/// status. Values go into the routing object, the update and the adjustment together.
		/// Errors are logged and routing carries on. The accumulated message and timings are always
		/// logged in finally.
		/// </summary>
		private void EvaluateHistory(ref ItemRoutingObject iro, ref ItemUpdateInfo iui, ref ItemUpdateExInfo iuiEx, ref ItemAdjustmentInfo ami, ref DBLogger log, ref X9Item item)
		{
			if (iro.IsSplit)
			{
                return;
			}

           	var retMsg = new System.Text.StringBuilder("Evaluating clearing history.");

			var overall = new Benchmark();
			var originalHistory = new Benchmark();
			var clearingHistory = new Benchmark();

			try
			{
				var history = new System.Collections.Generic.List<ItemHistoryInfo>();

				const string NA = "NA";
				var xq = new MelsaRia.X9SQL.Query.X9Query(X9Settings.ConnectionString);

				var queryOptions = new MelsaRia.X9SQL.Query.QueryOptions();
				queryOptions.AllowTrace = false;

				clearingHistory.Start();
                // History is loaded by return item id, limited by the configured match routing
                // number.
                history = xq.GetClearingHistory(queryOptions, EByID.ReturnItemID, iro.ItemIdentifier.ReturnItemID, X9Settings.MatchRoutingNum,
                    false, true);
				clearingHistory.Stop();

				OriginalHistoryInfo row;
                var options = DbCommon.GetOptions();
				originalHistory.Start();

                row = DbItem.GetOriginalHistory(options, item.ItemIdentifier.ReturnItemIDAsNeg1);
				originalHistory.Stop();

				//Hack: the row.Best's can be empty after calling the routine, so use the 1st return item
				if (row.BestDepAccountNum == null && history.Count >= 2)
				{
					int iHistLast = history.Count - 1;
					if (history[iHistLast].MatchReturnItemID > 0L)
					{
						if (history[iHistLast - 1].MatchItemID > 0L)
						{
                            try
                            {
                                if (System.Convert.ToInt64(history[iHistLast].BOFDDepAccountNum) > 0L)
                                {
                                    row.BestDepAccountNum = history[iHistLast].BOFDDepAccountNum;
                                    retMsg.AppendFormat("Improving best deposit account number to {0} using 1st return item", row.BestDepAccountNum);
                                }
                            }
                            catch { }
                        }
					}
				}

				var msg1 = string.Format("**Deposit Dates: Best-{0} Match-{1} FirstReturnMatch-{2} Original26-{3} FirstReturn32-{4}**, ", row.BestDepositDate.ToYYYYMMDD(NA), row.BestDepositDate.ToYYYYMMDD(NA)
					, row.ThisDepositDate.ToYYYYMMDD(NA), row.FirstReturnMatchDepositDate.ToYYYYMMDD(NA), row.FirstReturn32BusinessDate.ToYYYYMMDD(NA));

                var msg2 = string.Format(
                    "**Deposit Account: Best-{0} MatchOrManual-{1} Original26-{2} FirstReturnMatchOrManual-{3} FirstReturn32-{4}**, ",
                    row.BestDepAccountNum.DefaultIfEmpty(NA),
                    row.ThisMatchDepAccountNum.DefaultIfEmpty(NA),
                    row.Original26DepAccountNum.DefaultIfEmpty(NA),
                    row.FirstReturnMatchDepAccountNum.DefaultIfEmpty(NA),
                    row.FirstReturn32DepAccountNum.DefaultIfEmpty(NA));

				var msg3 = string.Format("**Endorsing Sequence Num: Best-{0} Original28-{1} This35-{2}**", row.BestEndorsingSeqNum.DefaultIfEmpty(NA),
					row.Original28EndorsingSeqNum.DefaultIfEmpty(NA), row.This35EndorsingSeqNum.DefaultIfEmpty(NA));
				log.TechyInfo = msg1 + msg2 + msg3;
				log.ForceTechyInfo = true;

                // Only a positive original amount replaces the item's value. A null or zero amount
                // keeps what the routing row had.
                if (row.OriginalItemAmount != null && row.OriginalItemAmount > 0.00M)
                {
                    iro.OriginalItemAmount = row.OriginalItemAmount;
                }

				//Set the account number if it hasn't been set yet
				if (!string.IsNullOrEmpty(row.BestDepAccountNum) && string.IsNullOrEmpty(iro.MatchDepositAccountNum))
				{
					iro.MatchDepositAccountNum = row.BestDepAccountNum;
					iui.MatchAccountNum = row.BestDepAccountNum;
					ami.MemberAccount = row.BestDepAccountNum;
				}

				try
				{
					//Set the deposit date if it hasn't been set yet
					if (iro.DepositDate.IsEmpty())
					{
						iuiEx.DepositDate = row.BestDepositDate;
						iro.DepositDate = row.BestDepositDate;
						retMsg.AppendFormat("Setting Deposit Date to {0}. ", row.BestDepositDate.ToYYYYMMDD(NA));
					}

				}
				catch (Exception ex)
				{
					log.TechyInfo = msg1;
					log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Error figuring out deposit date.  Processing will continue normally.");
				}

				//Get the channel ID from item (sometimes the 537 is incorrect)
				if (iro.ItemChannelID == null || iro.ItemChannelID < 1 || iro.ItemChannelShortName == "000")
				{
					iro.ItemChannelID = Channels.GetChannelIDWithSequenceNum(row.BestEndorsingSeqNum);
                    iro.ItemChannelShortName = Channels.GetChannelShortName(iro.ItemChannelID);
					iui.ItemChannelID = iro.ItemChannelID;
					retMsg.AppendFormat("Setting item channel to {0} (using EndorsingSeqNum {1}). ", iro.ItemChannelShortName, row.BestEndorsingSeqNum);
				}

				//No match means the second return of this item, so all the right data will be in the bowels of the first match id (if it was found)
				if (history.Count > 0)
				{
					//Improve return duplicate info
					bool IsDuplicate = false;
					// Counted as a duplicate when there are at least two history rows, the first
					// row's matched return is this item, and the second row has no matched item
					// (null or not positive). This only ever turns the flag on.
					if (history.Count >= 2 && history[0].MatchReturnItemID == iro.ItemIdentifier.ReturnItemID && (history[1].MatchItemID ?? -1L) <= 0L)
					{
						IsDuplicate = true;
					}
					if (history.Count > 0 && iro.IsReturnDuplicate == false && IsDuplicate)
					{
						iro.IsReturnDuplicate = true;
						iui.IsReturnDuplicate = true;
						retMsg.Append("Detected item as return duplicate. ");
					}

					if (history.Count > 0 && iro.IsReturnDuplicate == false)
					{
						try
						{
							//Sets the clearing status - automatically
							EReturnClearingStatus newClrStatus = iro.ReturnClearingStatus ?? EReturnClearingStatus.Unknown;
							GetClearingHistoryStatus(history, iro.ReturnClearingStatus, ref newClrStatus);

							if (iro.ReturnClearingStatus == null || newClrStatus > iro.ReturnClearingStatus)
							{
								iro.ReturnClearingStatus = newClrStatus;
								iui.ReturnStatus = newClrStatus;
								retMsg.AppendFormat("Clearing status was improved from {0} to {1} during the routing. ", iro.ReturnClearingStatus ?? EReturnClearingStatus.Unknown, newClrStatus);

							}

							//Sets the account number automatically if it couldn't be found before in the 32
							if (string.IsNullOrEmpty(iro.MatchDepositAccountNum) &&
								!string.IsNullOrEmpty(row.BestDepAccountNum) &&
								row.BestDepAccountNum.ToLong() > 0L)
							{
								var depositAccountNum = row.BestDepAccountNum;

								retMsg.AppendFormat("Found Deposit account {0}. ", depositAccountNum);
								iro.MatchDepositAccountNum = depositAccountNum;
								iui.MatchAccountNum = depositAccountNum;
								ami.MemberAccount = depositAccountNum;

								if (iro.MatchType == EMatchType.Unmatched ||
									iro.MatchType == EMatchType.ManualUnmatched)
								{
									iro.MatchType = EMatchType.MatchedWithFullClearingHistory;
									iui.MatchType = EMatchType.MatchedWithFullClearingHistory;
								}
							}
						}
						catch (Exception ex)
						{
							log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "Unable to improve return clearing status.  Processing will continue normally.");
						}
					}
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Routing, null, "General error in getting original clearing history.");
			}
			finally
			{
				log.Benchmark = $"Overal:{overall.Duration} OriginalHistory:{originalHistory.Duration} ClearingHistory:{clearingHistory.Duration}";
				log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Routing, null, retMsg.ToString());
			}
		}

		/// <summary>
		/// Will upgrade the crrent status to the new maximum, never downgrade the current status
		/// </summary>
		/// <param name="history"></param>
		/// <param name="currentStatus"></param>
		/// <param name="newStatus"></param>
		private void GetClearingHistoryStatus(System.Collections.Generic.List<ItemHistoryInfo> history, EReturnClearingStatus? currentStatus, ref EReturnClearingStatus newStatus)
		{
			int iMatchCnt = 0;
			foreach (var r in history)
			{
				if (r.MatchReturnItemID != null && r.MatchReturnItemID != -1L)
				{
					iMatchCnt++;
				}
				if (r.MatchItemID != null && r.MatchItemID != -1L)
				{
					if (r.BOFDAddendCount > 1)
					{
						newStatus = EReturnClearingStatus.Second;
					}
				}
			}
			//Don't need to do this again if the second wasn't found (from a match, not by account num)
			if (newStatus != EReturnClearingStatus.Second)
			{
				// For example, matched returns in two rows with single addenda and a current
				// status of First give Second. One match with a current status of First leaves
				// newStatus as passed in.
				switch (iMatchCnt)
				{
					case 1:
						if (currentStatus == EReturnClearingStatus.Unknown)
						{
							newStatus = EReturnClearingStatus.First;
						}
						break;

					case 2:
						if (currentStatus == EReturnClearingStatus.Unknown || currentStatus == EReturnClearingStatus.First)
						{
							newStatus = EReturnClearingStatus.Second;
						}
						break;

					// Zero or three or more matches give Unknown. The caller adopts that only when
					// the item had no status at all.
					default:
						newStatus = EReturnClearingStatus.Unknown;
						break;
				}
			}
		}
	}
}
