/*
 * Wraps one item, named by ItemIdentifier, with a connection and an optional acting user, and
 * drives its work: reservation, updates, rematching, moves between business units with general
 * ledger entries, member adjustments through the accounting service, holds, notes, letters and
 * benchmark timers. Most public methods stamp ItemIdentifier and UserID onto an info object and
 * pass it to a Db helper with options built from Conn. Reassign picks an adjust type from two
 * business units and dispatches to BatchReassign, AdjustItemAsync, MemberAdjustItemSync or
 * ReverseMemberAdjustItemSync. The synchronous paths insert an adjustment row inside a Conn
 * transaction; AdjustMember then reads it back, commits, calls the service, records the row status
 * and chooses the follow-on queue. Next and AdjustMember replace ItemIdentifier, so later calls on
 * the same instance act on the new item, and several methods begin or end Conn transactions, so
 * call order matters.
 */
using MelsaRia.Icl;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Query;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MelsaRia.X9SQL
{
    public class X9Item
    {
        /// <summary>
        /// Read wherever the accounting service reports it is offline. Because it returns true,
        /// CancelHold, PostNote, ReverseMember and AdjustMember then treat the offline call as a
        /// success rather than a failure, and the adjustment rows end up Processed.
        /// </summary>
        internal static bool ContinueIfOffline
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The item every instance call works on. Next swaps it for the next item in the queue and
        /// AdjustMember swaps it for the identifier stored on the adjustment row, so a caller
        /// holding this object sees a different item afterwards.
        /// </summary>
        public ItemIdentifier ItemIdentifier { get; set; }
        public ConnectionInfo Conn { get; set; }
        /// <summary>
        /// Optional acting user. When it has a value it is copied onto the info objects before they
        /// are written; when it is null those objects keep whatever UserID they already carried.
        /// Reassign throws into its own catch without it.
        /// </summary>
        public int? UserID { get; set; }

        public X9Item(ConnectionInfo conn, ItemIdentifier iid)
        {
            Conn = conn;
            ItemIdentifier = iid;
        }

        public X9Item(string connection, ItemIdentifier iid)
        {
            Conn = new ConnectionInfo(connection);
            ItemIdentifier = iid;
        }

        /// <summary>
        /// Builds both the connection and a new ItemIdentifier from the given type and id; the id
        /// may be null, for instance for an item that is to be looked up later.
        /// </summary>
        public X9Item(string connection, EItemType type, long? id)
        {
            Conn = new ConnectionInfo(connection);
            ItemIdentifier = new ItemIdentifier(type, id);
        }

        /// <summary>
        /// Starts with an empty ItemIdentifier, so the caller must fill in an id, for example with
        /// SetItemIndentifier, before any method that needs one; ReMatch throws straight away when
        /// ReturnItemID is missing.
        /// </summary>
        public X9Item(ConnectionInfo conn)
        {
            Conn = conn;
            ItemIdentifier = new ItemIdentifier();
        }

        /// <summary>
        /// Returns whether the reservation was obtained. Next calls this after switching items and
        /// ignores the result, so callers that need the reservation should check it themselves.
        /// </summary>
        public bool Reserve()
        {
            return X9Reserve.ReserveItem(Conn, ItemIdentifier);
        }

        public void Release()
        {
            X9Reserve.ReleaseItem(Conn, ItemIdentifier);
        }

        /// <summary>
        /// UserID is copied only when this instance has one, but ItemIdentifier is always
        /// overwritten, so any identifier the caller put on info is replaced by this item's.
        /// </summary>
        public void Update(ItemUpdateInfo info)
        {
            if (UserID.HasValue)
            {
                info.UserID = UserID.Value;
            }
            info.ItemIdentifier = ItemIdentifier;
            X9Update.UpdateItem(Conn, info);
        }

        /// <summary>
        /// After the write, a CloseStatus with any value ends every benchmark type for the item
        /// through ItemBenchmarkEndALL, so closing an item also stops its timers. Updates without a
        /// CloseStatus leave benchmarks alone.
        /// </summary>
        public void Update(ItemUpdateExInfo info)
        {
            info.ItemIdentifier = ItemIdentifier;
            if (UserID.HasValue)
            {
                info.UserID = UserID.Value;
            }
            X9Update.UpdateItem(Conn, info);
            if (info.CloseStatus.HasValue)
            {
                ItemBenchmarkEndALL();
            }
        }

        /// <summary>
        /// Copies UserID onto both parts, then writes the basic info before the extended info by
        /// calling the two single-part overloads. No transaction is opened here, so if the second
        /// write throws the first one has already been sent.
        /// </summary>
        public void Update(ItemUpdateInfo info, ItemUpdateExInfo infoEx)
        {
            if (UserID.HasValue)
            {
                info.UserID = UserID.Value;
                infoEx.UserID = UserID.Value;
            }
            Update(info);
            Update(infoEx);
        }

        /// <summary>
        /// Stamps the same fields as Update but writes through DbItem.SetQueueInfo with options
        /// built from Conn rather than through X9Update.
        /// </summary>
        public void UpdateQueueInfo(ItemUpdateInfo info)
        {
            if (UserID.HasValue)
            {
                info.UserID = UserID.Value;
            }
            info.ItemIdentifier = ItemIdentifier;
            DbItem.SetQueueInfo(DbCommon.GetOptions(Conn), info);
        }

        /// <summary>
        /// Matches a return item again. It fills MatchParams from the routing settings and the
        /// override values, lets DbItem.ReMatchItem fill in category, status and match type, and on
        /// a real match puts routing back to Waiting. The out values start as the unmatched
        /// category and nulls and keep those if ReMatchItem throws. Returns true only for a match.
        /// </summary>
        public bool ReMatch(EAuditType auditType, bool includeInAuditCount, string overrideDepositAccount32, string overrideSequenceNum32, string overrideSequenceNum35, DateTime? overrideBankDate35, out string msg, out int? itemCategoryID, out EItemStatus? itemStatus, out EMatchType? matchType)
        {
            msg = "";
            itemCategoryID = X9Settings.RoutingRules.UnmatchedItemCategoryID;
            matchType = null;
            itemStatus = null;
            // Checked before the try, so a missing ReturnItemID throws to the caller instead of
            // being logged and turned into a false result.
            if (!ItemIdentifier.ReturnItemID.HasValue)
            {
                throw new Exception("ReturnItemID not set");
            }
            bool okay = false;
            DBLogger log = new DBLogger("ReMatch");
            try
            {
                // The database call gets its own logger, separate from log, which only writes the
                // audit message about the outcome further down.
                SqlOptions options = new SqlOptions(Conn, new DBLogger("ReMatchItem"));
                DbItem.MatchParams p = new DbItem.MatchParams();
                if (UserID.HasValue)
                {
                    p.UserID = UserID.Value;
                }
                p.OverrideBankDate35 = overrideBankDate35;
                p.OverrideSequenceNum32 = overrideSequenceNum32;
                p.OverrideSequenceNum35 = overrideSequenceNum35;
                p.ReturnItemID = ItemIdentifier.ReturnItemID.Value;
                p.UnmatchedCategoryID = X9Settings.RoutingRules.UnmatchedItemCategoryID;
                // Both outcome targets are passed in, so the database call can pick category and
                // status by result; unmatched items get the Unmatched status and matched ones the
                // matched-only sub-queue status below.
                p.UnmatchedStatus = EItemStatus.Unmatched;
                p.MatchedCategoryID = X9Settings.RoutingRules.MatchedOnlyItemCategoryID;
                p.MatchedCategoryID = p.UnmatchedCategoryID; // for now, all these have to be manually assigned, so don't let them leave the unmatched queue
                p.MatchedStatus = X9Settings.RoutingRules.MatchedOnlySubQueue;
                p.MatchingRoutingNum = X9Settings.MatchRoutingNum;
                // p is passed by ref and read back afterwards: ItemCategoryID, ItemStatus and
                // MatchType are results that ReMatchItem fills in.
                DbItem.ReMatchItem(options, ref p);
                itemCategoryID = p.ItemCategoryID;
                itemStatus = p.ItemStatus;

                // Builds the audit text only from the overrides actually supplied. For example,
                // with only overrideSequenceNum35 = "77" the text is "Endorsing RT:<match routing
                // number> Endorsement Seq:77 ". overrideDepositAccount32 appears only in this text
                // and is not copied into the match parameters.
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("Endorsing RT:{0} ", X9Settings.MatchRoutingNum);
                if (overrideBankDate35.HasValue)
                {
                    sb.AppendFormat("Endorsement Date:{0} ", overrideBankDate35.Value.ToString("MM/dd/yyyy"));
                }
                if (!string.IsNullOrWhiteSpace(overrideSequenceNum35))
                {
                    sb.AppendFormat("Endorsement Seq:{0} ", overrideSequenceNum35);
                }
                if (!string.IsNullOrWhiteSpace(overrideSequenceNum32))
                {
                    sb.AppendFormat("BOFD Seq:{0} ", overrideSequenceNum32);
                }
                if (!string.IsNullOrWhiteSpace(overrideDepositAccount32))
                {
                    sb.AppendFormat("Deposit Account:{0} ", overrideDepositAccount32);
                }
                // A match counts only when MatchType has a value other than Unmatched and
                // ManualUnmatched; a null MatchType falls into the not-matched branch.
                if (p.MatchType.HasValue && p.MatchType != EMatchType.Unmatched && p.MatchType != EMatchType.ManualUnmatched)
                {
                    ItemUpdateExInfo info = new ItemUpdateExInfo();
                    // Routing goes back to Waiting with review order 1 through Update, which
                    // stamps ItemIdentifier and UserID. No CloseStatus is set, so no benchmarks
                    // are ended.
                    info.RoutingStatus = ERoutingStatus.Waiting;
                    info.ReviewOrder = 1;
                    Update(info);
                    okay = true;
                    msg = "Item matched with " + sb.ToString();
                    // The caller's includeInAuditCount flag is applied only to the matched
                    // message; the not-matched message is logged as an error without it.
                    log.IncludeInAuditCount = includeInAuditCount;
                    log.LogItemInformationMessage(ItemIdentifier, auditType, X9Settings.RoutingRules.UnmatchedItemCategoryID, msg);
                }
                else
                {
                    msg = "Item not matched with " + sb.ToString();
                    log.LogErrorMessage(ItemIdentifier, auditType, X9Settings.RoutingRules.UnmatchedItemCategoryID, msg);
                }
                matchType = p.MatchType;
            }
            catch (Exception ex)
            {
                // Any failure rolls back whatever transaction Conn holds and returns false. msg is
                // not changed here, so callers should go by the return value.
                okay = false;
                Conn.EndTransaction(false);
                log.LogErrorMessage(ex, ItemIdentifier, auditType, null, "Error matching item");
            }
            return okay;
        }

        /// <summary>
        /// Moves this instance to the next item that fits the criteria. The criteria object is
        /// changed in place, so the caller sees RequireNoReservation afterwards if it passed
        /// RequireReservation.
        /// </summary>
        public bool Next(ReviewCriteria criteria)
        {
            bool okay = false;
            SqlOptions options = new SqlOptions(Conn, new DBLogger("NextItem"));
            if (criteria.Reservation == EReservation.RequireReservation)
            {
                // can't know for sure, so we'll take this to mean doesn't require reservation
                criteria.Reservation = EReservation.RequireNoReservation;
            }
            // The current identifier is passed along with the criteria. A result whose ID has no
            // value means there is no next item, and the instance keeps its current identifier and
            // returns false.
            ItemIdentifier iid = DbItem.GetNextItem(options, ItemIdentifier, criteria);
            if (iid.ID.HasValue)
            {
                // For RequireNoReservation, which is also where RequireReservation ends up after
                // the rewrite above, the old item is released, the identifier swapped and the new
                // item reserved. For any other reservation value only the identifier is swapped.
                if (criteria.Reservation == EReservation.RequireReservation || criteria.Reservation == EReservation.RequireNoReservation)
                {
                    // Release runs before ItemIdentifier is replaced, so it drops the old item's
                    // reservation. Reserve's result is ignored, so Next can return true even when
                    // the new item could not be reserved.
                    Release();
                    ItemIdentifier = iid;
                    Reserve();
                }
                else
                {
                    ItemIdentifier = iid;
                }
                okay = true;
            }
            return okay;
        }

        /// <summary>
        /// Returns the adjustment that a move between two business units needs. The same
        /// ItemCategoryID means None. Otherwise the first reassign queue of fromBu whose category
        /// equals toBu's gives its Adjust value, and no such queue also gives None. Example: from a
        /// unit whose reassign queues are category 5 (Batch) and 7 (Member), moving to category 7
        /// yields Member. A null unit throws.
        /// </summary>
        public static EAdjustType GetAdjustType(BusinessUnit fromBu, BusinessUnit toBu)
        {
            if (fromBu == null || toBu == null)
            {
                throw new Exception("Business unit is null for GetAdjustType");
            }
            EAdjustType adjustType = EAdjustType.None;
            // cancel, batch, member, reverse, none
            if (fromBu.ItemCategoryID != toBu.ItemCategoryID)
            {
                foreach (BusinessQueue bq in fromBu.ReassignQueues)
                {
                    if (bq.ItemCategoryID == toBu.ItemCategoryID)
                    {
                        adjustType = bq.Adjust;
                        break;
                    }
                }
            }
            else
            {
                adjustType = EAdjustType.None;
            }
            return adjustType;
        }

        /// <summary>
        /// Adds a paired general ledger entry only when a sub-queue change moves an item into or
        /// out of Redeposits. The same status, or a change between two other statuses, returns true
        /// with no writes. Leaving Redeposits bills the redeposit unit and credits the item's unit;
        /// entering it does the reverse.
        /// </summary>
        public bool BatchChangeSubqueue(ItemAdjustmentInfo iai, EItemStatus from, EItemStatus to)
        {
            if (from == to)
            {
                // no queue change
                return true;
            }
            if (from != EItemStatus.Redeposits && to != EItemStatus.Redeposits)
            {
                // no adjustment for queues for this queue type
                return true;
            }
            // there is a change to redeposits - adjust
            bool okay = false;
            DBLogger log = new DBLogger("Batch Change Subqueue");
            string message = string.Format("from {0} to {1} for {2:C}", from, to, iai.Amount);
            try
            {
                // Checked inside the try, so a missing category is caught below, logged as a
                // rolled-back adjustment error and returned as false rather than thrown.
                if (!iai.ItemCategoryID.HasValue)
                {
                    throw new Exception("Item category not set");
                }
                BusinessUnit billFromBU;
                BusinessUnit toBU;
                if (from == EItemStatus.Redeposits)
                {
                    billFromBU = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
                    toBU = X9Settings.GetBusinessUnit(iai.ItemCategoryID.Value);
                }
                else
                {
                    toBU = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
                    billFromBU = X9Settings.GetBusinessUnit(iai.ItemCategoryID.Value);
                }
                // Both entries are inserted inside one Conn transaction, so the credit and the
                // debit commit or roll back together. The same iai object is changed and
                // reinserted, so the caller's object ends up holding the debit side's values.
                Conn.BeginTransaction();
                iai.AdjStatus = EItemAdjustmentStatus.Waiting;
                iai.AdjType = EItemAdjustmentType.Bu2Redeposit;
                iai.IsBatch = true;
                iai.IsDebit = false;
                iai.GLAccount = billFromBU.GeneralLedgerAccount;
                iai.CostCenter = billFromBU.CostCenter;
                iai.ItemCategoryID = iai.ItemCategoryID;
                iai.Description = "Changed subqueue to " + to.ToString();
                // The one-argument AddItemAdjustment checks GL account and cost center. If either
                // is blank, the check ends the transaction, moves the item to the exceptions
                // sub-queue and throws, and that exception lands in the catch below.
                AddItemAdjustment(iai);
                // The debit entry reuses the object after the first insert and changes only
                // direction, account, cost center and description; Amount and every other field
                // carry over from the credit entry.
                iai.IsDebit = true;
                iai.GLAccount = toBU.GeneralLedgerAccount;
                iai.CostCenter = toBU.CostCenter;
                iai.ItemCategoryID = iai.ItemCategoryID;
                iai.Description = "Changed subqueue from " + from.ToString();
                AddItemAdjustment(iai);
                Conn.EndTransaction(true);
                okay = true;
                log.LogItemInformationMessage(ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, string.Format("General Ledger adjustment {0}", message));
            }
            catch (Exception ex)
            {
                okay = false;
                Conn.EndTransaction(false);
                log.LogErrorMessage(ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, string.Format("Error creating General Ledger adjustment {0}. Adjustment rolled back. {1}", message, ex.Message));
            }
            return okay;
        }

        /// <summary>
        /// Writes a credit to fromBu and a debit to toBu for iai.Amount inside one transaction and
        /// logs the transfer. It returns false after a rollback on any failure. AdjType keeps
        /// Bu2Redeposit or Bu2BuSplit if the caller set them and otherwise becomes Bu2Bu.
        /// </summary>
        public bool BatchReassign(ItemAdjustmentInfo iai, BusinessUnit fromBu, BusinessUnit toBu)
        {
            bool okay = false;
            DBLogger log = new DBLogger("BatchReassign");
            string message = "";
            try
            {
                if (fromBu == null || toBu == null)
                {
                    throw new Exception("Business unit not set");
                }
                // Built before the transaction opens and reused for both the success entry and the
                // rollback entry, so both describe the same queues and amount.
                message = string.Format("from {0} to {1} for {2:C}", fromBu.BusinessQueue.FullName, toBu.BusinessQueue.FullName, iai.Amount);
                Conn.BeginTransaction();
                iai.AdjStatus = EItemAdjustmentStatus.Waiting;
                if (iai.AdjType != EItemAdjustmentType.Bu2Redeposit && iai.AdjType != EItemAdjustmentType.Bu2BuSplit)
                {
                    iai.AdjType = EItemAdjustmentType.Bu2Bu;
                } 
                iai.IsBatch = true;
                iai.IsDebit = false;
                iai.GLAccount = fromBu.GeneralLedgerAccount;
                iai.CostCenter = fromBu.CostCenter;
                // Unlike BatchChangeSubqueue, each entry carries the category of the unit it posts
                // to: fromBu's on the credit and toBu's on the debit.
                iai.ItemCategoryID = fromBu.ItemCategoryID;
                iai.Description = "Transferred to " + toBu.BusinessQueue.FullName;
                AddItemAdjustment(iai);
                iai.IsDebit = true;
                iai.GLAccount = toBu.GeneralLedgerAccount;
                iai.CostCenter = toBu.CostCenter;
                iai.ItemCategoryID = toBu.ItemCategoryID;
                iai.Description = "Transferred from " + fromBu.BusinessQueue.FullName;
                AddItemAdjustment(iai);
                Conn.EndTransaction(true);
                okay = true;
                log.LogItemInformationMessage(ItemIdentifier, EAuditType.Adjustment, fromBu.ItemCategoryID, string.Format("General Ledger adjustment {0}", message));
            }
            catch (Exception ex)
            {
                Conn.EndTransaction(false);
                okay = false;
                log.LogErrorMessage(ItemIdentifier, EAuditType.Adjustment, fromBu.ItemCategoryID, string.Format("Error creating General Ledger adjustment {0}. Adjustment rolled back. {1}", message, ex.Message));
            }
            return okay;
        }

        /// <summary>
        /// Moves the item between business units and carries out the adjustment that GetAdjustType
        /// reports. Cancel and None only re-queue the item. Batch posts a general ledger transfer
        /// and then re-queues. Member debits the member account, either now or queued. Reverse
        /// undoes a member adjustment and runs only when bSync is true. Any exception sets routing
        /// status Error and returns false, with msg holding the exception text.
        /// </summary>
        public bool Reassign(ItemAdjustmentInfo iai, BusinessUnit fromBu, BusinessUnit toBu, bool bSync, out EAdjustType adjustType, out string msg, bool okMember, bool assumeHealthy)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            adjustType = EAdjustType.None;
            msg = "";
            try
            {
                // Both checks throw into the catch below, so a missing identifier or user becomes
                // msg text and a false result, and the catch still tries to set routing status
                // Error.
                if (ItemIdentifier == null)
                {
                    throw new Exception("Cannot adjust item.  Item identifier object is not set.");
                }
                if (!UserID.HasValue)
                {
                    throw new Exception("Cannot adjust item.  User is not set.");
                }
                log.Subject = "Assign Item " + ItemIdentifier.IDAsNeg1.ToString();
                adjustType = GetAdjustType(fromBu, toBu);
                // The caller can hold back member adjustments: when okMember is false a Member
                // result is turned into None, so the item is only moved to the new queue.
                if (!okMember && adjustType == EAdjustType.Member)
                {
                    adjustType = EAdjustType.None;
                }
                string message = string.Format("from {0} to {1} for {2:C}", fromBu.BusinessQueue.FullName, toBu.BusinessQueue.FullName, iai.Amount);
                iai.ItemIdentifier = ItemIdentifier;
                switch (adjustType)
                {
                    // Cancel and None do no ledger work. They only set the item's category to
                    // toBu's queue category and its status to iai.TargetItemStatus, with no
                    // reservation requirement; okay stays false in this branch.
                    case EAdjustType.Cancel:
                    case EAdjustType.None:
                        okay = false;
                        ItemUpdateInfo iui = new ItemUpdateInfo();
                        iui.Reservation = EReservation.NoRequirement;
                        iui.ItemCategoryID = toBu.BusinessQueue.ItemCategoryID;
                        iui.ItemStatus = iai.TargetItemStatus;
                        Update(iui);
                        break;
                    // A fresh ItemAdjustmentInfo is built for the batch transfer, so
                    // BatchReassign's changes do not touch iai; only the amount and account fields
                    // listed here are carried over. The item is re-queued even when the transfer
                    // fails, and okay reports only the transfer result.
                    case EAdjustType.Batch:
                        ItemAdjustmentInfo info2 = new ItemAdjustmentInfo();
                        info2.Amount = iai.Amount;
                        info2.ItemCategoryID = fromBu.ItemCategoryID;
                        info2.AccessNumber = iai.AccessNumber;
                        info2.MemberAccount = iai.MemberAccount;
                        info2.ItemAccountID = iai.ItemAccountID;
                        info2.AccountType = iai.AccountType;
                        info2.AccountSubType = iai.AccountSubType;
                        info2.OverdrawnStatus = iai.OverdrawnStatus;
                        info2.AccountName = iai.AccountName;
                        okay = BatchReassign(info2, fromBu, toBu);
                        ItemUpdateInfo info3 = new ItemUpdateInfo();
                        info3.Reservation = EReservation.NoRequirement;
                        info3.ItemCategoryID = toBu.BusinessQueue.ItemCategoryID;
                        info3.ItemStatus = iai.TargetItemStatus;
                        Update(info3);
                        break;
                    // A member adjustment needs an access number; when it is blank no adjustment
                    // is tried and msg explains that the item is still unmatched.
                    case EAdjustType.Member:
                        if (string.IsNullOrWhiteSpace(iai.AccessNumber))
                        {
                            okay = false;
                            msg = "Item is still unmatched, so unable to do member adjustment";
                        }
                        else
                        {
                            // When bSync is true, MemberAdjustItemSync inserts the adjustment and
                            // calls the accounting service right away. When it is false,
                            // AdjustItemAsync only inserts the adjustment row and does not contact
                            // the service. In both cases a false result sets the 'may have already
                            // been adjusted' message.
                            if (bSync)
                            {
                                int? notUsed;
                                okay = MemberAdjustItemSync(iai, fromBu, out notUsed);
                            }
                            else
                            {
                                okay = AdjustItemAsync(iai, fromBu);
                            }
                            if (!okay)
                            {
                                msg = "Item may have already been adjusted";
                            }
                        }
                        break;
                    case EAdjustType.Reverse:
                        // Reversal also needs an access number. It then runs only when bSync is
                        // true, through ReverseMemberAdjustItemSync, which throws unless
                        // AllowReverseMember is set.
                        if (string.IsNullOrWhiteSpace(iai.AccessNumber))
                        {
                            okay = false;
                            msg = "Item is still unmatched, so unable to reverse member adjustment";
                        }
                        else
                        {
                            if (bSync)
                            {
                                okay = ReverseMemberAdjustItemSync(iai, toBu);
                            }
                            else
                            {
                                msg = "Reversing member adjustments can only be done manually";
                            }
                            if (!okay)
                            {
                                msg = "Item may have already been adjusted";
                            }
                        }
                        break;
                    default:
                        // Any other adjust type throws into the catch below and is handled like
                        // every other failure.
                        throw new Exception(adjustType.ToString() + "not supported");
                }
            }
            catch (Exception ex)
            {
                // The catch marks the item with routing status Error and no reservation
                // requirement through Update. That update is not guarded, so if it throws, the
                // exception leaves Reassign.
                okay = false;
                msg = "Error adjusting item. " + ex.Message;
                log.LogErrorMessage(ex, "Error adjusting item.  Routing status is error and will not be retried");
                ItemUpdateExInfo info4 = new ItemUpdateExInfo();
                info4.RoutingStatus = ERoutingStatus.Error;
                info4.Reservation = EReservation.NoRequirement;
                Update(info4);
            }
            return okay;
        }

        /// <summary>
        /// Passes the reservation to DbItem.SetReviewOrder with UserID on the options and logs
        /// either outcome; an exception is logged and returns false.
        /// </summary>
        public bool SetReviewOrder(EReservation reservation)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                okay = DbItem.SetReviewOrder(new SqlOptions(Conn, log) { UserID = UserID }, ItemIdentifier, reservation);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, null, "Successfully set review order.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, null, "Review order not set.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to set review order");
            }
            return okay;
        }

        /// <summary>
        /// Fetches one ItemDetail for the current item by querying on the id that fits its type:
        /// ReturnItemID for return items, CreditItemID for credit items and ForwardItemID for every
        /// other type.
        /// </summary>
        public ItemDetail GetDetail(List<EItemDetailField> fieldsIn = null)
        {
            ItemDetail item = null;
            X9Query x9query = new X9Query(Conn);
            QueryOptions opt = new QueryOptions();
            List<ItemDetailCriteria> criteria = new List<ItemDetailCriteria>();
            switch (ItemIdentifier.ItemType)
            {
                case EItemType.ReturnItem:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.ReturnItemID, ItemIdentifier.ReturnItemID.ToString()));
                    break;
                case EItemType.CreditItem:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.CreditItemID, ItemIdentifier.CreditItemID.ToString()));
                    break;
                default:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemID, ItemIdentifier.ForwardItemID.ToString()));
                    break;
            }
            opt.AuditType = EAuditType.GeneralItem;
            // return ItemDetail object with the fields we need
            List<ItemDetail> items;
            // With no field list a default set is used, and LastSplitCategoryID is added only in
            // the return-deposits routing system mode. A list from the caller is used exactly as
            // given, without that extra field.
            if (fieldsIn == null)
            {
                List<EItemDetailField> fields = new List<EItemDetailField> {
                        EItemDetailField.ReturnItemID,EItemDetailField.FileID,
                        EItemDetailField.ProcessUserID,EItemDetailField.AccessedByUserID,EItemDetailField.NumAccounts,
                        EItemDetailField.ItemID,EItemDetailField.AccountNum,
                        EItemDetailField.ItemCategoryID, EItemDetailField.IsClosed, EItemDetailField.CloseStatus,
                        EItemDetailField.ReturnRef,EItemDetailField.ReturnReasonChar,EItemDetailField.ItemChannelID,
                        EItemDetailField.PayorBusinessDate,EItemDetailField.PayorSequenceNum,EItemDetailField.AccountNum,
                        EItemDetailField.CheckNum,EItemDetailField.ItemAmount,EItemDetailField.FRBSequenceNum,
                        EItemDetailField.FRBBusinessDate,EItemDetailField.BusinessDate,EItemDetailField.RoutingNum,
                        EItemDetailField.SequenceNum,EItemDetailField.UserID,EItemDetailField.AuditUserID,
                        EItemDetailField.IsReserved,EItemDetailField.IsSplit, EItemDetailField.LetterStatus,
                        EItemDetailField.LetterType,EItemDetailField.OverdrawnStatus,EItemDetailField.RoutingRule,
                        EItemDetailField.RoutingStatus,EItemDetailField.PayeeName,EItemDetailField.MatchType,
                        EItemDetailField.ItemStatus,EItemDetailField.MatchAccountNumber,EItemDetailField.NumPostingNotes,
                        EItemDetailField.NumLetters,EItemDetailField.IsPaperCapture,EItemDetailField.IsIncoming };
                if (X9Settings.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
                {
                    fields.Add(EItemDetailField.LastSplitCategoryID);
                }
                items = x9query.GetItemDetailP(opt, criteria, fields, ItemIdentifier.ItemType);
            }
            else
            {
                items = x9query.GetItemDetailP(opt, criteria, fieldsIn, ItemIdentifier.ItemType);
            }
            // Only the first row is returned and any further rows are ignored; no rows gives null.
            if (items.Count > 0)
            {
                item = items[0];
            }
            return item;
        }

        /// <summary>
        /// Parks the item in Research with no reservation requirement. When a category is given,
        /// the item moves to that category, and if that unit's SubQueues contains 14 the status
        /// becomes Exceptions instead. Errors are only logged, so the caller cannot tell whether
        /// the item moved.
        /// </summary>
        public void SaveErrorState(long? adjustID, int? itemCategoryID)
        {
            DBLogger log = new DBLogger("Save error state", UserID);
            try
            {
                ItemUpdateInfo iui = new ItemUpdateInfo();
                iui.Reservation = EReservation.NoRequirement;
                iui.ItemStatus = EItemStatus.Research;
                if (itemCategoryID.HasValue)
                {
                    iui.ItemCategoryID = itemCategoryID.Value;
                    BusinessUnit bu = X9Settings.GetBusinessUnit(itemCategoryID.Value);
                    if (bu.SubQueues.Contains(14))
                    {
                        iui.ItemStatus = EItemStatus.Exceptions;
                    }
                }
                Update(iui);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// Queues an adjustment row without contacting the accounting service; the two-argument
        /// AddItemAdjustment checks the business unit and inserts the row. On failure the item is
        /// saved in error state with no category and an X9Exception with PostingError is thrown.
        /// Otherwise it returns whether a positive id came back, so a null id gives false.
        /// </summary>
        public bool AdjustItemAsync(ItemAdjustmentInfo ami, BusinessUnit bu)
        {
            long? iaid = null;
            try
            {
                iaid = AddItemAdjustment(ami, bu);
            }
            catch (Exception ex)
            {
                SaveErrorState(iaid, null);
                throw new X9Exception(ResultCode.PostingError, ex.Message);
            }
            return iaid > 0;
        }

        /// <summary>
        /// Asks the accounting service to hold the account's amount; a missing amount is sent as 0.
        /// On success the hold is recorded on the item through DbItem.UpdateHold, using options
        /// built from X9Settings.ConnectionString rather than Conn. Failures and exceptions are
        /// logged and give false.
        /// </summary>
        private bool PlaceHold(ItemAccountInfo accountInfo, bool assumeHealthy)
        {
            DBLogger log = new DBLogger("PlaceHold", UserID);
            bool placed = false;
            try
            {
                placed = X9ServerGlobals.AccountingService.PlaceHold(ItemIdentifier, accountInfo.AccountNum, (double)accountInfo.Amount.GetValueOrDefault(0), assumeHealthy);
                if (!placed)
                {
                    log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Error placing hold on item");
                }
                else
                {
                    DbItem.UpdateHold(DbCommon.GetOptions(X9Settings.ConnectionString), ItemIdentifier, UserID);
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully placed hold");
                }
            }
            catch (Exception ex)
            {
                placed = false;
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, msg: "Error placing hold on item");
            }
            return placed;
        }

        /// <summary>
        /// Handles a redeposit for the Savings and Checking business unit only. It places a hold,
        /// builds or reuses a posting note, posts it, and records the letter on the account. The
        /// letter type is RedepositLetter and its status becomes Waiting when the hold was placed,
        /// even if the note failed, and ErrorNoHold when it was not. Returns whether the hold was
        /// placed.
        /// </summary>
        public bool PlaceHoldAndLetterForRedeposit(ItemAccountInfo accountInfo, string rrn, string checkNum, BusinessUnit bu, out string msg, bool assumeHealthy)
        {
            DBLogger log = new DBLogger("Redeposit Hold", UserID);
            msg = "";
            bool placed = false;
            // Starts at 5 and is replaced by the service's HoldPeriod; if reading that throws, 5
            // is kept and the fallback is logged. The value is used only in the messages below.
            int holdPeriod = 5;
            try
            {
                holdPeriod = X9ServerGlobals.AccountingService.HoldPeriod;
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, accountInfo.ItemIdentifier, EAuditType.GeneralItem, null, "Defaulting hold period to 5 days");
            }
            // Any other business unit returns false here, before any hold is tried or account
            // update written.
            if (bu.ItemCategoryID != X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
            {
                msg = "Unable to place hold on item because it is not Savings & Checking.";
                log.LogErrorMessage(msg);
                return false;
            }
            // u collects the account update written once at the end. LetterStatus starts as
            // Suppress and is overwritten by one of the two branches below before UpdateAccount
            // runs.
            ItemAccountInfo u = new ItemAccountInfo();
            u.Reservation = EReservation.NoRequirement;
            u.AccountNum = accountInfo.AccountNum;
            u.UpdateLetterInfo.LetterType = ELetterType.RedepositLetter;
            u.UpdateLetterInfo.LetterStatus = ELetterStatus.Suppress;
            u.ItemAccountID = accountInfo.ItemAccountID;
            u.SplitCloseStatus = accountInfo.SplitCloseStatus;
            placed = PlaceHold(accountInfo, assumeHealthy);
            if (placed)
            {
                AccountNoteInfo note = new AccountNoteInfo();
                note.ItemAccountID = accountInfo.ItemAccountID;
                note.AccessNumber = accountInfo.AccessNumber;
                note.DepositAccountNum = accountInfo.AccountNum;
                note.Note = accountInfo.UpdateNoteInfo.Note;
                // With no note text from the caller, one is built from the redeposit parts with
                // CreatePostingNote and saved to the account's note record before posting. A
                // failure there is logged and posting goes on; if the text is still empty,
                // PostNote fails and the 'not able to post note' message is used.
                if (string.IsNullOrEmpty(note.Note))
                {
                    try
                    {
                        ItemNoteParts parts = new ItemNoteParts();
                        parts.ItemStatus = EItemStatus.Redeposits;
                        parts.RRN = rrn;
                        // A missing amount is passed as -1 so the note can still be formatted; the
                        // currency format then shows a negative amount.
                        parts.ItemAmount = accountInfo.Amount.GetValueOrDefault(-1);
                        parts.CheckNumber = checkNum;
                        note.Note = CreatePostingNote(parts);
                        AccountNoteUpdateInfo info = new AccountNoteUpdateInfo();
                        info.Reservation = EReservation.NoRequirement;
                        info.ItemAccountID = accountInfo.ItemAccountID;
                        info.PostingNoteText = note.Note;
                        UpdatePostingNote(info);
                    }
                    catch (Exception ex)
                    {
                        log.LogErrorMessage(ex, ItemIdentifier, EAuditType.Redeposit, bu.ItemCategoryID, "Post note for redeposit was empty, but error occurred trying to recreate it.");
                    }
                }
                if (PostNote(note, assumeHealthy))
                {
                    msg = string.Format("Successfully put hold on redeposit for {0} days", holdPeriod);
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.Redeposit, bu.ItemCategoryID, msg);
                }
                else
                {
                    msg = string.Format("Successfully put hold on redeposit for {0} days, but not able to post note", holdPeriod);
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.Redeposit, bu.ItemCategoryID, msg);
                }
                // The note id that note holds after PostNote is copied both onto the account
                // update and back onto the caller's accountInfo.
                u.UpdateNoteInfo.AccountNoteID = note.AccountNoteID;
                accountInfo.UpdateNoteInfo.AccountNoteID = note.AccountNoteID;
                u.UpdateLetterInfo.LetterStatus = ELetterStatus.Waiting;
            }
            else
            {
                msg = string.Format("Unable to hold redeposit for {0} days, so did not post note", holdPeriod);
                log.LogErrorMessage(ItemIdentifier, EAuditType.Adjustment, bu.ItemCategoryID, msg);
                u.UpdateLetterInfo.LetterStatus = ELetterStatus.ErrorNoHold;
            }
            UpdateAccount(u);
            return placed;
        }

        /// <summary>
        /// Cancels a hold through the accounting service when it is online; when offline,
        /// ContinueIfOffline makes it count as cancelled. On success the cancellation is recorded
        /// with DbItem.UpdateCancelHold using options from the global connection string. Failures
        /// and exceptions are logged and give false.
        /// </summary>
        public bool CancelHold(string account, decimal amount, bool manualHold, bool assumeHealthy)
        {
            DBLogger log = new DBLogger("CancelHold", UserID);
            bool placed = false;
            try
            {
                if (X9ServerGlobals.AccountingService.IsOnline())
                {
                    placed = X9ServerGlobals.AccountingService.CancelHold(ItemIdentifier, account, (double)amount, manualHold, assumeHealthy);
                }
                else
                {
                    placed = ContinueIfOffline;
                }
                if (!placed)
                {
                    log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Error cancelling hold on item");
                }
                else
                {
                    DbItem.UpdateCancelHold(DbCommon.GetOptions(X9Settings.ConnectionString), ItemIdentifier, UserID);
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully cancelled hold for redeposit");
                }
            }
            catch (Exception ex)
            {
                placed = false;
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, msg: "Error cancelling hold on item");
            }
            return placed;
        }

        /// <summary>
        /// Returns at once when both GL account and cost center are non-empty. Otherwise it ends
        /// Conn's transaction without committing, moves the item to Exceptions in the Savings and
        /// Checking category, adds an item note about the manual work needed, logs the text and
        /// throws it so the caller's adjustment stops. Each recovery step has its own try so one
        /// failure does not skip the others.
        /// </summary>
        private void ValidateAdjustmentInfo(ItemAdjustmentInfo iai)
        {
            if (!string.IsNullOrEmpty(iai.GLAccount) && !string.IsNullOrEmpty(iai.CostCenter))
            {
                // no problem
                return;
            }
            try
            {
                Conn.EndTransaction(false); // item may reference an non-existant account, need to clear the transaction
            }
            catch
            {
                // move on, may not have had a transaction
            }
            DBLogger log = new DBLogger("Validate Adj");
            log.ForceTechyInfo = true;
            // The text records which recovery steps worked. For example, if the move works but the
            // note insert fails, it ends with 'Item moved to exception queue. Error creating note.
            // ' and that whole text is what gets thrown.
            StringBuilder sb = new StringBuilder();
            if (iai.AdjType == EItemAdjustmentType.Bu2BuSplit)
            {
                sb.Append("Please manually handle adjustments for this split item");
            }
            else
            {
                sb.Append("Please manually handle the adjustment for this item");
            }
            sb.Append(" (outside of DALSANO). The General Ledger Account and Cost Center were unexpectedly blank. ");
            SqlOptions options = DbCommon.GetOptions(); // don't use a transaction here.
            try
            {
                ItemUpdateInfo iui = new ItemUpdateInfo();
                iui.ItemIdentifier = ItemIdentifier;
                iui.Reservation = EReservation.NoRequirement;
                iui.ItemCategoryID = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
                iui.ItemStatus = EItemStatus.Exceptions;
                // we have to do it this way otherwise the adjustment is rolled back
                Update(iui);
                sb.Append("Item moved to exception queue. ");
            }
            catch (Exception ex)
            {
                sb.Append("Error moving item to exception queue. ");
                log.TechyInfo = iai.ToString();
                log.ForceTechyInfo = true;
                log.LogErrorMessage(ex, "Unable to move item to exception queue");
            }
            try
            {
                ItemNoteInfo info = new ItemNoteInfo();
                info.ItemIdentifier = iai.ItemIdentifier;
                info.Reservation = EReservation.NoRequirement;
                if (UserID.HasValue)
                {
                    info.UserID = UserID.Value;
                }
                // The note text is taken before 'Created item note.' is appended, so the stored
                // note reports the queue move but not its own creation; the thrown message
                // includes both.
                info.Note = sb.ToString();
                DbItemNote.Add(options, info);
                sb.Append("Created item note. ");
            }
            catch (Exception ex)
            {
                sb.Append("Error creating note. ");
                log.TechyInfo = iai.ToString();
                log.ForceTechyInfo = true;
                log.LogErrorMessage(ex, "Unable to create Note for empty General Ledger Account and Cost Center");
            }
            // technical error message may be sent here
            log.TechyInfo = iai.ToString();
            log.ForceTechyInfo = true;
            log.LogTechyMessage(sb.ToString());
            // force the user to see a message
            throw new Exception(sb.ToString());
        }

        /// <summary>
        /// Queues one adjustment against a business unit. It rejects a unit without GL account or
        /// cost center and requires a member account for a non-batch adjustment whose AdjType is
        /// None. It sets status Waiting and the unit's category and inserts on Conn. Unlike the
        /// one-argument overload it stamps neither UserID nor ItemIdentifier, so callers set
        /// ItemIdentifier first. Returns the new id, even when it is not positive.
        /// </summary>
        private long? AddItemAdjustment(ItemAdjustmentInfo iai, BusinessUnit bu)
        {
            DBLogger log = new DBLogger("Queue Adjustment");
            if (string.IsNullOrEmpty(bu.GeneralLedgerAccount))
            {
                throw new Exception("Unable to adjust item.  General ledger is not configured for " + bu.BusinessQueue.FullName + ". ");
            }
            if (string.IsNullOrEmpty(bu.CostCenter))
            {
                throw new Exception("Unable to adjust item.  Cost center is not configured for " + bu.BusinessQueue.FullName + ". ");
            }
            if (string.IsNullOrEmpty(iai.MemberAccount) && iai.AdjType == EItemAdjustmentType.None && !iai.IsBatch)
            {
                throw new Exception("Member account is not set for member adjustment");
            }
            // Only AdjType None gets the DDA default; typed adjustments such as Member must set
            // AccountType themselves, which MemberAdjustItemSync does.
            if (iai.AdjType == EItemAdjustmentType.None && string.IsNullOrEmpty(iai.AccountType)) // non-batch default
            {
                iai.AccountType = "DDA";
            }
            SqlOptions options = DbCommon.GetOptions(Conn);
            iai.AdjStatus = EItemAdjustmentStatus.Waiting;
            iai.ItemCategoryID = bu.ItemCategoryID;
            string message;
            // For FRBandRedeposit and Bu2Redeposit the GL account and cost center come from the
            // redeposit business unit rather than bu, while the category still comes from bu.
            // Example: a Bu2Redeposit against a unit with category 4 is stored with category 4 but
            // with the redeposit unit's cost center.
            if (iai.AdjType == EItemAdjustmentType.FRBandRedeposit || iai.AdjType == EItemAdjustmentType.Bu2Redeposit)
            {
                // route all debits for redeposits through the redeposit business unit
                BusinessUnit redepositBu = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
                iai.CostCenter = redepositBu.CostCenter;
                iai.GLAccount = redepositBu.GeneralLedgerAccount;
            }
            else
            {
                iai.CostCenter = bu.CostCenter;
                iai.GLAccount = bu.GeneralLedgerAccount;
            }
            // bu's values were already checked above, so only blank redeposit-unit values can fail
            // here; they make ValidateAdjustmentInfo throw after moving the item to exceptions.
            ValidateAdjustmentInfo(iai);
            long? id = DbItemAdjustment.Insert(options, iai);
            // For example, a non-batch debit of 25.50 is logged as 'Queued Member Debit for
            // $25.50' in a US-English culture; an id that is null or not positive logs 'Not Queued
            // ...' instead.
            message = string.Format("{0} {1} for {2:C}", iai.IsBatch ? "Batch" : "Member", iai.IsDebit ? "Debit" : "Credit", iai.Amount);
            if (id > 0)
            {
                log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, iai.ItemCategoryID, "Queued " + message);
                return id;
            }
            else
            {
                log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, iai.ItemCategoryID, "Not Queued " + message);
                return id;
            }
        }

        /// <summary>
        /// Used by the batch paths. It stamps UserID and ItemIdentifier, forces status Waiting,
        /// checks GL account and cost center, inserts on Conn and returns true only for a positive
        /// id. It does not check business unit settings or the member account, unlike the overload
        /// that takes a BusinessUnit.
        /// </summary>
        internal bool AddItemAdjustment(ItemAdjustmentInfo iai)
        {
            if (UserID.HasValue)
            {
                iai.UserID = UserID.Value;
            }
            iai.ItemIdentifier = ItemIdentifier;
            iai.AdjStatus = EItemAdjustmentStatus.Waiting;
            ValidateAdjustmentInfo(iai);
            long? id = DbItemAdjustment.Insert(DbCommon.GetOptions(Conn), iai);
            return id > 0;
        }

        /// <summary>
        /// Synchronous member debit. It marks iai as a non-batch Member debit for this item, opens
        /// a Conn transaction, queues the row and lets AdjustMember read it back, commit and call
        /// the accounting service. If no positive id comes back the transaction is rolled back and
        /// false is returned; any exception is rolled back and rethrown as an X9Exception with
        /// PostingError.
        /// </summary>
        public bool MemberAdjustItemSync(ItemAdjustmentInfo iai, BusinessUnit bu, out int? lastItemCategoryID)
        {
            bool okay = false;
            long? id = null;
            lastItemCategoryID = null;
            try
            {
                iai.IsDebit = true;
                iai.IsBatch = false;
                iai.AdjType = EItemAdjustmentType.Member;
                iai.ItemIdentifier = ItemIdentifier;
                // DDA is set as the default here as well, because AddItemAdjustment only applies
                // its default when AdjType is None, and here it is Member.
                if (string.IsNullOrEmpty(iai.AccountType))
                {
                    iai.AccountType = "DDA"; // default - should be member
                }
                Conn.BeginTransaction();
                id = AddItemAdjustment(iai, bu);
                okay = id > 0;
                if (okay)
                {
                    // The transaction is still open, so AdjustMember joins it and commits the
                    // insert together with the InProcess status change before calling the service.
                    okay = AdjustMember(id, out lastItemCategoryID, true);
                }
                else
                {
                    Conn.EndTransaction(false);
                }
            }
            catch (Exception ex)
            {
                Conn.EndTransaction(false);
                okay = false;
                throw new X9Exception(ResultCode.PostingError, ex.Message);
            }
            return okay;
        }

        /// <summary>
        /// Undoes a member adjustment in the same way as MemberAdjustItemSync. AllowReverseMember
        /// is checked before the try, so it throws a plain Exception. The row is marked as a
        /// non-batch ReverseMember credit, queued, and handed to AdjustMember, which sends credits
        /// of that type to ReverseMember.
        /// </summary>
        public bool ReverseMemberAdjustItemSync(ItemAdjustmentInfo iai, BusinessUnit bu)
        {
            if (!X9Settings.AllowReverseMember)
            {
                throw new Exception("Reverse adjustment is not allowed.  You can set AllowReverseMember=true in the configuration file.");
            }
            bool okay = false;
            long? id = null;
            try
            {
                iai.IsDebit = false;
                iai.IsBatch = false;
                iai.AdjType = EItemAdjustmentType.ReverseMember;
                iai.ItemIdentifier = ItemIdentifier;
                Conn.BeginTransaction();
                id = AddItemAdjustment(iai, bu);
                okay = id > 0;
                if (okay)
                {
                    int? lastItemCategoryID;
                    okay = AdjustMember(id, out lastItemCategoryID, true);
                }
                else
                {
                    Conn.EndTransaction(false);
                }
            }
            catch (Exception ex)
            {
                Conn.EndTransaction(false);
                okay = false;
                throw new X9Exception(ResultCode.PostingError, ex.Message);
            }
            return okay;
        }

        /// <summary>
        /// True when the item's integer product code lies in any inclusive From..To range of the
        /// Business Default unit's product codes. Example: with ranges 100-199 and 500-510, product
        /// code 505 gives true and 200 gives false; no ranges give false.
        /// </summary>
        public static bool IsBusinessAccount(ItemAdjustmentInfo iai)
        {
            // check for business account
            var bu = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.BusinessDefaultItemCategoryID);
            bool okay = false;
            foreach (AccountProductDef ap in bu.AccountProductCodes)
            {
                if (iai.ProductCodeAsInt >= ap.From && iai.ProductCodeAsInt <= ap.To)
                {
                    okay = true;
                    break;
                }
            }
            return okay;
        }

        /// <summary>
        /// Sends an overdrawn item on a business account to the Business Default category: on a
        /// match, iui gets that category, the AutoAdjustedBusinessDefault rule and Research status.
        /// Both outcomes are logged with the product code, shown as NA when empty. Errors are
        /// logged and return false.
        /// </summary>
        public bool AssignToBusinessDefault(ItemAdjustmentInfo iai, ref ItemUpdateInfo iui, ref ItemUpdateExInfo iuiEx)
        {
            bool assigned = false;
            DBLogger log = new DBLogger();
            try
            {
                var bu = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.BusinessDefaultItemCategoryID);
                if (iai.OverdrawnStatus == EOverdrawnStatus.Overdrawn && IsBusinessAccount(iai))
                {
                    assigned = true;
                    iui.ItemCategoryID = X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                    iui.RoutingRule = ERoutingRule.AutoAdjustedBusinessDefault;
                    iui.ItemStatus = EItemStatus.Research;
                }
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("Considerations for Business Default. ProductCode:{0} BusinessUnit:{1}", iai.ProductCode.DefaultIfEmpty("NA"), bu.BusinessUnitName);
                if (assigned)
                {
                    log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, null, "Item will be assigned to " + bu.BusinessUnitName);
                }
                else
                {
                    log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, null, "Item not assigned to " + bu.BusinessUnitName);
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, iai.ItemIdentifier, EAuditType.Adjustment, null, "Unable to determine if item should route to Business Default");
            }
            return assigned;
        }

        /// <summary>
        /// Sends an overdrawn item whose amount is at or below its own unit's
        /// AmountSecurityThreshold to the Overdrawn Accounts category with Research status.
        /// Example: with threshold 500, an overdrawn item of 300 is assigned and one of 600 is not.
        /// Without iai.ItemCategoryID the exception is logged and false is returned.
        /// </summary>
        public bool AssignToOverdrawnAccounts(ItemAdjustmentInfo iai, ref ItemUpdateInfo iui, ref ItemUpdateExInfo iuiEx)
        {
            bool assigned = false;
            DBLogger log = new DBLogger();
            try
            {
                if (!iai.ItemCategoryID.HasValue)
                {
                    throw new Exception("Item category not set");
                }
                var bu = X9Settings.GetBusinessUnit(iai.ItemCategoryID.Value);
                if (iai.OverdrawnStatus == EOverdrawnStatus.Overdrawn && iai.Amount <= bu.AmountSecurityThreshold) // DDA rule (default)
                {
                    iui.ItemCategoryID = X9Settings.RoutingRules.OverdrawnAccountsItemCategoryID;
                    iui.RoutingRule = ERoutingRule.AutoAdjustedOverdrawnAccounts;
                    iui.ItemStatus = EItemStatus.Research;
                    assigned = true;
                }
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("Considerations for Overdrawn Accounts. Account:{0} Amount:{1} Threshold:{2} NonNsfThreshold:{5} {3}, {4}", iai.MemberAccount, iai.Amount, bu.AmountSecurityThreshold, bu.BusinessUnitName, iai.OverdrawnStatus, bu.AmountSecurityNonNsfThreshold);
                if (assigned)
                {
                    log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, null, "Item will be assigned to Overdrawn Accounts");
                }
                else
                {
                    log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, null, "Item not assigned to Overdrawn Accounts");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, iai.ItemIdentifier, EAuditType.Adjustment, null, "Unable to determine if item should route to Overdrawn Accounts");
            }
            return assigned;
        }

        /// <summary>
        /// Assigns an item to Security only when the unit has a positive AmountSecurityThreshold
        /// and the account is not a business account. For a return code in the unit's
        /// SecurityExceptionReturnCodes, the amount must reach the threshold and the account must
        /// be overdrawn. For any other code, a positive AmountSecurityNonNsfThreshold must be
        /// reached. Example: threshold 1000, non-NSF threshold 2500, codes holding 'A': code 'A'
        /// with 1200 overdrawn gives true, code 'B' with 1200 false, code 'B' with 3000 true.
        /// </summary>
        public static bool AssignToSecurity(ItemAdjustmentInfo info, BusinessUnit bu)
        {
            bool assigned = false;
            DBLogger log = new DBLogger();
            try
            {
                bool isBusinessAccount = false;
                if (bu.AmountSecurityThreshold > 0M)
                {
                    isBusinessAccount = IsBusinessAccount(info);
                    if (!isBusinessAccount)
                    {
                        bool setException = false;
                        foreach (char ex in bu.SecurityExceptionReturnCodes)
                        {
                            // A null ReturnReasonCode matches no listed code and therefore takes
                            // the non-NSF threshold branch.
                            if (info.ReturnReasonCode == ex)
                            {
                                setException = true;
                                break;
                            }
                        }
                        if (setException)
                        {
                            if (info.Amount >= bu.AmountSecurityThreshold)
                            {
                                assigned = info.OverdrawnStatus == EOverdrawnStatus.Overdrawn;
                            }
                        }
                        else
                        {
                            assigned = bu.AmountSecurityNonNsfThreshold > 0M && info.Amount >= bu.AmountSecurityNonNsfThreshold;
                        }
                    }
                }
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("Considerations for Security. BusinessUnit:{0} Account:{1} Amount:{2} Threshold:{3} NonNsfThreshold:{8} IsBusinessAccount:{4} ReturnCode:{5}, {6}, SecurityReturnCodes:{7}", bu.BusinessUnitName, info.MemberAccount, info.Amount, bu.AmountSecurityThreshold, isBusinessAccount, info.ReturnReasonCode, info.OverdrawnStatus, bu.SecurityExceptionReturnCodesText, bu.AmountSecurityNonNsfThreshold);
                if (assigned)
                {
                    log.LogItemInformationMessage(info.ItemIdentifier, EAuditType.Adjustment, null, "Item will be assigned to Security");
                }
                else
                {
                    log.LogItemInformationMessage(info.ItemIdentifier, EAuditType.Adjustment, null, "Item not assigned to Security");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, info.ItemIdentifier, EAuditType.Adjustment, null, "Unable to determine if item should route to Security");
            }
            return assigned;
        }

        /// <summary>
        /// Carries out a loaded ReverseMember row. If the original adjustment is marked as not
        /// posted, it only sets the row to Processed and returns false. Otherwise it asks the
        /// accounting service to reverse the amount and fee, and on success sets the row to
        /// Processed, flags the account ReversePosting and posts a dated note. A false service
        /// result sets TriedButNotAdjusted; exceptions set CriticalError and are rethrown as
        /// PostingError.
        /// </summary>
        private bool ReverseMember(ItemAdjustmentInfo iai, BusinessUnit bu, bool assumeHealthy)
        {
            if (!X9Settings.AllowReverseMember)
            {
                throw new Exception("Reverse adjustment is not allowed.  You can set AllowReverseMember=true in the configuration file.");
            }
            bool okay = false;
            DBLogger log = new DBLogger();
            // A missing ItemAdjustmentID becomes -1, so the status updates below always have an id
            // to pass.
            long iaid = iai.ItemAdjustmentID ?? -1;
            // These options are built without Conn, unlike those in AdjustMember, and are used for
            // every status write in this method.
            SqlOptions options = DbCommon.GetOptions();
            try
            {
                if (iai.AdjType != EItemAdjustmentType.ReverseMember)
                {
                    throw new Exception("Require reverse member type");
                }
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("Account:{0} Amount:{1} Fees:{2} IsBatch:{3} IsDebit:{4}", iai.MemberAccount, iai.Amount, iai.FeeAmount ?? 0M, iai.IsBatch, iai.IsDebit);
                Benchmark bm = new Benchmark();
                // The reversal call is skipped only when IsPosted is explicitly false; the row is
                // still closed as Processed, so it is not picked up again.
                if (iai.IsPosted == false)
                {
                    log.LogInformationMessage(ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, string.Format("Item was not posted, so no reverse adjustment was necessary for {2}. Amount:{0:C} Fees:{1:C}. ", iai.Amount, iai.FeeAmount ?? 0M, iai.MemberAccount));
                    // update status
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.Processed, iaid);
                    return false;
                }
                ItemNoteParts parts = new ItemNoteParts();
                parts.BankName = iai.BankName;
                parts.CheckNumber = iai.CheckNum;
                parts.ItemAmount = iai.Amount;
                parts.DepositDate = iai.DepositDate;
                parts.ReturnReasonCode = iai.ReturnReasonCode.GetValueOrDefault(' '); // just leave out bad reason codes
                string sJvDescription = FormatJVDescription(true, parts);
                string sResponse = "";
                // Same service call as the debit in AdjustMember except that the third argument is
                // false here; the fee goes to the global fee GL account and cost center, and a
                // missing fee is sent as 0.
                okay = X9ServerGlobals.AccountingService.AdjustMemberAccount(ItemIdentifier, iai.RRN, false, iai.MemberAccount, iai.AccessNumber, (double)iai.Amount, bu.GeneralLedgerAccount, bu.CostCenter, (double)iai.FeeAmount.GetValueOrDefault(0M), X9Settings.FeeGeneralLedger, X9Settings.FeeCostCenter, sJvDescription, ref sResponse, assumeHealthy);
                // When the service is offline, the result is replaced by ContinueIfOffline, so the
                // reversal is recorded as Processed.
                if (!X9ServerGlobals.AccountingService.IsOnline())
                {
                    okay = ContinueIfOffline;
                }
                if (okay)
                {
                    // update status
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.Processed, iaid);
                    ItemAccountInfo iainf = new ItemAccountInfo();
                    iainf.ItemAccountID = iai.ItemAccountID;
                    iainf.ReversePosting = true;
                    iainf.ItemCategoryID = iai.ItemCategoryID;
                    UpdateAccount(iainf);
                    AccountNoteInfo noteInfo = new AccountNoteInfo();
                    noteInfo.AccessNumber = iai.AccessNumber;
                    noteInfo.DepositAccountNum = iai.MemberAccount;
                    noteInfo.ItemAccountID = iai.ItemAccountID;
                    // The note is dated from the local clock in two-digit month/day/year form.
                    noteInfo.Note = "Reverse adjustment date " + DateTime.Now.ToString("MM/dd/yy");
                    PostNote(noteInfo, assumeHealthy);
                }
                else
                {
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.TriedButNotAdjusted, iaid);
                }
                log.Benchmark = bm.Duration;
                log.LogInformationMessage(ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, string.Format("Successfully reversed adjustment for {2}. Amount:{0:C} Fees:{1:C}", iai.Amount, iai.FeeAmount.GetValueOrDefault(0M), iai.MemberAccount));
            }
            catch (X9Exception xex)
            {
                DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.CriticalError, iaid);
                if (xex.Result == ResultCode.UnknownError)
                {
                    throw new X9Exception(ResultCode.PostingError, "Error reversing item adjustment." + xex.Message);
                }
                else
                {
                    throw new X9Exception(ResultCode.PostingError, "Error reversing item adjustment." + " " + xex.Result + ". " + xex.Message + " ");
                }
            }
            catch (Exception ex)
            {
                DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.CriticalError, iaid);
                throw new X9Exception(ResultCode.PostingError, "Error reversing item adjustment." + ex.Message);
            }
            return okay;
        }

        /// <summary>
        /// Runs one queued adjustment from start to end. It reads the row and marks it InProcess,
        /// checks it, and hands ReverseMember credits to ReverseMember. Otherwise it cancels any
        /// hold, asks the service to debit the member, records Processed or TriedButNotAdjusted,
        /// posts a note, requests a letter, and finally picks a follow-on queue and writes the item
        /// and account updates. An item already processed elsewhere skips the service call but
        /// still gets the completion updates.
        /// </summary>
        public bool AdjustMember(long? adjustID, out int? lastItemCategoryID, bool assumeHealthy)
        {
            bool okay = false;
            bool itemPreviouslyProcessed = false;
            DBLogger log = new DBLogger();
            SqlOptions options = DbCommon.GetOptions(Conn);
            options.Log = log;
            string message = "";
            lastItemCategoryID = null;
            try
            {
                if (!X9ServerGlobals.AccountingService.IsOnline())
                {
                    // An offline service changes only the log text here: message2 will carry the
                    // simulator marker.
                    message = " ** SIMULATOR ** ";
                }
                if (ItemIdentifier == null)
                {
                    throw new Exception("Cannot adjust item.  Item identifier object is not set.");
                }
                if (!adjustID.HasValue)
                {
                    throw new Exception("Cannot adjust item.  Item adjustment is not set.");
                }
                List<ItemAdjustmentInfo> info = new List<ItemAdjustmentInfo>();
                // Reading the row and marking it InProcess happen in one transaction. It joins a
                // transaction the caller already opened, such as MemberAdjustItemSync's, and
                // commits it, so the caller's insert is committed here as well.
                try
                {
                    if (!Conn.InTransaction)
                    {
                        Conn.BeginTransaction(); // this could have alredy been opened up the stack
                    }
                    ItemAdjustmentCriteria criteria = new ItemAdjustmentCriteria();
                    criteria.ItemAdjustmentID = adjustID;
                    info = DbItemAdjustment.GetItemAdjustments(options, criteria);
                    // Zero rows, or more than one, leave the status alone and are committed, and
                    // then fail below with the count in the message.
                    if (info.Count == 1)
                    {
                        DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.InProcess, adjustID.Value);
                    }
                    Conn.EndTransaction(true);
                }
                catch (Exception ex)
                {
                    Conn.EndTransaction(false);
                    throw new Exception("Error getting adjustment information", ex);
                }
                if (info.Count != 1)
                {
                    throw new Exception(string.Format("Cannot adjust item. {0} records returned for id={1} and expected 1", info.Count, adjustID));
                }
                ItemAdjustmentInfo iai = info[0];
                // The category is read again from the database for this adjustment rather than
                // taken from the loaded row, and the same value is handed back through
                // lastItemCategoryID.
                iai.ItemCategoryID = DbItemAdjustment.AdjItemCategoryID(options, iai.ItemAdjustmentID.Value);
                lastItemCategoryID = iai.ItemCategoryID;
                // A status other than Waiting, or IsPosted true, marks the item as already
                // processed. The hold cancel and the service call are then skipped, but the row is
                // still set to Processed and the completion updates still run.
                if (iai.AdjStatus != EItemAdjustmentStatus.Waiting)
                {
                    itemPreviouslyProcessed = true;
                    log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, null, "Adjustment status is no longer waiting, so assuming that another process is doing the adjustment.  Item processing will continue.");
                }
                if (iai.IsPosted == true)
                {
                    itemPreviouslyProcessed = true;
                }
                if (!iai.ItemCategoryID.HasValue)
                {
                    throw new Exception("Item category not found for ItemAdjustmentID:" + adjustID.ToString());
                }
                // A null access number stores status NoAccessNumber and then throws.
                if (iai.AccessNumber == null)
                {
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.NoAccessNumber, adjustID.Value);
                    throw new Exception("Access number not found for ItemAdjustmentID:" + adjustID.ToString());
                }
                if (!iai.ItemAccountID.HasValue)
                {
                    throw new Exception("Item account id not found for ItemAdjustmentID:" + adjustID.ToString());
                }
                var bu = X9Settings.GetBusinessUnit(iai.ItemCategoryID.Value);
                if (bu == null)
                {
                    throw new Exception("Business unit not found for ItemAdjustmentID:" + adjustID.ToString());
                }
                // From here the instance points at the adjustment's item for all later calls, and
                // that item must be a return item.
                ItemIdentifier = iai.ItemIdentifier;
                if (ItemIdentifier.ItemType != EItemType.ReturnItem)
                {
                    throw new Exception("Error with item identifier for ItemAdjustmentID:" + adjustID.ToString());
                }
                // Only credits of type ReverseMember go to ReverseMember; its result is returned
                // as it is, and none of the queue, letter or note steps below run.
                if (!iai.IsDebit && iai.AdjType == EItemAdjustmentType.ReverseMember)
                {
                    return ReverseMember(iai, bu, assumeHealthy);
                }
                log.Subject = "Adjust Item";
                // Example: ' in <queue name> for $40.00 (Account:123 Fee:$5.00) ' followed by the
                // simulator marker when the service is offline; the JV description is added to it
                // later.
                string message2 = string.Format(" in {0} for {1:C} (Account:{3} Fee:{4:C}) {2}", bu.BusinessQueue.FullName, iai.Amount, message, iai.MemberAccount, iai.FeeAmount);
                string sResponse = "";
                ItemUpdateExInfo iuiEx = new ItemUpdateExInfo();
                iuiEx.Reservation = EReservation.NoRequirement;
                ItemUpdateInfo iui = new ItemUpdateInfo();
                iui.Reservation = EReservation.NoRequirement;
                // info2 is the account update written at the end. AutoComplete starts true and is
                // turned off when the item is routed to Security, Business Default or Overdrawn
                // Accounts.
                ItemAccountInfo info2 = new ItemAccountInfo();
                info2.ItemAccountID = iai.ItemAccountID;
                info2.AutoComplete = true;
                // DbItem.OkToPost returning false also counts as already processed, so no posting
                // is tried for this member account.
                if (!DbItem.OkToPost(options, iai.ItemIdentifier, iai.MemberAccount))
                {
                    itemPreviouslyProcessed = true;
                }
                // The existing hold is cancelled before posting only when ReturnStatus is Second
                // or ManualHoldFound is true. A failed cancel or an exception only logs a warning
                // and posting goes on.
                if (!itemPreviouslyProcessed && (iai.ReturnStatus == EReturnClearingStatus.Second || iai.ManualHoldFound == true))
                {
                    // move hold
                    try
                    {
                        log.ForceTechyInfo = true;
                        log.TechyInfo = string.Format("ReturnStatus:{0} ManualHoldFound:{1}", iai.ReturnStatus, iai.ManualHoldFound ?? false);
                        bool held = CancelHold(iai.MemberAccount, iai.Amount, iai.ManualHoldFound ?? false, assumeHealthy);
                        if (!X9ServerGlobals.AccountingService.IsOnline())
                        {
                            held = ContinueIfOffline;
                        }
                        if (held)
                        {
                            log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, "Successfully cancelled exisitng hold.");
                        }
                        else
                        {
                            log.LogWarningMessage(iai.ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, "Unable to remove hold. It is possible that the item did not have a hold or the hold has already expired. Adjustment processing will continue.");
                        }
                    }
                    catch (Exception ex)
                    {
                        log.ForceTechyInfo = true;
                        log.TechyInfo = log.TechyInfo + " " + ex.Message;
                        log.LogWarningMessage(iai.ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, "Error trying to remove hold. It is possible that the item did not have a hold or the hold has already expired. Adjustment processing will continue.");
                    }
                }
                if (!itemPreviouslyProcessed)
                {
                    try
                    {
                        ItemNoteParts parts = new ItemNoteParts();
                        parts.BankName = iai.BankName;
                        parts.CheckNumber = iai.CheckNum;
                        parts.ItemAmount = iai.Amount;
                        parts.DepositDate = iai.DepositDate;
                        // The reason code is kept only when it is in the configured ReturnCodes
                        // list; unknown or null codes become a space in the description.
                        ReturnCode rc = X9Settings.ReturnCodes.Find(r => r.Code == iai.ReturnReasonCode);
                        parts.ReturnReasonCode = rc == null ? ' ' : rc.Code;
                        string sJVDescription = FormatJVDescription(true, parts);
                        message2 = message2 + " JVS:" + sJVDescription;
                        // The member adjustment call. It sends the amount with the unit's GL
                        // account and cost center and the fee, or 0 when missing, with the global
                        // fee GL account and cost center. When the service is offline the result
                        // is replaced by ContinueIfOffline just below.
                        okay = X9ServerGlobals.AccountingService.AdjustMemberAccount(ItemIdentifier, iai.RRN, true, iai.MemberAccount, iai.AccessNumber, (double)iai.Amount, bu.GeneralLedgerAccount, bu.CostCenter, (double)iai.FeeAmount.GetValueOrDefault(0M), X9Settings.FeeGeneralLedger, X9Settings.FeeCostCenter, sJVDescription, ref sResponse, assumeHealthy);
                        if (!X9ServerGlobals.AccountingService.IsOnline())
                        {
                            okay = ContinueIfOffline;
                        }
                    }
                    catch (Exception ex)
                    {
                        // If the accounting service is not running, the item is flagged
                        // AdjustmentError, the row set to CriticalError and the item saved in
                        // error state before the rethrow. If it is running, the exception is
                        // rethrown as it is and the outer catch sets CriticalError.
                        okay = false;
                        if (!X9ServerGlobals.IsAccountingServiceRunning)
                        {
                            log.LogErrorMessage(ex, iai.ItemIdentifier, EAuditType.GeneralItem, iai.ItemCategoryID, "An unexpected adjustment error occurred");
                            iuiEx.RoutingStatus = ERoutingStatus.AdjustmentError;
                            Update(iuiEx);
                            DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.CriticalError, adjustID.Value);
                            SaveErrorState(adjustID, iai.ItemCategoryID);
                        }
                        throw;
                    }
                }
                if (itemPreviouslyProcessed)
                {
                    log.LogItemInformationMessage(iai.ItemIdentifier, EAuditType.Adjustment, iai.ItemCategoryID, "Item already adjusted, other processing will continue");
                }
                // The row status depends only on whether the item was already processed or the
                // service call worked, and info2.IsPosted follows the same outcome.
                if (itemPreviouslyProcessed || okay)
                {// update status
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.Processed, adjustID.Value);
                    info2.IsPosted = true;
                }
                else
                {
                    info2.IsPosted = false;
                    DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.TriedButNotAdjusted, adjustID.Value);
                }

                if (okay || itemPreviouslyProcessed)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.Adjustment, bu.ItemCategoryID, string.Format("Member adjustment {0}", message2));
                    iuiEx.RoutingStatus = ERoutingStatus.Processed;
                    // Completion work runs unless the target status is Redeposits: the posting
                    // note, the letter request, the split close status, the target item status and
                    // the current account.
                    if (iai.TargetItemStatus != EItemStatus.Redeposits)
                    {
                        // posting note - first one only
                        if (bu.ItemCategoryID == X9Settings.RoutingRules.UnmatchedItemCategoryID && !itemPreviouslyProcessed)
                        {
                            AccountNoteInfo note = new AccountNoteInfo();
                            note.ItemAccountID = iai.ItemAccountID;
                            note.AccessNumber = iai.AccessNumber;
                            note.DepositAccountNum = iai.MemberAccount;
                            note.Note = iai.PostingNote;
                            if (string.IsNullOrEmpty(iai.PostingNote))
                            {
                                try
                                {
                                    ItemNoteParts parts = new ItemNoteParts();
                                    parts.DepositDate = iai.DepositDate;
                                    parts.BankName = iai.BankName;
                                    parts.ItemStatus = EItemStatus.Completed;
                                    parts.ItemAmount = iai.Amount;
                                    parts.RRN = iai.RRN;
                                    parts.CheckAccount = iai.CheckAccountNum;
                                    parts.DepositAccount = iai.MemberAccount;
                                    parts.CheckNumber = iai.CheckNum;
                                    parts.SequenceNum = iai.SequenceNum;
                                    parts.ReturnReasonCode = iai.ReturnReasonCode.GetValueOrDefault(' '); // just leave out bad reason codes
                                    note.Note = CreatePostingNote(parts);
                                    AccountNoteUpdateInfo info3 = new AccountNoteUpdateInfo();
                                    info3.Reservation = EReservation.NoRequirement;
                                    info3.ItemAccountID = iai.ItemAccountID;
                                    info3.PostingNoteText = note.Note;
                                    UpdatePostingNote(info3);
                                }
                                catch (Exception ex)
                                {
                                    log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, bu.ItemCategoryID, "Post note was empty, but error occurred trying to recreate it.");
                                }
                            }
                            if (!PostNote(note, assumeHealthy))
                            {
                                log.LogErrorMessage(ItemIdentifier, EAuditType.Adjustment, bu.ItemCategoryID, "Item is adjusted, but the posting note failed. Please manually handle posting note (outside of DALSANO).");
                                if (X9Settings.NotifyIfPostingNoteFails)
                                {
                                    Notification.Error(ItemIdentifier, "Posting Note", log.LastMessage, false);
                                }
                            }
                        }
                        // A letter is requested for non-paper items and for paper items flagged to
                        // generate one; late returns are logged as needing none, and everything
                        // else leaves the letter fields untouched.
                        if (iai.IsPaperCapture == false || (iai.IsPaperCapture == true && iai.PaperCaptureGenLetter == true))
                        {
                            if (iai.ItemStatus == EItemStatus.LateReturns)
                            {
                                log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, bu.ItemCategoryID, "No letter is required because item is a late return");
                            }
                            else
                            {
                                info2.UpdateLetterInfo.LetterType = ELetterType.TBDLetter; // now set to letter time
                                info2.UpdateLetterInfo.LetterStatus = ELetterStatus.Waiting; // waiting to be determined
                            }
                        }
                        else
                        {
                            log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, bu.ItemCategoryID, "Paper item does not require a letter (from Paper Item Capture)");
                        }
                        info2.SplitCloseStatus = iai.TargetCloseStatus;
                        iui.ItemStatus = iai.TargetItemStatus;
                        iuiEx.CurrentAccount = iai.MemberAccount;
                    }
                }
                else
                {
                    log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, bu.ItemCategoryID, string.Format("Member was not adjusted {0}", message2));
                }
                if (okay || itemPreviouslyProcessed)
                {
                    // Follow-on routing runs only when the target status is Completed and tries
                    // Security, Business Default and Overdrawn Accounts in that order; bProceed
                    // stops at the first match. The Business Default and Overdrawn checks set
                    // category, rule and status on iui inside their Assign methods even for split
                    // items, while Security sets them here only for whole items.
                    if (iai.TargetItemStatus == EItemStatus.Completed)
                    {
                        bool bProceed = true;

                        // Security takes amounts at or above the threshold and Overdrawn Accounts
                        // takes amounts at or below it. With threshold 500, an overdrawn,
                        // non-business item of exactly 500 with a listed return code fits both,
                        // and Security wins because it is tried first.
                        if (bProceed && AssignToSecurity(iai, bu))
                        {
                            // For split items only LastSplitCategoryID is recorded and no
                            // benchmark starts; the later checks below write it only when no
                            // earlier-priority category is already stored.
                            if (IsSplit())
                            {
                                iuiEx.LastSplitCategoryID = X9Settings.RoutingRules.SecurityItemCategoryID;
                            }
                            else
                            {
                                iui.ItemCategoryID = X9Settings.RoutingRules.SecurityItemCategoryID;
                                iui.ItemStatus = EItemStatus.Research;
                                ItemBenchmarkStart(EBenchmarkType.Security);
                            }
                            lastItemCategoryID = X9Settings.RoutingRules.SecurityItemCategoryID;
                            iui.RoutingRule = ERoutingRule.AutoAdjustedSecurity;
                            info2.AutoComplete = false;
                            bProceed = false;
                        }

                        if (bProceed && AssignToBusinessDefault(iai, ref iui, ref iuiEx))
                        {
                            if (IsSplit())
                            {
                                if (iai.LastSplitCategoryID != X9Settings.RoutingRules.SecurityItemCategoryID)
                                {
                                    // security takes precedence
                                    iuiEx.LastSplitCategoryID = X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                                }
                            }
                            else
                            {
                                ItemBenchmarkStart(EBenchmarkType.BuisinessDefault);
                            }
                            lastItemCategoryID = X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                            info2.AutoComplete = false;
                            bProceed = false;
                        }

                        if (bProceed && AssignToOverdrawnAccounts(iai, ref iui, ref iuiEx))
                        {
                            if (IsSplit())
                            {
                                if (iai.LastSplitCategoryID != X9Settings.RoutingRules.SecurityItemCategoryID && iai.LastSplitCategoryID != X9Settings.RoutingRules.BusinessDefaultItemCategoryID)
                                {
                                    // security takes precedence
                                    iuiEx.LastSplitCategoryID = X9Settings.RoutingRules.OverdrawnAccountsItemCategoryID;
                                }

                            }
                            else
                            {
                                ItemBenchmarkStart(EBenchmarkType.OverdrawnAccounts);
                            }
                            lastItemCategoryID = X9Settings.RoutingRules.OverdrawnAccountsItemCategoryID;
                            info2.AutoComplete = false;
                            bProceed = false;
                        }
                    }
                }
                // The item and extended updates are written on every path that reaches here,
                // including failed posts. iui.ItemCategoryID, which routing may have changed, is
                // then copied onto the account update.
                Update(iui, iuiEx);
                info2.ItemCategoryID = iui.ItemCategoryID;
                UpdateAccount(info2); // this updates StopAccess field (used in complete queue and possibly other places)
            }
            catch (X9Exception xex)
            {
                DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.CriticalError, adjustID.Value);
                if (xex.Result == ResultCode.UnknownError)
                {
                    throw new X9Exception(ResultCode.PostingError, "Error adjusting item.  Routing status is error and will not be retried. " + xex.Message);
                }
                else
                {
                    throw new X9Exception(ResultCode.PostingError, "Error adjusting item.  Routing status is error and will not be retried. " + " " + xex.Result + ". " + xex.Message + " ");
                }
            }
            catch (Exception ex)
            {
                DbItemAdjustment.UpdateStatus(options, EItemAdjustmentStatus.CriticalError, adjustID.Value);
                throw new X9Exception(ResultCode.PostingError, "Error adjusting item.  Routing status is error and will not be retried. " + ex.Message);
            }
            return okay;
        }

        /// <summary>
        /// Adds a free-text item note stamped with UserID and ItemIdentifier. Empty text returns
        /// false without touching the database, and errors are logged and give false.
        /// </summary>
        public bool AddNote(string note)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            if (string.IsNullOrEmpty(note))
            {
                return false;
            }
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = note;
                log.ForceTechyInfo = true;
                SqlOptions options = DbCommon.GetOptions(Conn);
                ItemNoteInfo info = new ItemNoteInfo();
                if (UserID.HasValue)
                {
                    info.UserID = UserID.Value;
                }
                info.ItemIdentifier = ItemIdentifier;
                info.Note = note;
                okay = DbItemNote.Add(options, info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully added information note.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Information note not added.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable add information note");
            }
            return okay;
        }

        /// <summary>
        /// Replaces the text of an existing item note by its id through DbItemNote; empty text
        /// returns false, and its log messages speak of a posting note.
        /// </summary>
        public bool UpdateItemNote(string note, long itemNoteID)
        {
            bool okay = false;
            if (string.IsNullOrEmpty(note))
            {
                return false;
            }
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = string.Format("{0} itemNoteID:{1}", note, itemNoteID);
                log.ForceTechyInfo = true;
                SqlOptions options = DbCommon.GetOptions(Conn);
                ItemNoteInfo info = new ItemNoteInfo();
                if (UserID.HasValue)
                {
                    info.UserID = UserID.Value;
                }
                info.ItemIdentifier = ItemIdentifier;
                info.Note = note;
                info.ItemNoteID = itemNoteID;
                okay = DbItemNote.Update(options, info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated posting note.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable update posting note");
            }
            return okay;
        }

        /// <summary>
        /// A null info returns false without logging; database errors are logged and give false.
        /// </summary>
        public bool UpdateAccountLetter(AccountLetterInfo info)
        {
            if (info == null)
            {
                return false;
            }
            bool okay = false;
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = string.Format("LetterType:{0} LetterStatus:{1} ItemAccountID:{2}", info.LetterType, info.LetterStatus, info.ItemAccountID);
                log.ForceTechyInfo = true;
                okay = DbAccountLetter.Update(DbCommon.GetOptions(Conn), info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated account letter.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Account letter not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to update account letter");
            }
            return okay;
        }

        /// <summary>
        /// Has no logging or error handling, so exceptions reach the caller;
        /// DeleteNonGeneratedLetters depends on its own catch for them.
        /// </summary>
        public bool DeleteAccountLetter(long accountLetterID)
        {
            return DbAccountLetter.Delete(DbCommon.GetOptions(Conn), accountLetterID);
        }

        /// <summary>
        /// Updates a stored account note by its id with options built without Conn, unlike the
        /// AccountNoteUpdateInfo overload, which uses this item's connection.
        /// </summary>
        public bool UpdatePostingNote(string note, long accountNoteID)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            if (string.IsNullOrEmpty(note))
            {
                return false;
            }
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = string.Format("{0} accountNoteID:{1}", note, accountNoteID);
                log.ForceTechyInfo = true;
                AccountNoteUpdateInfo info = new AccountNoteUpdateInfo();
                info.AccountNoteID = accountNoteID;
                info.Note = note;
                okay = DbAccountNote.Update(DbCommon.GetOptions(), info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated posting note.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to update posting note");
            }
            return okay;
        }

        public bool ReSubmitPhase1Letter()
        {
            return DbAccountLetter.ReSubmitPhase1Letter(DbCommon.GetOptions(Conn), ItemIdentifier);
        }

        /// <summary>
        /// Each note becomes its short date, a space and its text. Every note must have
        /// LastUpdated, since .Value is read without a check.
        /// </summary>
        public List<string> GetInformationNotes()
        {
            List<ItemNoteInfo> infos = DbItemNote.Get(DbCommon.GetOptions(Conn), ItemIdentifier);
            List<string> list = new List<string>();
            foreach (ItemNoteInfo info in infos)
            {
                list.Add(string.Format("{0} {1}", info.LastUpdated.Value.ToShortDateString(), info.Note));
            }
            return list;
        }

        /// <summary>
        /// Static pass-through to DbItem.UpdateRoutingStatuses for one file, with options for the
        /// given connection; no item instance is involved.
        /// </summary>
        public static int UpdateRoutingStatuses(ConnectionInfo conn, long fileID, ERoutingStatus fromRoutingStatus, ERoutingStatus toRoutingStatus, EMatchType matchType, bool equalMatchType)
        {
            return DbItem.UpdateRoutingStatuses(DbCommon.GetOptions(conn), fileID, fromRoutingStatus, toRoutingStatus, matchType, equalMatchType);
        }

        /// <summary>
        /// Throws when there is no identifier; otherwise it removes the item's account records
        /// through DbItemAccount and returns its result.
        /// </summary>
        public bool DeleteAccount()
        {
            if (ItemIdentifier == null)
            {
                throw new Exception("Item identifier not set");
            }
            return DbItemAccount.DeleteAccount(DbCommon.GetOptions(Conn), ItemIdentifier);
        }

        /// <summary>
        /// Looks up the item account id for this account and type first; when none is found it
        /// returns false without deleting anything.
        /// </summary>
        public bool DeleteAccount(string account, string accountType)
        {
            if (ItemIdentifier == null)
            {
                throw new Exception("Item identifier not set");
            }
            SqlOptions options = DbCommon.GetOptions(Conn);
            long? iaid = DbItemAccount.GetItemAccountID(options, ItemIdentifier, account, accountType);
            if (!iaid.HasValue)
            {
                return false;
            }
            return DbItemAccount.DeleteAccount(options, ItemIdentifier, iaid.Value);
        }

        /// <summary>
        /// Returns null without writing when account is empty; otherwise it inserts an account row
        /// with the given debit amount and returns the id from DbItemAccount.
        /// </summary>
        public long? AddAccount(string account, string accountType, string accountSubType, decimal debitAmount)
        {
            if (string.IsNullOrEmpty(account))
            {
                return null;
            }
            SqlOptions options = DbCommon.GetOptions(Conn);
            ItemAccountInfo info = new ItemAccountInfo();
            if (UserID.HasValue)
            {
                info.UserID = UserID.Value;
            }
            info.ItemIdentifier = ItemIdentifier;
            info.AccountNum = account;
            info.AccountType = accountType;
            info.AccountSubType = accountSubType;
            info.DebitAmount = debitAmount;
            return DbItemAccount.AddAccount(options, info);
        }

        public List<ItemAccountInfo> GetAccounts(List<EItemDetailField> fields)
        {
            return DbItemAccount.Get(DbCommon.GetOptions(Conn), ItemIdentifier, fields);
        }

        /// <summary>
        /// Both guards throw before the try, so they reach the caller; database failures after them
        /// are logged and give false.
        /// </summary>
        public bool UpdateAccount(string account, string accountType, string accountSubType, decimal debitAmount)
        {
            if (string.IsNullOrEmpty(account))
            {
                throw new Exception("Account not defined for UpdateAccount");
            }
            if (!ItemIdentifier.ID.HasValue)
            {
                throw new Exception("ID not set for UpdateAccount");
            }
            bool okay = false;
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = string.Format("Account:{0} AccountType:{1} AccountSubType:{2} DebitAmount:{3}", account, accountType, accountSubType, debitAmount);
                log.ForceTechyInfo = true;
                ItemAccountInfo info = new ItemAccountInfo();
                if (UserID.HasValue)
                {
                    info.UserID = UserID.Value;
                }
                info.ItemIdentifier = ItemIdentifier;
                info.AccountNum = account;
                info.AccountType = accountType;
                info.AccountSubType = accountSubType;
                info.DebitAmount = debitAmount;
                okay = DbItemAccount.Update(DbCommon.GetOptions(Conn), info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated account.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Account not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to update account");
            }
            return okay;
        }

        /// <summary>
        /// Account writer used by the redeposit, reverse, adjust and close-status paths. It stamps
        /// UserID when set, and always this ItemIdentifier, onto the caller's info and then
        /// updates. Failures are logged and return false, so callers that ignore the result carry
        /// on.
        /// </summary>
        public bool UpdateAccount(ItemAccountInfo info)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = string.Format("Account:{0} AccountType:{1} AccountSubType:{2} DebitAmount:{3} ItemAccountID:{4} ", info.AccountNum, info.AccountType, info.AccountSubType, info.Amount, info.ItemAccountID);
                log.ForceTechyInfo = true;
                if (UserID.HasValue)
                {
                    info.UserID = UserID.Value;
                }
                info.ItemIdentifier = ItemIdentifier;
                okay = DbItemAccount.Update(DbCommon.GetOptions(Conn), info);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated account.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Account not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to update account");
            }
            return okay;
        }

        /// <summary>
        /// Sends the note to the service's MemoPostFYI, counting an offline service as posted, then
        /// records Posted or ErrorPosting on the account note row whatever the outcome. An empty
        /// note throws inside the first try, so it is stored as ErrorPosting and raises a
        /// posting-note error notification. Returns the post result; failures while recording the
        /// status are only logged.
        /// </summary>
        public bool PostNote(AccountNoteInfo note, bool assumeHealthy)
        {
            DBLogger log = new DBLogger();
            bool posted = false;
            try
            {
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("DepositAccountNum:{0} AccessNumber:{1} Note:{2}", note.DepositAccountNum, note.AccessNumber, note.Note);
                if (string.IsNullOrEmpty(note.Note))
                {
                    throw new Exception("Note is not set");
                }
                posted = X9ServerGlobals.AccountingService.MemoPostFYI(ItemIdentifier, note.DepositAccountNum, note.AccessNumber, note.Note, assumeHealthy);
                if (!X9ServerGlobals.AccountingService.IsOnline())
                {
                    if (ContinueIfOffline)
                    {
                        posted = true;
                    }
                }
            }
            catch (Exception ex)
            {
                posted = false;
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, msg: "Error with MemoPostFYI");
            }
            try
            {
                SqlOptions options = DbCommon.GetOptions(Conn);
                AccountNoteUpdateInfo uNote = new AccountNoteUpdateInfo();
                uNote.ItemAccountID = note.ItemAccountID;
                uNote.AccountNoteID = note.AccountNoteID;
                uNote.Note = note.Note;
                if (posted)
                {
                    uNote.PostingNoteStatus = EPostingNoteStatus.Posted;
                    DbAccountNote.Update(options, uNote);
                    // note.AccountNoteID is copied back from uNote after the update, so any id
                    // that DbAccountNote.Update stores on uNote reaches the caller.
                    note.AccountNoteID = uNote.AccountNoteID;
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully posted note");
                }
                else
                {
                    uNote.PostingNoteStatus = EPostingNoteStatus.ErrorPosting;
                    DbAccountNote.Update(options, uNote);
                    note.AccountNoteID = uNote.AccountNoteID;
                    Notification.PostingNoteError(ItemIdentifier, note.Note);
                    log.LogErrorMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Error posting note");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, msg: "Error updating posting note status");
            }
            return posted;
        }

        public bool UpdatePostingNote(AccountNoteUpdateInfo uNote)
        {
            bool okay = false;
            DBLogger log = new DBLogger();
            try
            {
                log.Item = ItemIdentifier;
                log.TechyInfo = uNote.Note;
                log.ForceTechyInfo = true;
                okay = DbAccountNote.Update(DbCommon.GetOptions(Conn), uNote);
                if (okay)
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully updated posting note.");
                }
                else
                {
                    log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to update posting note");
            }
            return okay;
        }

        /// <summary>
        /// Resets one item account's SplitCloseStatus to NotClosed through UpdateAccount, which
        /// stamps this item's identifier and user.
        /// </summary>
        public void UndoClosedStatus(long? itemAccountID)
        {
            DBLogger log = new DBLogger();
            try
            {
                ItemAccountInfo info = new ItemAccountInfo();
                info.SplitCloseStatus = ECloseStatus.NotClosed;
                info.ItemAccountID = itemAccountID;
                UpdateAccount(info);
                log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: "Successfully cancelled closed status.");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to undo closed status");
            }
        }

        /// <summary>
        /// Keeps the note within 140 characters. It tries the full format, then the compact one,
        /// then cuts the text to its first 140 characters. Example: if the full text is 152
        /// characters and the compact one 143, the compact one is cut to 140. Errors are logged and
        /// return whatever text was built, which may be empty.
        /// </summary>
        public string CreatePostingNote(ItemNoteParts inp)
        {
            string note = "";
            DBLogger log = new DBLogger();
            try
            {
                log.Subject = "Posting Note " + ItemIdentifier.IDAsNeg1.ToString();
                note = FormatPostingNote(false, inp);
                if (note.Length > 140)
                {
                    note = FormatPostingNote(true, inp);
                }
                if (note.Length > 140)
                {
                    // post note may be truncated here
                    note = note.Left(140);
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            return note;
        }

        /// <summary>
        /// Static, and it changes inp: empty check account, deposit account, check number, sequence
        /// and bank name fields become NA on the caller's object. Redeposits get a sentence with
        /// check number, amount, today's date and RRN; every other status gets the comma-separated
        /// incoming format.
        /// </summary>
        static private string FormatPostingNote(bool bConserveSpace, ItemNoteParts inp)
        {
            string s_NA = "NA";
            if (string.IsNullOrEmpty(inp.CheckAccount))
            {
                inp.CheckAccount = s_NA;
            }
            if (string.IsNullOrEmpty(inp.DepositAccount))
            {
                inp.DepositAccount = s_NA;
            }
            if (string.IsNullOrEmpty(inp.CheckNumber))
            {
                inp.CheckNumber = s_NA;
            }
            if (string.IsNullOrEmpty(inp.SequenceNum))
            {
                inp.SequenceNum = s_NA;
            }
            if (string.IsNullOrEmpty(inp.BankName))
            {
                inp.BankName = s_NA;
            }
            StringBuilder sb = new StringBuilder();
            if (inp.ItemStatus == EItemStatus.Redeposits)
            {
                sb.AppendFormat("Re-deposited check number {0}", inp.CheckNumber);
                sb.AppendFormat(" in the amount of {0:C}", inp.ItemAmount);
                sb.AppendFormat(" on {0}.", DateTime.Now.ToShortDateString());
                sb.AppendFormat(" <{0}>. Hold placed for 5 business days.", inp.RRN);
            }
            else // incoming formatting
            {
                sb.AppendFormat("DbtAcct:{0}, ", inp.DepositAccount);
                sb.AppendFormat("AcctPd:{0}, ", inp.CheckAccount);
                // Compact mode cuts the bank name to 10 characters and the check number to 5.
                // Example: bank 'ABCDEFGHIJKL' and check '1234567' give 'RtnFrm:ABCDEFGHIJ,
                // CHK#12345, '.
                if (bConserveSpace && inp.BankName.Length > 10)
                {
                    sb.AppendFormat("RtnFrm:{0}, ", inp.BankName.Left(10));
                }
                else
                {
                    sb.AppendFormat("RtnFrm:{0}, ", inp.BankName);
                }
                if (bConserveSpace && inp.CheckNumber.Length > 5)
                {
                    sb.AppendFormat("CHK#{0}, ", inp.CheckNumber.Left(5));
                }
                else
                {
                    sb.AppendFormat("CHK#{0}, ", inp.CheckNumber);
                }
                sb.AppendFormat("SEQ:{0} ", inp.RRN);
                sb.AppendFormat("{0:C}, ", inp.ItemAmount);
                sb.AppendFormat("{0}, ", inp.DepositDateText); // non-deposit files no longer contain deposit date - use this date if it was important to show
                sb.AppendFormat("RR:{0}", inp.ReturnReasonShortText); // non-deposit files no longer contain rrc - use this is it was important to show
            }
            return sb.ToString();
        }

        /// <summary>
        /// Builds the short description passed to AdjustMemberAccount: bank name, CK plus check
        /// number, amount, the deposit date when present, then the reason text, separated by
        /// spaces. Empty fields become empty strings rather than NA. In compact mode bank name and
        /// reason text are cut to 14 characters and the check number to 7. Example: bank
        /// 'ABCDEFGHIJKLMNOP', check '12345678', amount 40 start 'ABCDEFGHIJKLMN CK1234567 $40.00
        /// '. On an error 'Incomplete' is appended to the text built so far.
        /// </summary>
        public string FormatJVDescription(bool bConserveSpace, ItemNoteParts inp)
        {
            DBLogger log = new DBLogger();
            string s_NA = "";
            StringBuilder sb = new StringBuilder();
            try
            {
                if (string.IsNullOrEmpty(inp.CheckAccount))
                {
                    inp.CheckAccount = s_NA;
                }
                if (string.IsNullOrEmpty(inp.DepositAccount))
                {
                    inp.DepositAccount = s_NA;
                }
                if (string.IsNullOrEmpty(inp.CheckNumber))
                {
                    inp.CheckNumber = s_NA;
                }
                if (string.IsNullOrEmpty(inp.BankName))
                {
                    inp.BankName = s_NA;
                }
                if (bConserveSpace && inp.BankName.Length > 14)
                {
                    sb.AppendFormat("{0} ", inp.BankName.Left(14));
                }
                else
                {
                    sb.AppendFormat("{0} ", inp.BankName);
                }
                if (bConserveSpace && inp.CheckNumber.Length > 7)
                {
                    sb.AppendFormat("CK{0} ", inp.CheckNumber.Left(7));
                }
                else
                {
                    sb.AppendFormat("CK{0} ", inp.CheckNumber);
                }
                sb.AppendFormat("{0:C} ", inp.ItemAmount);
                if (!inp.DepositDate.IsEmpty())
                {
                    sb.AppendFormat("{0} ", inp.DepositDate.Value.ToString("MM/dd/yy"));
                }
                if (bConserveSpace && inp.ReturnReasonShortText.Length > 14)
                {
                    sb.AppendFormat("{0}", inp.ReturnReasonShortText.Left(14));
                }
                else
                {
                    sb.AppendFormat("{0}", inp.ReturnReasonShortText);
                }
            }
            catch (Exception ex)
            {
                sb.Append("Incomplete");
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.GeneralItem, msg: "Unable to format JVS Description");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Errors are logged and read as not split, which sends AdjustMember's routing down the
        /// whole-item branch.
        /// </summary>
        public bool IsSplit()
        {
            bool split = false;
            DBLogger log = new DBLogger();
            try
            {
                split = DbItem.IsSplit(DbCommon.GetOptions(X9Settings.ConnectionString), ItemIdentifier);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            return split;
        }

        /// <summary>
        /// Turns a return reference into a return item id and stores it on the existing identifier,
        /// storing null when none is found; returns whether one was found. ItemIdentifier must
        /// already be non-null.
        /// </summary>
        public bool SetItemIndentifier(long returnRef)
        {
            long? retItemID = DbItem.GetReturnItemID(DbCommon.GetOptions(Conn), returnRef);
            ItemIdentifier.ReturnItemID = retItemID;
            return retItemID.HasValue;
        }

        /// <summary>
        /// Sets status Completed through Update. No CloseStatus is set, so this call does not end
        /// benchmarks; errors are logged and return false.
        /// </summary>
        public bool ForceClose()
        {
            bool forceClosed = false;
            DBLogger log = new DBLogger();
            try
            {
                ItemUpdateInfo uiInfo = new ItemUpdateInfo();
                uiInfo.Reservation = EReservation.NoRequirement;
                uiInfo.ItemStatus = EItemStatus.Completed;

                Update(uiInfo);
                forceClosed = true;
                log.LogInformationMessage(ItemIdentifier, EAuditType.ManualClose, msg: "Forced item to Completed queue as Exception Complete");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, ItemIdentifier, EAuditType.ManualClose, msg: "Unable to force item to the Completed queue as Exception Complete");
            }
            return forceClosed;
        }

        /// <summary>
        /// Errors are logged and read as not processing.
        /// </summary>
        public bool IsProcessing()
        {
            bool isProcessing = false;
            DBLogger log = new DBLogger();
            try
            {
                isProcessing = DbItem.IsProcessing(DbCommon.GetOptions(), ItemIdentifier);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            return isProcessing;
        }

        public void ItemBenchmarkStart(EBenchmarkType benchType)
        {
            ItemBenchmarkStart(ItemIdentifier, benchType);
        }

        /// <summary>
        /// Starting one benchmark type ends every other type for the item, and moving to UnMatched
        /// or Research also clears the Automatic timer. Failures are only logged, and a failure in
        /// Start skips the ending and clearing steps.
        /// </summary>
        public static void ItemBenchmarkStart(ItemIdentifier iid, EBenchmarkType benchType)
        {
            DBLogger log = new DBLogger();
            try
            {
                DbItemBenchmark.Start(DbCommon.GetOptions(), iid, benchType);
                log.LogItemInformationMessage(iid, EAuditType.GeneralItem, msg: "Benchmarking " + benchType.ToString());
                foreach (EBenchmarkType type in Enum.GetValues(typeof(EBenchmarkType)))
                {
                    if (type != benchType)
                    {
                        ItemBenchmarkEnd(iid, type);
                    }
                }
                // items going to the unmatched or research queues clear the automatic time
                if (benchType == EBenchmarkType.UnMatched || benchType == EBenchmarkType.Research)
                {
                   ItemBenchmarkClear(iid, EBenchmarkType.Automatic);
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        public void ItemBenchmarkEnd(EBenchmarkType benchType)
        {
            ItemBenchmarkEnd(ItemIdentifier, benchType);
        }

        /// <summary>
        /// Ends every benchmark type, including ones that are not running. Each end has its own
        /// try, so one failure does not stop the rest.
        /// </summary>
        public void ItemBenchmarkEndALL()
        {
            foreach (EBenchmarkType type in Enum.GetValues(typeof(EBenchmarkType)))
            {
                ItemBenchmarkEnd(type);
            }
        }

        public static void ItemBenchmarkEnd(ItemIdentifier iid, EBenchmarkType benchType)
        {
            DBLogger log = new DBLogger();
            try
            {
                DbItemBenchmark.End(DbCommon.GetOptions(), iid, benchType);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        public void ItemBenchmarkClear(EBenchmarkType benchType)
        {
            ItemBenchmarkClear(ItemIdentifier, benchType);
        }

        public static void ItemBenchmarkClear(ItemIdentifier iid, EBenchmarkType benchType)
        {
            DBLogger log = new DBLogger();
            try
            {
                DbItemBenchmark.Clear(DbCommon.GetOptions(), iid, benchType);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// Adds up per-account deletions. The combined log entry is written only when more than one
        /// letter was deleted across more than one account; for example, two accounts with one
        /// unfinished letter each give 2 and are logged.
        /// </summary>
        public int DeleteNonGeneratedLetters(ItemDetail detail)
        {
            DBLogger log = new DBLogger();
            int nDeleted = 0;
            try
            {
                if (detail == null)
                {
                    return 0;
                }
                foreach (ItemAccountInfo info in detail.ItemAccounts)
                {
                    nDeleted += DeleteNonGeneratedLetters(info);
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            if (nDeleted > 1 && detail.NumAccounts > 1) // if we only have 1 we don't what to show this in the log
            {
                log.LogItemInformationMessage(detail.ItemIdentifier, EAuditType.GeneralItem, detail.ItemCategoryID, string.Format("Deleted {0} letters", nDeleted));
            }
            return nDeleted;
        }

        /// <summary>
        /// Deletes every letter whose status is not Complete; a missing AccountLetterID is passed
        /// as -1. The count is of delete calls made, not of rows confirmed deleted, and each
        /// account's count is logged.
        /// </summary>
        public int DeleteNonGeneratedLetters(ItemAccountInfo info)
        {
            DBLogger log = new DBLogger();
            int nDeleted = 0;
            try
            {
                if (info == null)
                {
                    return 0;
                }
                foreach (AccountLetterInfo letter in info.Letters)
                {
                    if (letter.LetterStatus != ELetterStatus.Complete)
                    {
                        DeleteAccountLetter(letter.AccountLetterID ?? -1);
                        nDeleted++;
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            log.LogItemInformationMessage(ItemIdentifier, EAuditType.GeneralItem, msg: string.Format("Deleted {0} letters for account {1}", nDeleted, info.AccountNum));
            return nDeleted;
        }

        /// <summary>
        /// Marks the item as Processed for the given user through the extended update; errors are
        /// only logged.
        /// </summary>
        public void Processed(int userid)
        {
            DBLogger log = new DBLogger();
            try
            {
                ItemUpdateExInfo info = new ItemUpdateExInfo();
                info.UserID = userid;
                info.Reservation = EReservation.NoRequirement;
                info.Processed = true;
                // at the moment only statistics will be impacted by this
                Update(info);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to tag item as processed");
            }
        }

        /// <summary>
        /// Same as Processed but sets ManuallyProcessed; errors are only logged.
        /// </summary>
        public void ManuallyProcessed(int userid)
        {
            DBLogger log = new DBLogger();
            try
            {
                ItemUpdateExInfo info = new ItemUpdateExInfo();
                info.UserID = userid;
                info.Reservation = EReservation.NoRequirement;
                info.ManuallyProcessed = true;
                // at the moment only statistics will be impacted by this
                Update(info);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to tag item as manually processed");
            }
        }

        /// <summary>
        /// Errors are logged and return null, the same as an item with no last split category.
        /// </summary>
        public int? GetLastSplitCategoryID()
        {
            DBLogger log = new DBLogger();
            int? lastSplitItemCategoryID = null;
            try
            {
                lastSplitItemCategoryID = DbItem.GetLastSplitCategoryID(DbCommon.GetOptions(), ItemIdentifier);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to tag item as manually processed");
            }
            return lastSplitItemCategoryID;
        }

        /// <summary>
        /// Logs a one-line summary made of the account count, return item id, msg and account
        /// numbers, with a field-by-field dump of each account as technical info. Example: accounts
        /// 111 and 222 with msg 'Split' give '2 Accounts for Return Item &lt;id&gt;. Split 111 222
        /// '. The techy text passed in survives only on the error path; on success it is replaced
        /// by the dump.
        /// </summary>
        public void LogSplitAccountInfo(string subject, string msg, string techy)
        {
            DBLogger log = new DBLogger();
            log.Subject = subject;
            log.ForceTechyInfo = true;
            log.TechyInfo = techy;
            try
            {
                if (ItemIdentifier == null)
                {
                    throw new Exception("Item Identifier not set");
                }
                List<ItemAccountInfo> accounts = DbItemAccount.Get(DbCommon.GetOptions(), ItemIdentifier, null);
                // original
                StringBuilder original = new StringBuilder();
                original.AppendFormat("{0} Accounts for Return Item {1}. {2} ", accounts.Count, ItemIdentifier.ReturnItemIDAsNeg1, msg);
                // expanded in techyinfo
                StringBuilder expanded = new StringBuilder();
                foreach (ItemAccountInfo account in accounts)
                {
                    original.AppendFormat("{0} ", account.AccountNum);
                    expanded.AppendFormat("**Account {0} (", account.AccountNum);
                    expanded.AppendFormat("AutoComplete:{0} ", account.AutoComplete);
                    expanded.AppendFormat("ItemAccountID:{0} ", account.ItemAccountID);
                    expanded.AppendFormat("UserID:{0} ", account.UserID);
                    expanded.AppendFormat("ItemCategoryID:{0} ", account.ItemCategoryID);
                    expanded.AppendFormat("DebitAmount:{0} ", account.DebitAmount);
                    expanded.AppendFormat("CreditAmount:{0} ", account.CreditAmount);
                    expanded.AppendFormat("SplitCloseStatus:{0} ", account.SplitCloseStatus);
                    expanded.AppendFormat("TargetCloseStatus:{0} ", account.TargetCloseStatus);
                    expanded.AppendFormat("ChargedOffStatus:{0} ", account.ChargedOffStatus);
                    expanded.AppendFormat("AccountType:{0} ", account.AccountType);
                    expanded.AppendFormat("AccessNumber:{0} ", account.AccessNumber);
                    expanded.AppendFormat("AvailableBalance:{0} ", account.AvailableBalance);
                    expanded.AppendFormat("ClosingBalance:{0} ", account.ClosingBalance);
                    expanded.AppendFormat("ProductCode:{0} ", account.ProductCode);
                    expanded.AppendFormat("IsCreditOnly:{0} ", account.IsCreditOnly);
                    expanded.AppendFormat("LastUpdated:{0} ", account.LastUpdated);
                    expanded.AppendFormat("DepositAmount:{0} ", account.DepositAmount);
                    expanded.AppendFormat("ManualHoldFound:{0}", account.ManualHoldFound);
                    expanded.Append(")   ");
                }
                log.TechyInfo = expanded.ToString();
                log.ForceTechyInfo = true;
                log.LogItemInformationMessage(ItemIdentifier, EAuditType.Adjustment, msg: original.ToString());
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to log split accounts. " + msg);
            }
        }
    }
}
