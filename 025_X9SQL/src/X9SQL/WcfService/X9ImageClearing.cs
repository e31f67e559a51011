/*
 * Serves a review client for returned items over WCF. It cuts check images out of stored files,
 * applies manual review actions to items, edits an item's deposit accounts, closes accounts,
 * captures paper items, and reports or reloads system state. DoActionItem loads item detail, fills
 * ItemUpdateInfo, ItemUpdateExInfo and ItemAdjustmentInfo, then hands them to ChangeSubQueue,
 * Reassign or CloseItemAccounts. These call UndoRedepositIfNeeded, ReverseAdjustmentIfNeeded or
 * CancelLetterIfNeeded, and RedoPostingNotesIfNeeded, before the final item.Update. One ClrResult
 * is passed through these helpers, and each may overwrite its code and message, so the last writer
 * decides what the client sees. Public methods catch exceptions and return an Error result or a
 * null image. Settings come from the static X9Settings and X9ServerGlobals, and the class itself
 * keeps only a static extension-to-ImageFormat table.
 */
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Images;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using static DALSANO_SOA_Class.AccountingServices;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Text;
using X9SQL.Service;

namespace X9SQL.WcfService
{
    /// <summary>
    /// WCF creates a new instance for every call (PerCall) and lets calls run concurrently
    /// (Multiple), so instance fields would not outlive a call. The class keeps none, and its only
    /// shared data is the static table below. AddressFilterMode.Any lets a message be dispatched
    /// whatever address it was sent to.
    /// </summary>
    [ServiceBehavior(AddressFilterMode = AddressFilterMode.Any, InstanceContextMode = InstanceContextMode.PerCall, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class X9ImageClearing : IX9ImageClearing
    {
        /// <summary>
        /// Maps a lower-case extension, as passed in Get's format argument, to a System.Drawing
        /// image format. The static constructor fills it once, and afterwards it is only read.
        /// </summary>
        private static Dictionary<string, ImageFormat> s_imageFormats;

        /// <summary>
        /// Runs once before the type is first used, so the table is complete before any concurrent
        /// Get reads it.
        /// </summary>
        static X9ImageClearing()
        {
            // Keys use the default case-sensitive comparer. "png" finds Png, while "PNG" or "jpeg"
            // is not found, so Get falls back to Png.
            s_imageFormats = new Dictionary<string, ImageFormat>() { {"png", ImageFormat.Png }, { "tif", ImageFormat.Tiff }, { "gif", ImageFormat.Gif }, { "jpg", ImageFormat.Jpeg } };
        }

        /// <summary>
        /// Returns the cb bytes of one image that starts at offset inside a larger file, after
        /// WorkImage.GetModifiedImage has re-encoded and modified them. The image's X and Y values
        /// come back in imageX and imageY. Any exception is logged and yields null instead of a
        /// fault to the client.
        /// </summary>
        public byte[] Get(out float imageX, out float imageY, string filename, string format, long offset, int cb, string mods, int w, int h, DateTime busDate)
        {
            MelsaRia.X9SQL.DBLogger log = new MelsaRia.X9SQL.DBLogger();
            // The out values are set before the try, so they hold 0 when anything throws before
            // GetModifiedImage assigns them.
            imageX = 0;
            imageY = 0;
            try
            {
                log.Subject = "Image Service";
                log.DBConnection = X9Settings.ConnectionString;

                // Started before the path is resolved, so the logged duration covers the path
                // lookup, the read and the image modification.
                MelsaRia.Tools.Benchmark bm = new MelsaRia.Tools.Benchmark();
                // A null or blank filename throws at once and ends in the catch as a logged error
                // and a null return.
                if (string.IsNullOrWhiteSpace(filename))
                {
                    throw new Exception("Filename is null");
                }
                string fname = filename;
                // With offset 0 the path is resolved through X9Archive for busDate; any other
                // offset opens filename exactly as given. Example: offset 0 with "a.img" opens
                // archive.ImagePath("a.img"), while offset 4096 opens "a.img" itself.
                if (offset == 0)
                {
                    X9Archive archive = new X9Archive();
                    archive.BusinessDate = busDate;
                    fname = archive.ImagePath(filename);
                }
                ImageFormat imageFormat;
                // An unknown format falls back to PNG. A null format makes Dictionary.TryGetValue
                // throw ArgumentNullException, which the catch turns into a null return.
                if (!s_imageFormats.TryGetValue(format, out imageFormat))
                {
                    imageFormat = ImageFormat.Png;
                }

                // Set on the logger before the file is opened, so it is in place when the catch
                // logs an error through the same logger object.
                log.TechyInfo = string.Format("Extract image (offest:{0} len:{1}) from {2}", offset, cb, filename);
                log.ForceTechyInfo = true;
                // The file is opened read-only and shared for reading, so other readers can have
                // it open at the same time. The using block closes it on every path, including the
                // return inside it.
                using (System.IO.FileStream fs = new FileStream(fname, FileMode.Open, FileAccess.Read, FileShare.Read, 8, FileOptions.SequentialScan))
                {
                    // Seeks straight to the image. A negative offset or a negative cb throws here
                    // or at the allocation and ends in the catch.
                    fs.Position = offset;
                    byte[] b = new byte[cb];
                    int bytesRead = fs.Read(b, 0, cb);

                    // mods, w and h are passed through unchanged. The output encoding is the
                    // format chosen by the lookup above.
                    byte[] ret = WorkImage.GetModifiedImage(b, imageFormat, mods, w, h, out imageX, out imageY);
                    // The duration and the success entry are written only when SQL tracing is on,
                    // so a successful call otherwise logs nothing.
                    if (X9Settings.TraceSQL)
                    {
                        log.Benchmark = bm.Duration;
                        log.LogTechyMessage(string.Format("Extracted image (offest:{0} len:{1}) from {2}", offset, cb, filename));
                    }

                    return ret;
                }
            }
            catch (Exception ex)
            {
                // Callers see no exception, only the null return below.
                log.LogErrorMessage(ex);
            }
            return null;
        }

        /// <summary>
        /// Applies one manual review action, chosen by ActionID, to the item named by iid and
        /// reports the outcome in a ClrResult. Shared checks run first: maintenance, accounting
        /// service, item detail and account balance. Update records are then filled from info, and
        /// a switch on the action performs the queue, status, account or letter change.
        /// CloseStatusID is read only by Close. Any exception ends as ClrReturnCode.Error, keeping
        /// whatever message the last step set.
        /// </summary>
        public ClrResult DoActionItem(int? ActionID, int? CloseStatusID, ClrUser user, ClrItemIdentifier iid, ClrUpdateInfo info)
        {
            ClrResult ret = new ClrResult();
            // The logger is tagged with the acting user. Its TechyInfo later carries a snapshot of
            // the item before the update.
            MelsaRia.X9SQL.DBLogger log = new MelsaRia.X9SQL.DBLogger("Manual Action", user.UserID);
            try
            {
                // connInfo is built from the same connection string as the item below.
                ConnectionInfo connInfo = new ConnectionInfo(X9Settings.ConnectionString);

                // Skip, PrintLetter and Save work without item detail; every other action loads
                // it, and so does a null ActionID, because null compares unequal to each value.
                // needsAccounting also requires the deposit-routing setting and excludes Skip,
                // Save and PrintIRD. Example: Save gives needsDetail false and needsAccounting
                // false, while PrintLetter with the setting on gives needsDetail false but
                // needsAccounting true.
                bool needsDetail = ActionID != (int)EReviewAction.Skip && ActionID != (int)EReviewAction.PrintLetter && ActionID != (int)EReviewAction.Save;
                bool needsAccounting = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && ActionID != (int)EReviewAction.Skip && ActionID != (int)EReviewAction.Save && ActionID != (int)EReviewAction.PrintIRD;

                // True only when detail is loaded and the deposit-routing setting is on. It gates
                // the split-account and posting-note steps below.
                bool routesDeposits = needsDetail && X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;

                // The completed-action text serves as the success message in several cases and as
                // completedMsg for ChangeSubQueue and Reassign. It stays empty when ActionID is
                // null.
                string actionString = "";
                if (ActionID != null && ActionID.HasValue)
                {
                    actionString = X9Settings.AllReviewActions.GetText(ActionID.Value);
                    actionString = X9Settings.AllReviewActions.GetCompletedText(ActionID.Value);
                }


                // Checked before anything touches the item, so no update starts during
                // maintenance. The client gets DatabaseIsDown and can retry.
                if (X9Maintain.IsDoingMaintenance())
                {
                    ret.Message = "The system is doing maintenance.  Please try again in a few minutes.";
                    ret.ReturnCode = ClrReturnCode.DatabaseIsDown;
                    return ret;
                }

                // Actions that post to accounts need the external accounting service. A missing
                // configuration throws and is reported as Error by the catch. A service that is
                // not running returns AccountSystemIsDown, and a null service instance throws.
                if (needsAccounting)
                {
                    if (string.IsNullOrEmpty(X9ServerGlobals.AccountingServiceConfig))
                    {
                        throw new Exception("AccountingServiceConfig not set");
                    }
                    if (!X9ServerGlobals.IsAccountingServiceRunning)
                    {
                        ret.Message = "SOA is not healthy.  Please try again later.";
                        ret.ReturnCode = ClrReturnCode.AccountSystemIsDown;
                        return ret;
                    }
                    if (X9ServerGlobals.AccountingService == null)
                    {
                        throw new Exception("Accounting services not available");
                    }
                }

                // The item is addressed by all three ids from the client. UserID is set so that
                // later updates are attributed to the acting user.
                X9Item item = new X9Item(X9Settings.ConnectionString, new ItemIdentifier(iid.ForwardItemID, iid.ReturnItemID, iid.CreditItemID));
                item.UserID = user.UserID;
                ItemDetail detail = null;
                if (needsDetail)
                {
                    // The loaded detail drives every later check and is the before-state that is
                    // logged, so an unknown item stops here with Error.
                    detail = item.GetDetail(null);
                    if (detail == null)
                    {
                        ret.ReturnCode = ClrReturnCode.Error;
                        ret.Message = "Item detail not found";
                        return ret;
                    }
                    log.TechyInfo = "Item Info Before Update: " + detail.ItemContext;
                }
                // Forced on for every action, including those that load no detail and so have no
                // before-state in TechyInfo.
                log.ForceTechyInfo = true;

                // A matched item whose split accounts do not add up to the item amount can only be
                // rematched. Every other action is refused until the accounts balance. Skip never
                // reaches this check because it loads no detail.
                if (needsDetail && routesDeposits && !detail.SplitAccountsAreBalanced() && !string.IsNullOrEmpty(detail.MatchAccountNumber))
                {
                    if (ActionID != (int)EReviewAction.Skip && ActionID != (int)EReviewAction.Rematch)
                    {
                        ret.ReturnCode = ClrReturnCode.Error;
                        ret.Message = string.Format("The account list does not balance with the item amount {0:C}.  Please resolve the balance difference using Edit Acounts or Edit Accounts.", detail.ItemAmount);
                        return ret;
                    }
                }

                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && needsDetail && string.IsNullOrEmpty(detail.MatchAccountNumber))
                {
                    if (ActionID != (int)EReviewAction.Skip)
                    {
                        ret.ReturnCode = ClrReturnCode.Error;
                        ret.Message = "Item is unmatched.";
                    }
                }

                // The MICR-style fields are copied from info exactly as sent. IsMicrChanged later
                // treats any non-blank one as a change.
                ItemUpdateInfo iuiTo = new ItemUpdateInfo();
                iuiTo.UserID = user.UserID;
                iuiTo.AuxOnUs = info.AuxOnUs;
                iuiTo.EPC = info.EPC;
                iuiTo.RoutingNum = info.RoutingNumber;
                iuiTo.OnUs = info.OnUs;

                // A new amount is accepted only for paper-captured items and only when positive;
                // for other items the amount in info is ignored.
                if (needsDetail && detail.IsPaperCapture == true && info.Amount != null && info.Amount > 0)
                {
                    iuiTo.ItemAmount = info.Amount;
                }

                // The status number from the client is cast straight to EReturnClearingStatus
                // without a range check.
                if (info.ReturnStatus != null)
                {
                    iuiTo.ReturnStatus = (EReturnClearingStatus)info.ReturnStatus.Value;
                }
                // Only a single-character reason code is stored, and longer codes are dropped
                // here. The Return action separately refuses a blank code.
                if (info.ReturnReasonCode != null && info.ReturnReasonCode.Length == 1)
                {
                    iuiTo.MarkedForReturnReason = info.ReturnReasonCode[0];
                }
                // The return routing number is stored only if IsValidRT accepts it. An invalid one
                // is left out, ret is marked Error with a message, and processing still continues
                // to the action.
                if (info.ReturnRoutingNumber != null)
                {
                    if (MelsaRia.Internal.Micr.IsValidRT(info.ReturnRoutingNumber))
                    {
                        iuiTo.ManualReturnRoutingNum = info.ReturnRoutingNumber;
                    }
                    else
                    {
                        ret.Message = "Return Routing Number is invalid.";
                        ret.ReturnCode = ClrReturnCode.Error;
                    }
                }

                // Every action that saves iuiExTo marks the item processed by this user. The
                // queue-changing cases also set ManuallyProcessed.
                ItemUpdateExInfo iuiExTo = new ItemUpdateExInfo();
                iuiExTo.UserID = user.UserID;
                iuiExTo.MakerName = info.MakerName;
                iuiExTo.DepositDate = info.DepositDate;
                iuiExTo.CheckDate = info.CheckDate;
                iuiExTo.PayeeName = info.PayeeName;
                iuiExTo.Processed = true;

                ItemAccountInfo updateAccountInfo = new ItemAccountInfo();
                // Targets the item's current account, so account-level writes such as Close's
                // target status and the redeposit undo touch only that account. Without detail the
                // id is null.
                updateAccountInfo.ItemAccountID = needsDetail ? detail.CurrentAccount.ItemAccountID : null;

                // A split item whose current account has no access number is not acted on. It is
                // moved to the waiting category so routing can place it, and the category change
                // is audited with before and after values. The call then returns with an Error
                // code and a message.
                if (needsDetail && routesDeposits && detail.CurrentAccount.AccessNumber == null && detail.IsSplit == true)
                {
                    ret.ReturnCode = ClrReturnCode.Error;
                    ret.Message = string.Format("The account {0} is now routing to the proper business queue.", detail.CurrentAccount.AccountNum);
                    iuiTo.ItemCategoryID = X9Settings.RoutingRules.WaitingItemCategoryID;
                    item.Update(iuiTo);
                    log.AuditBefore = detail.ItemCategoryID.GetValueOrDefault(0).ToString();
                    log.AuditAfter = iuiTo.ItemCategoryID.GetValueOrDefault(0).ToString();
                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, detail.CurrentAccount.ItemCategoryID ?? 3, string.Format("Routing account {0}", detail.CurrentAccount.AccountNum));
                    return ret;
                }


                // When routing deposits and the item has no posting notes yet, a note for the
                // primary account is put on updateAccountInfo. The client's deposit date takes
                // precedence over the stored one.
                if (needsDetail && routesDeposits && detail.NumPostingNotes == 0)
                {
                    updateAccountInfo.UpdateNoteInfo.Note = CreatePostingNote(item, detail, detail.PrimaryAccount, detail.ItemStatus, info.DepositDate ?? detail.DepositDate);
                }
                ItemAdjustmentInfo iai = null;
                // An adjustment record is built for accounting actions and always for Fraud and
                // Redeposit. It starts from the primary account. An OverrideDepositAccount from
                // the client replaces the account number and leaves ItemAccountID null, so the
                // record is not tied to a stored account.
                if (needsDetail && (needsAccounting || ActionID == (int)EReviewAction.Fraud || ActionID == (int)EReviewAction.Redeposit))
                {
                    iai = new ItemAdjustmentInfo();
                    iai.MemberAccount = info.OverrideDepositAccount == null ? detail.PrimaryAccount.AccountNum : info.OverrideDepositAccount;
                    iai.Amount = detail.ItemAmount ?? 0m;
                    iai.AccessNumber = detail.PrimaryAccount.AccessNumber;
                    iai.RoutingNum = detail.RoutingNum;
                    iai.AccountName = detail.MemberName;
                    iai.OverdrawnStatus = detail.PrimaryAccount.OverdrawnStatus;
                    iai.ItemAccountID = info.OverrideDepositAccount == null ? detail.PrimaryAccount.ItemAccountID : null;
                    iai.AccountType = detail.PrimaryAccount.AccountType;
                    iai.AccountSubType = detail.PrimaryAccount.AccountSubType;
                }
                // For split items the adjustment narrows to the current account and its own
                // amount. iai is never null here, because needsAccounting also satisfies the
                // condition above. Example: a 100.00 item split 60 and 40, with the 40 account
                // current, adjusts 40.00.
                if (needsDetail && needsAccounting && detail.IsSplit == true)
                {
                    iai.MemberAccount = detail.CurrentAccount.AccountNum;
                    iai.Amount = detail.CurrentAccount.Amount ?? 0m;
                    iai.AccessNumber = detail.CurrentAccount.AccessNumber;
                    iai.ItemAccountID = detail.CurrentAccount.ItemAccountID;
                    iai.AccountType = detail.CurrentAccount.AccountType;
                    iai.AccountSubType = detail.CurrentAccount.AccountSubType;
                }
                // The target business unit comes from the request's category, or from the item's
                // current category when the request has none. With neither, the call throws and
                // ends as Error.
                if (!info.ItemCategoryID.HasValue && needsDetail)
                {
                    info.ItemCategoryID = detail.ItemCategoryID;
                }
                if (!info.ItemCategoryID.HasValue)
                {
                    throw new Exception("Item category is not set");
                }

                // buTo decides which sub-queues (Hold, Exceptions, MarkedForReturn, LateReturns)
                // an action may use and which close statuses Close may pick from.
                BusinessUnit buTo = X9Settings.GetBusinessUnit(info.ItemCategoryID.Value);

                if (ActionID.HasValue)
                {
                    switch ((EReviewAction)ActionID.Value)
                    {
                        // Rematch and LookupAccountAndTransferToResearch share one path; apart
                        // from the ForceRematch step, they differ only in autoClose for the final
                        // routing. Closed and redeposited items are refused. A matched item is
                        // first moved back to Unmatched in the savings-and-checking category. An
                        // item that is already unmatched gets the account override and optional
                        // rematch, and is then routed.
                        case EReviewAction.Rematch:
                        case EReviewAction.LookupAccountAndTransferToResearch:
                            iuiExTo.ManuallyProcessed = true;
                            if (detail.ItemStatus == EItemStatus.Completed)
                            {
                                ret.Message = "Cannot rematch item. Item is already closed. ";
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            else if (detail.ItemStatus == EItemStatus.Redeposits)
                            {
                                ret.Message = string.Format("Cannot rematch item. Item is in redeposit queue.");
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            else if (detail.ItemStatus != EItemStatus.Unmatched)
                            {
                                iuiTo.ItemStatus = EItemStatus.Unmatched;
                                iuiTo.ItemCategoryID = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
                                // This branch ends after ChangeSubQueue; routing runs only for
                                // items that were already Unmatched when the request came in.
                                ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualGeneralItem, ret);
                            }
                            else
                            {
                                // These receive ReMatch's out values and are not read afterwards
                                // in this method.
                                string evalMessage = "";
                                int? OverrideBOFDSequence = null;
                                EItemStatus? OverrideItemStatus = null;
                                EMatchType? OverrideMatchType = null;
                                // The override applies when it is forced or when it differs from
                                // the current match account. A blank override is ignored even
                                // then. The old account is deleted before the new match account is
                                // saved, and a missing return status starts as Unknown. Example:
                                // match "123" with override "456" deletes the account and stores
                                // "456" as ManualMatchAccountManuallyEntered.
                                if (info.ForceOverrideDepositAccount == true || detail.MatchAccountNumber != info.OverrideDepositAccount)
                                {
                                    if (!string.IsNullOrWhiteSpace(info.OverrideDepositAccount))
                                    {
                                        item.DeleteAccount();
                                        iuiTo.MatchAccountNum = info.OverrideDepositAccount;
                                        iuiTo.MatchType = EMatchType.ManualMatchAccountManuallyEntered;
                                        if (detail.ReturnStatus == null)
                                        {
                                            iuiTo.ReturnStatus = EReturnClearingStatus.Unknown;
                                        }
                                        item.Update(iuiTo, iuiExTo);

                                        evalMessage = string.Format("Rerouting item with account number {0} which was manually entered into the system.", info.OverrideDepositAccount);
                                        log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualGeneralItem, detail.ItemCategoryID, evalMessage);
                                        ret.Message = evalMessage;
                                        ret.ReturnCode = ClrReturnCode.Success;
                                    }
                                }
                                // ForceRematch acts only for Rematch, not for the lookup action.
                                // The edits are saved first so that ReMatch works on the new
                                // fields. ReMatch runs only when the stored match type is none of
                                // ManualUnmatched, Unmatched or PaperItemAccountManuallyEntered.
                                // For those three types the edits stay saved and
                                // SuccessButReportMessage is returned.
                                if (info.ForceRematch == true)
                                {
                                    if (ActionID == (int)EReviewAction.Rematch)
                                    {
                                        item.Update(iuiTo, iuiExTo);//  save all of the updated information first
                                        if (detail.MatchType != EMatchType.ManualUnmatched
                                            && detail.MatchType != EMatchType.Unmatched
                                            && detail.MatchType != EMatchType.PaperItemAccountManuallyEntered
                                            && detail.MatchType != EMatchType.Unmatched)
                                        {
                                            if (item.ReMatch(EAuditType.ManualGeneralItem, true, info.OverrideDepositAccount, info.OverrideBOFDSequence, info.OverrideEndorsementSequence, info.OverrideEndorsementDate, out evalMessage, out OverrideBOFDSequence, out OverrideItemStatus, out OverrideMatchType))
                                            {
                                                ret.Message = evalMessage;
                                                ret.ReturnCode = ClrReturnCode.Success;
                                            }
                                            else
                                            {
                                                // When ReMatch fails but the account was entered by
                                                // hand above, the manual match is saved again. The
                                                // result then keeps its earlier Success code with a
                                                // longer message; any other failure becomes Error.
                                                if (iuiTo.MatchType == EMatchType.ManualMatchAccountManuallyEntered)
                                                {
                                                    item.Update(iuiTo, iuiExTo);//  the match info ist still important to save, even when the account is not matched
                                                    ret.Message = "Manually matched account, but unable to rematch item with MICR and endorsements. " + evalMessage;
                                                }
                                                else
                                                {
                                                    ret.Message = evalMessage;
                                                    ret.ReturnCode = ClrReturnCode.Error;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            ret.Message = "Item already matched, but saved information.";
                                            ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                                        }
                                    }
                                }
                                // autoClose is false only for LookupAccountAndTransferToResearch.
                                bool autoClose = ActionID == (int)EReviewAction.LookupAccountAndTransferToResearch ? false : true;
                                RoutingResult rr;
                                // ret is replaced wholesale by the routing outcome, so the
                                // messages set by the override and rematch steps are not what the
                                // client receives.
                                ret = RouteItemSync(user, detail.ReturnItemID, autoClose, out rr);
                            }
                            break;
                        // Hold, Exception, Return and LateReturns each check that the target unit
                        // offers that sub-queue before moving the item. Research is allowed in any
                        // unit.
                        case EReviewAction.Hold:
                            iuiExTo.ManuallyProcessed = true;
                            if (buTo.SubQueues.Contains((int)EItemStatus.Hold))
                            {
                                iuiTo.ItemStatus = EItemStatus.Hold;
                                ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualHold, ret);
                            }
                            else
                            {
                                ret.Message = string.Format("Hold is not available for the {0} business unit", buTo.BusinessUnitName);
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            break;
                        // Research needs no sub-queue check and is audited as a manual return.
                        case EReviewAction.Research:
                            iuiExTo.ManuallyProcessed = true;
                            iuiTo.ItemStatus = EItemStatus.Research;
                            ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualReturn, ret);
                            break;
                        case EReviewAction.Exception:
                            iuiExTo.ManuallyProcessed = true;
                            if (buTo.SubQueues.Contains((int)EItemStatus.Exceptions))
                            {
                                iuiTo.ItemStatus = EItemStatus.Exceptions;
                                ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualException, ret);
                            }
                            else
                            {
                                ret.Message = string.Format("Exceptions are not available for the {0} business unit", buTo.BusinessUnitName);
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            break;
                        // A return needs both the MarkedForReturn sub-queue and a non-blank reason
                        // code. Without either, the call returns Error and the item is not
                        // changed.
                        case EReviewAction.Return:
                            iuiExTo.ManuallyProcessed = true;
                            if (buTo.SubQueues.Contains((int)EItemStatus.MarkedForReturn))
                            {
                                if (string.IsNullOrWhiteSpace(info.ReturnReasonCode))
                                {
                                    ret.Message = "Return reason is not set";
                                    ret.ReturnCode = ClrReturnCode.Error;
                                }
                                else
                                {
                                    iuiTo.ItemStatus = EItemStatus.MarkedForReturn;
                                    ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualReturn, ret);
                                }
                            }
                            else
                            {
                                ret.Message = string.Format("Returns are not available for the {0} business unit", buTo.BusinessUnitName);
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            break;
                        // LateReturns also makes ChangeSubQueue delete the item's letters that are
                        // not yet generated.
                        case EReviewAction.LateReturns:
                            iuiExTo.ManuallyProcessed = true;
                            if (buTo.SubQueues.Contains((int)EItemStatus.LateReturns))
                            {
                                iuiTo.ItemStatus = EItemStatus.LateReturns;
                                ChangeSubQueue(item, detail, log, iuiTo, iuiExTo, updateAccountInfo, actionString, EAuditType.ManualLateReturns, ret);
                            }
                            else
                            {
                                ret.Message = string.Format("Late Returns are not available for the {0} business unit", buTo.BusinessUnitName);
                                ret.ReturnCode = ClrReturnCode.Error;
                            }
                            break;
                        // Skip saves any field edits, then releases the review order with
                        // NoRequirement. The audit uses the requested category because Skip loads
                        // no detail.
                        case EReviewAction.Skip:
                            item.Update(iuiTo, iuiExTo);
                            if (item.SetReviewOrder(EReservation.NoRequirement))
                            {
                                ret.Message = actionString;
                                ret.ReturnCode = ClrReturnCode.Success;
                                log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualSkipped, info.ItemCategoryID, ret.Message);
                            }
                            else
                            {
                                ret.Message = "Unable to skip iid";
                                ret.ReturnCode = ClrReturnCode.Error;
                                log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualSkipped, info.ItemCategoryID, ret.Message);
                            }
                            break;
                        // Save stores the edits and reports SuccessButReportMessage. When any MICR
                        // field was sent, detail is reloaded after the update so the posting notes
                        // are rebuilt from the new values. A note failure is only logged and does
                        // not change the result.
                        case EReviewAction.Save:
                            item.Update(iuiTo, iuiExTo);
                            ret.Message = "Saved item";
                            ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                            if (IsMicrChanged(iuiTo))
                            {
                                ClrResult subResult = new ClrResult();
                                ItemDetail detailAfter = item.GetDetail(null);
                                RedoPostingNotesIfNeeded(item, detailAfter, ref iuiTo, ref iuiExTo, ref subResult);
                                if (subResult.ReturnCode == ClrReturnCode.Error)
                                {
                                    log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualRematch, info.ItemCategoryID, $"Item posting notes not updated. Details: {subResult.Message}");
                                }
                            }
                            break;
                        // Redeposit refuses items already in the redeposit queue and split items,
                        // logging and returning Error for each. Otherwise the status becomes
                        // Redeposits within the current category.
                        case EReviewAction.Redeposit:
                            iuiExTo.ManuallyProcessed = true;
                            if (detail.ItemStatus == EItemStatus.Redeposits)
                            {
                                ret.Message = "Item is already in the redeposit queue";
                                ret.ReturnCode = ClrReturnCode.Error;
                                log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualReassign, detail.ItemCategoryID, ret.Message);
                                return ret;
                            }

                            if (detail.IsSplit == true)
                            {
                                ret.Message = "Split items cannot be redeposited";
                                ret.ReturnCode = ClrReturnCode.Error;
                                log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualReassign, detail.ItemCategoryID, ret.Message);
                                return ret;
                            }

                            iuiTo.ItemStatus = EItemStatus.Redeposits;
                            iuiTo.ItemCategoryID = detail.ItemCategoryID;
                            string placeHoldMessage = "";

                            // For the savings-and-checking unit, notes are rebuilt and a hold and
                            // letter are placed on the current account before any money moves. The
                            // Success set below replaces any Error the note rebuild left on ret.
                            if (buTo.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
                            {
                                RedoPostingNotesIfNeeded(item, detail, ref iuiTo, ref iuiExTo, ref ret);
                                // The reset is made on the loaded detail before it is handed to
                                // PlaceHoldAndLetterForRedeposit; no UpdateAccount call writes it
                                // here.
                                detail.CurrentAccount.SplitCloseStatus = ECloseStatus.NotClosed;
                                item.PlaceHoldAndLetterForRedeposit(detail.CurrentAccount, detail.RRN, detail.CheckNumber, buTo, out placeHoldMessage, true);
                            }
                            // The batch adjustment moves the amount from buTo to the redeposit
                            // unit. It runs before the item update is saved. iai exists here
                            // because Redeposit is one of the actions that build it above.
                            BusinessUnit buRedepositAuto = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
                            iai.AdjType = EItemAdjustmentType.Bu2Redeposit;
                            item.BatchReassign(iai, buTo, buRedepositAuto);

                            item.Update(iuiTo, iuiExTo);

                            ret.Message = actionString + ". " + placeHoldMessage;
                            ret.ReturnCode = ClrReturnCode.Success;
                            log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualReassign, detail.ItemCategoryID, ret.Message);
                            break;
                        // Fraud reassigns the item to the security category, aiming at Research
                        // and NotClosed with a unit-to-unit adjustment.
                        case EReviewAction.Fraud:
                            iuiExTo.ManuallyProcessed = true;
                            iuiTo.ItemCategoryID = X9Settings.RoutingRules.SecurityItemCategoryID;
                            iai.ItemCategoryID = X9Settings.RoutingRules.SecurityItemCategoryID;
                            iai.TargetItemStatus = EItemStatus.Research;
                            iai.TargetCloseStatus = ECloseStatus.NotClosed;
                            iai.AdjType = EItemAdjustmentType.Bu2Bu;
                            // route is true when buTo is not routed by account, or is the business
                            // default unit. Non-split items, route cases and closed split items
                            // proceed, and an open split in an account-routed unit is refused.
                            // Example: IsSplit true, route false, IsClosed false gives Error. A
                            // null IsSplit is neither true nor false, so it passes only through
                            // route.
                            bool route = !buTo.RouteToThisUsingAccount || buTo.ItemCategoryID == X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                            if ((detail.IsSplit == false || route) || (detail.IsSplit == true && detail.IsClosed == true))
                            {
                                Reassign(item, detail, iai, log, ref iuiTo, ref iuiExTo, ref updateAccountInfo, actionString, EAuditType.ManualFraud, ref ret);
                            }
                            else
                            {
                                ret.ReturnCode = ClrReturnCode.Error;
                                ret.Message = "Unable to assign split item to Fraud-Security because item is still open.  Please try again when the item is closed.";
                            }
                            break;
                        // Reassign needs the item's category, a requested category and an amount
                        // other than zero. A null amount also passes, because the lifted
                        // comparison null != 0 is true.
                        case EReviewAction.Reassign:
                            iuiExTo.ManuallyProcessed = true;

                            if (detail.ItemCategoryID.HasValue && (info.ReassignItemCategoryID.HasValue && detail.ItemAmount != 0))
                            {
                                BusinessUnit buReassign = X9Settings.GetBusinessUnit(info.ReassignItemCategoryID.GetValueOrDefault());
                                // route2 looks at the current unit and route3 at the target. Any
                                // item moves when route2 holds; otherwise a split item must be
                                // closed and route3 must hold. Example: a closed split between two
                                // account-routed units is refused.
                                bool route2 = !buTo.RouteToThisUsingAccount || buTo.ItemCategoryID == X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                                bool route3 = !buReassign.RouteToThisUsingAccount || buReassign.ItemCategoryID == X9Settings.RoutingRules.BusinessDefaultItemCategoryID;
                                if ((detail.IsSplit == false || route2) || (detail.IsSplit == true && route3 && detail.IsClosed == true))
                                {
                                    iuiTo.ItemCategoryID = info.ReassignItemCategoryID;

                                    // If coming from the redeposit queue, reverse the posting notes and inverse the checkbook adjustments
                                    if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                                    {
                                        // Coming out of redeposit, the adjustment is marked as
                                        // involving redeposits and aims at Research. Otherwise it
                                        // keeps the current status and the current account's close
                                        // status, which defaults to NotClosed.
                                        if (detail.ItemStatus == EItemStatus.Redeposits)
                                        {
                                            iai.InvolvesRedeposits = true;
                                            iai.TargetItemStatus = EItemStatus.Research;
                                            iai.AdjType = EItemAdjustmentType.Bu2Redeposit;
                                        }
                                        else
                                        {
                                            iai.AdjType = EItemAdjustmentType.Bu2Bu;
                                            iai.TargetItemStatus = detail.ItemStatus;
                                            iai.TargetCloseStatus = detail.CurrentAccount.SplitCloseStatus ?? ECloseStatus.NotClosed;
                                        }
                                    }

                                    // A null completedMsg makes Reassign build a "Transferred from
                                    // ... to ..." message.
                                    Reassign(item, detail, iai, log, ref iuiTo, ref iuiExTo, ref updateAccountInfo, null, EAuditType.ManualReassign, ref ret);

                                    // The update and the routing notification run after Reassign
                                    // whatever result it set. They save iuiTo and iuiExTo,
                                    // including the status Reassign chose.
                                    item.Update(iuiTo, iuiExTo);
                                    Notification.ItemRouted(item.ItemIdentifier);
                                }
                                else
                                {
                                    ret.ReturnCode = ClrReturnCode.Error;
                                    // With route3 true the split could move once it is closed, so
                                    // that refusal asks to retry later. The other refusal gets the
                                    // plain message.
                                    if (route3)
                                    {
                                        ret.Message = string.Format("Unable to reassign split item to {0} because item is still open.  Please try again when the item is closed.", buReassign.BusinessUnitName);
                                    }
                                    else
                                    {
                                        ret.Message = string.Format("Unable to reassign split item to {0}.", buReassign.BusinessUnitName);
                                    }
                                }
                            }
                            else
                            {
                                ret.Message = "Not enough information to reassign item";
                                ret.ReturnCode = ClrReturnCode.Error;
                                log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualException, detail.ItemCategoryID, ret.Message);
                            }
                            break;
                        // With deposit routing on, Close takes the direct path in three cases: the
                        // item has no accounts, the current account already has a close status and
                        // one was chosen, or a split is closed with a chosen status in a unit that
                        // may close splits. On that path the item becomes Completed. In the other
                        // cases the accounts are closed one by one.
                        case EReviewAction.Close:
                            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                            {
                                bool isSplitClosing = detail.IsSplit == true && buTo.CanCloseSplits && CloseStatusID.HasValue;
                                bool notAccountSelected = detail.NumAccounts == 0;
                                bool altClosingStatus = (detail.CurrentAccount.SplitCloseStatus ?? ECloseStatus.NotClosed) != ECloseStatus.NotClosed && CloseStatusID.HasValue;

                                iuiExTo.ManuallyProcessed = true;
                                if (notAccountSelected || altClosingStatus || detail.NumAccounts == 0 || isSplitClosing)
                                {
                                    // old behavior, but taking into account that the user may choose a close status (a plain Close: the business unit's first)
                                    iuiTo.ItemStatus = EItemStatus.Completed;
                                    // Uses the chosen status or the unit's first close status.
                                    // First() throws when the unit has none and no status was
                                    // chosen, and the catch then reports Error.
                                    iuiExTo.CloseStatus = (ECloseStatus)(CloseStatusID ?? buTo.CloseStatuses.First().id).Value;
                                    item.Update(iuiTo, iuiExTo);
                                    ret.ReturnCode = ClrReturnCode.Success;
                                    ret.Message = "Closed item " + iuiExTo.CloseStatus.ToString();
                                    log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualClose, detail.ItemCategoryID, ret.Message);
                                }
                                else
                                {
                                    // A target close status already set on one of several accounts
                                    // is kept. With a single account, or no target set, a chosen
                                    // status replaces the target; it is written to the account,
                                    // and the split close status is reset to NotClosed before the
                                    // accounts are closed.
                                    bool keepTargetCloseStatus = detail.CurrentAccount.TargetCloseStatus != null && detail.NumAccounts != 1 && detail.CurrentAccount.TargetCloseStatus != ECloseStatus.NotClosed;

                                    // the user may have changed the close status and this is that one case where we will modify the close status and close it at the same time
                                    if (!keepTargetCloseStatus && CloseStatusID.HasValue)
                                    {
                                        detail.CurrentAccount.TargetCloseStatus = (ECloseStatus)CloseStatusID.Value;
                                        updateAccountInfo.TargetCloseStatus = (ECloseStatus)CloseStatusID.Value;
                                        updateAccountInfo.SplitCloseStatus = ECloseStatus.NotClosed;
                                        item.UpdateAccount(updateAccountInfo);
                                    }

                                    // ret is replaced by the outcome of closing the accounts.
                                    ret = CloseItemAccounts(detail, item, iuiTo, iuiExTo);
                                }
                            }
                            else
                            {
                                // Without deposit routing, every Close is a plain completion with
                                // ECloseStatus.Close, and CloseStatusID is ignored.
                                iuiTo.ItemStatus = EItemStatus.Completed;
                                iuiExTo.CloseStatus = ECloseStatus.Close;
                                item.Update(iuiTo, iuiExTo);
                                ret.ReturnCode = ClrReturnCode.Success;
                                ret.Message = "Closed item";
                                log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualClose, detail.ItemCategoryID, ret.Message);
                            }
                            break;
                        // PrintLetter calls ReSubmitPhase1Letter, then works on letters for this
                        // return item only. It uses a copy of the service's export options with
                        // CSV and ECP conversion turned off.
                        case EReviewAction.PrintLetter:
                            log.AuditType = EAuditType.ManualLetterGen;
                            item.ReSubmitPhase1Letter();
                            ExportOptions options = new ExportOptions(Service.ServiceSettings.ExportOptions);
                            options.ConvertToCsv = false;
                            options.ConvertToECP = false;
                            // The status comes from info as the client sent it, because this
                            // action loads no detail. When redeposit letters are not printed and
                            // the item is in Redeposits, letters are only prepared.
                            bool isRedeposit = !X9Settings.PrintRedepositLetters && info.ItemStatus == (int)EItemStatus.Redeposits;
                            X9Letters letters = new X9Letters(X9Settings.ConnectionString);
                            int rowCount = letters.PrepareLetters(options, isRedeposit, ELettersToProcess.All, null, iid.ReturnItemID);
                            if (isRedeposit)
                            {
                                // A prepare that returns no rows means no letter was produced for
                                // the item.
                                if (rowCount == 0)
                                {
                                    ret.Message = "Unable to prepare letter.";
                                    ret.ReturnCode = ClrReturnCode.Error;
                                }
                                else
                                {
                                    ret.Message = "Prepared letter.";
                                    ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                                }

                                if (!X9Settings.PrintRedepositLetters)
                                {
                                    ret.Message += " Redeposit letters are not printed.";
                                }
                            }
                            else
                            {
                                // If nothing printed, the letters are prepared once more and
                                // printing is tried a second time. Only then does the call report
                                // Error.
                                if (letters.PrintLetters(options, true, ELettersToProcess.All, null, iid.ReturnItemID) > 0)
                                {
                                    ret.Message = actionString;
                                    ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                                    log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualLetterGen, info.ItemCategoryID, ret.Message);
                                }
                                else
                                {
                                    letters.PrepareLetters(options, true, ELettersToProcess.All, null, iid.ReturnItemID);
                                    //  try again
                                    if (letters.PrintLetters(options, true, ELettersToProcess.All, null, iid.ReturnItemID) > 0)
                                    {
                                        ret.Message = actionString + " (re-prepared)";
                                        ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                                        log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualLetterGen, info.ItemCategoryID, ret.Message);
                                    }
                                    else
                                    {
                                        ret.Message = "Unable to print notification letter";
                                        ret.ReturnCode = ClrReturnCode.Error;
                                        log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualLetterGen, info.ItemCategoryID, ret.Message);
                                    }
                                }
                            }
                            // Only the extended fields are saved, so the item is marked processed
                            // whether or not a letter printed.
                            item.Update(iuiExTo);
                            break;
                        // PrintIRD uses the loaded detail and reports SuccessButReportMessage on
                        // success. The extended fields are saved either way.
                        case EReviewAction.PrintIRD:
                            ExportOptions options2 = new ExportOptions(Service.ServiceSettings.ExportOptions);
                            options2.ConvertToCsv = false;
                            options2.ConvertToECP = false;
                            if (new X9Letters(X9Settings.ConnectionString).PrintIRD(detail, options2, user.UserID))
                            {
                                ret.Message = actionString;
                                ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                                log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualLetterGen, detail.ItemCategoryID, ret.Message);
                            }
                            else
                            {
                                ret.Message = "Unable to print IRD";
                                ret.ReturnCode = ClrReturnCode.Error;
                                log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualLetterGen, detail.ItemCategoryID, ret.Message);
                            }
                            item.Update(iuiExTo);
                            break;
                        // Any other action value is reported as NotImplemented, and the item is
                        // not changed.
                        default:
                            ret.Message = string.Format("{0} not implemented", ((EReviewAction)ActionID.Value).ToString());
                            ret.ReturnCode = ClrReturnCode.NotImplemented;
                            log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, detail.ItemCategoryID, ret.Message);
                            break;
                    }
                }
                // Successful outcomes, including those that report a message, add a general
                // information entry on top of each case's own audit.
                if (ret.ReturnCode == ClrReturnCode.Success || ret.ReturnCode == ClrReturnCode.SuccessButReportMessage)
                {
                    log.LogInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, "Success. " + ret.Message);
                }
            }
            catch (Exception ex)
            {
                // The message stays as the last step set it, or empty, and the exception details
                // go only to the log.
                ret.ReturnCode = ClrReturnCode.Error;
                log.LogErrorMessage(ex, "Error in server action item");
            }
            return ret;
        }

        /// <summary>
        /// Reverses a redeposit when the item leaves the redeposit queue. It does nothing unless
        /// the item is in Redeposits and the target status is not. It builds an adjustment from the
        /// current account and moves the amount back, then cancels the account's hold. Because iui,
        /// iuiExTo and updateAccountInfo are passed by ref, the caller sees these changes and saves
        /// them with its own update.
        /// </summary>
        private void UndoRedepositIfNeeded(X9Item item, ItemDetail detail, ref ItemUpdateInfo iui, ref ItemUpdateExInfo iuiExTo, ref ItemAccountInfo updateAccountInfo, ref ClrResult result)
        {
            if (detail.ItemStatus != EItemStatus.Redeposits || iui.ItemStatus == EItemStatus.Redeposits)
            {
                return;
            }
            // Both flags start false, so an exception before either step leaves result marked
            // Error by the final check.
            bool batchReassignResult = false;
            bool cancelHoldResult = false;
            try
            {
                // The adjustment mirrors the one made when the item went into redeposit: the same
                // account and full item amount, flagged as involving redeposits.
                ItemAdjustmentInfo iai = new ItemAdjustmentInfo();
                iai.AccessNumber = detail.CurrentAccount.AccessNumber;
                iai.MemberAccount = detail.CurrentAccount.AccountNum;
                iai.AccountType = detail.CurrentAccount.AccountType;
                iai.AccountSubType = detail.CurrentAccount.AccountSubType;
                iai.Amount = detail.ItemAmount ?? 0m;

                iai.InvolvesRedeposits = true;
                iai.ItemCategoryID = detail.ItemCategoryID;

                iai.AdjType = EItemAdjustmentType.Bu2Redeposit;
                iai.AccountName = updateAccountInfo.FullName;
                iai.OverdrawnStatus = detail.CurrentAccount.OverdrawnStatus;
                // The item and the current account are reopened. These fields reach the database
                // through the caller's update and the UpdateAccount below.
                iuiExTo.CloseStatus = ECloseStatus.NotClosed;
                updateAccountInfo.AccessNumber = detail.ItemAccounts[detail.CurrentAccountIndex].AccessNumber;
                updateAccountInfo.SplitCloseStatus = ECloseStatus.NotClosed;

                // When both categories are known and differ, the amount moves from the redeposit
                // unit to the target category's unit. Otherwise only the sub-queue changes, from
                // the current status to the target status in the same category.
                if (iui.ItemCategoryID != null && detail.ItemCategoryID != null && iui.ItemCategoryID != detail.ItemCategoryID)
                {
                    BusinessUnit buWaitingDueToReturn = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.RedepositOrReturnItemCategoryID);
                    int itemCategory = iui.ItemCategoryID != null ? iui.ItemCategoryID.Value : X9Settings.RoutingRules.UnmatchedItemCategoryID;
                    BusinessUnit buComingFrom = X9Settings.GetBusinessUnit(itemCategory);
                    batchReassignResult = item.BatchReassign(iai, buWaitingDueToReturn, buComingFrom);
                }
                else
                {
                    batchReassignResult = item.BatchChangeSubqueue(iai, detail.ItemStatus, iui.ItemStatus.Value);
                }

                // A failed batch adjustment throws, so the hold is not cancelled. The catch
                // records the message.
                if (!batchReassignResult)
                {
                    throw new Exception("Unable to do batch adjustment");
                }
                if (detail.CurrentAccount.Amount <= 0)
                {
                    throw new Exception("Item amount not set");
                }
                // Cancels the hold for the current account's amount, passing the manual-hold flag
                // from detail (false when unset). Only on success are the split close status
                // reset, the letters not yet generated deleted and the account updated.
                cancelHoldResult = item.CancelHold(detail.CurrentAccount.AccountNum, detail.CurrentAccount.Amount.Value, detail.CurrentAccount.ManualHoldFound ?? false, true);
                if (cancelHoldResult)
                {
                    updateAccountInfo.SplitCloseStatus = ECloseStatus.NotClosed;
                    item.DeleteNonGeneratedLetters(detail.CurrentAccount);
                    item.UpdateAccount(updateAccountInfo);
                }
                else
                {
                    result.Message = "Unable to cancel hold for redeposit.";
                }


            }
            catch (System.Exception ex)
            {
                // An exception sets only the message; the check below decides the return code.
                result.Message = "Error undoing redeposit. " + ex.Message;
            }
            // Either step failing marks Error. ChangeSubQueue and Reassign turn that into
            // SuccessButReportMessage and keep the message.
            if (!batchReassignResult || !cancelHoldResult)
            {
                result.ReturnCode = ClrReturnCode.Error;
            }
        }

        /// <summary>
        /// Reverses the member adjustment on the savings-and-checking accounts and deletes their
        /// letters. It does so only when not every letter is prepared and at least one such account
        /// was posted. It throws when reversal is disabled in configuration; ChangeSubQueue calls
        /// it only when reversal is enabled. Failures are logged and set Error on result.
        /// </summary>
        private void ReverseAdjustmentIfNeeded(X9Item item, ItemDetail detail, ItemUpdateInfo iuiTo, ref ClrResult result)
        {
            if (!X9Settings.AllowReverseMember)
            {
                throw new Exception("Reverse adjustment is not allowed.  You can set AllowReverseMember=true in the configuration file.");
            }
            DBLogger log = new DBLogger();
            try
            {
                //  if the item is going to be closed or sent to security, we need to reverse the memnber adjustment
                if (detail.ItemStatus != EItemStatus.Completed && iuiTo.ItemStatus != EItemStatus.Research && detail.ItemCategoryID != X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
                {
                    return;
                }
                BusinessUnit buFrom = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                bool isAdjusted = false;
                bool lettersAlreadyPrepared = true;
                // Only accounts with the savings-and-checking unit's account type count.
                // isAdjusted turns true if any such account is posted. lettersAlreadyPrepared
                // stays true only if every such account has letters and every non-TBD letter has a
                // prep time. Example: one posted account with a non-TBD letter that has an empty
                // prep time gives isAdjusted true and lettersAlreadyPrepared false, so the
                // reversal runs. With no matching account at all, lettersAlreadyPrepared stays
                // true and nothing is reversed.
                foreach (ItemAccountInfo account in detail.ItemAccounts)
                {
                    if (account.AccountType != buFrom.AccountType)
                    {
                        continue;
                    }
                    if (account.IsPosted == true)
                    {
                        isAdjusted = true;
                    }
                    if (account.NumLetters == 0)
                    {
                        lettersAlreadyPrepared = false;
                    }
                    foreach (AccountLetterInfo letter in account.Letters)
                    {
                        if (letter.PrepDateTime.IsEmpty() && letter.LetterType != ELetterType.TBDLetter)
                        {
                            lettersAlreadyPrepared = false;
                        }
                    }
                }
                // This check runs before the posted check, so prepared letters block the reversal
                // even for a posted account, and their message wins.
                if (lettersAlreadyPrepared)
                {
                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, "Adjustment cannot be reversed because notification letters were already prepared");
                    return;
                }
                if (!isAdjusted)
                {
                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, "Adjustment cannot be reversed because the item was not adjusted");
                    return;
                }
                log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, "Reversing adjustment and notification letters");
                // Each matching account gets its own try, so a failure on one is logged and marked
                // Error while the others are still reversed. result.Message ends up holding the
                // last account's outcome.
                foreach (ItemAccountInfo account in detail.ItemAccounts)
                {
                    if (account.AccountType != buFrom.AccountType)
                    {
                        continue;
                    }
                    try
                    {
                        foreach (AccountLetterInfo letter in account.Letters)
                        {
                            if ((letter.LetterType ?? ELetterType.TBDLetter) != ELetterType.TBDLetter)//  do not cancel county worksheets
                            {
                                item.DeleteAccountLetter(letter.AccountLetterID ?? -1);
                                log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, $"Cancelled {letter.LetterType}");
                            }
                        }
                        // The reversal uses the account's own amount and fee, and the success
                        // message reports both as currency.
                        ItemAdjustmentInfo iai = new ItemAdjustmentInfo();
                        iai.MemberAccount = account.AccountNum;
                        iai.AccountType = account.AccountType;
                        iai.AccountSubType = account.AccountSubType;
                        iai.Amount = account.Amount ?? 0m;
                        iai.AccessNumber = account.AccessNumber;
                        iai.OverdrawnStatus = account.OverdrawnStatus;
                        iai.FeeAmount = account.FeeAmount;
                        if (item.ReverseMemberAdjustItemSync(iai, buFrom))
                        {
                            result.Message = string.Format("Successfully reversed adjustment for {2}. Amount:{0:C} Fees:{1:C} fees", iai.Amount, iai.FeeAmount ?? 0m, iai.MemberAccount);
                        }
                        else
                        {
                            result.Message = "Unable to reverse adjustment for " + iai.MemberAccount;
                            result.ReturnCode = ClrReturnCode.Error;
                        }
                    }
                    catch (Exception ex)
                    {
                        log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualAdjustment, null, "Error reversing adjustment");
                        result.ReturnCode = ClrReturnCode.Error;
                        result.Message = "Error reversing adjustment";
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualAdjustment, null, "Error reversing adjustment");
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Error reversing adjustment";
            }
        }


        /// <summary>
        /// Deletes the non-TBD letters of the savings-and-checking accounts but leaves the
        /// adjustment in place. It uses the same three-way gate as ReverseAdjustmentIfNeeded, and
        /// ChangeSubQueue calls it when member reversal is disabled. Errors are logged and set
        /// Error on result.
        /// </summary>
        private void CancelLetterIfNeeded(X9Item item, ItemDetail detail, ItemUpdateInfo iuiTo, ref ClrResult result)
        {
            DBLogger log = new DBLogger();
            try
            {
                //  if the item is going to be closed or sent to security, we need to cancel the notification letters
                if (detail.ItemStatus != EItemStatus.Completed && iuiTo.ItemStatus != EItemStatus.Research && detail.ItemCategoryID != X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
                {
                    return;
                }
                // Only accounts of this unit's account type lose letters. Each account has its own
                // try, so one failure does not stop the others.
                BusinessUnit buFrom = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, "Cancelling notification letters... Adjustment will not be reversed.");
                foreach (ItemAccountInfo account in detail.ItemAccounts)
                {
                    if (account.AccountType != buFrom.AccountType)
                    {
                        continue;
                    }
                    try
                    {
                        foreach (AccountLetterInfo letter in account.Letters)
                        {
                            if ((letter.LetterType ?? ELetterType.TBDLetter) != ELetterType.TBDLetter)//  do not cancel county worksheets
                            {
                                item.DeleteAccountLetter(letter.AccountLetterID ?? -1);
                                log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualAdjustment, detail.ItemCategoryID, $"Cancelled {letter.LetterType}");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualAdjustment, null, "Error cancelling letter");
                        result.ReturnCode = ClrReturnCode.Error;
                        result.Message = "Error cancelling letter";
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualAdjustment, null, "Error cancelling letter");
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Error cancelling letter";
            }
        }

        /// <summary>
        /// Rewrites the unposted posting notes of every account when the item is in, or is going
        /// to, the savings-and-checking category. Posted accounts are left alone unless the item
        /// moves into or out of the redeposit queue; then their notes are rewritten too. Any
        /// exception is reported as Error in result, with the exception text.
        /// </summary>
        private void RedoPostingNotesIfNeeded(X9Item item, ItemDetail detailFrom, ref ItemUpdateInfo iuiTo, ref ItemUpdateExInfo iuiExTo, ref ClrResult result)
        {
            try
            {
                // A null detail is reported as an Error result rather than thrown, so callers can
                // downgrade it like the other step failures.
                if (detailFrom == null)
                {
                    result.ReturnCode = ClrReturnCode.Error;
                    result.Message = "Item detail is null.  Cannot update posting notes.";
                    return;
                }
                // An item without accounts has nothing to note, and result is left unchanged.
                if (detailFrom.NumAccounts == 0)
                {
                    return;
                }
                // If coming or going from the redeposit queue, redo posting notes
                bool isInBusinessQueue = iuiTo.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID || (iuiTo.ItemCategoryID == null && detailFrom.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                bool isInRedepositQueue = iuiTo.ItemStatus == EItemStatus.Redeposits || (iuiTo.ItemStatus == null && detailFrom.ItemStatus == EItemStatus.Redeposits);
                bool wasInRedepositQueue = detailFrom.ItemStatus == EItemStatus.Redeposits;
                bool forceWrite = detailFrom.ItemStatus != iuiTo.ItemStatus && isInRedepositQueue != wasInRedepositQueue;
                EItemStatus? statusTo = iuiTo.ItemStatus == null ? detailFrom.ItemStatus : iuiTo.ItemStatus;
                // Throws when neither a target nor a current status is known, and the catch
                // reports that as Error.
                if (statusTo == null)
                {
                    throw new Exception("Items status is null");
                }
                if (!isInBusinessQueue)
                {
                    return;
                }
                foreach (ItemAccountInfo account in detailFrom.ItemAccounts)
                {
                    if (!forceWrite && account.IsPosted == true)
                    {
                        continue;
                    }
                    // The note uses the target status exactly as given; when iuiTo has none,
                    // CreatePostingNote treats it as Completed. The client's deposit date takes
                    // precedence over the stored one.
                    string note = CreatePostingNote(item, detailFrom, account, iuiTo.ItemStatus, iuiExTo.DepositDate ?? detailFrom.DepositDate);
                    bool success = false;
                    // The first unposted note with an id gets the new text and any further
                    // unposted notes are blanked, which leaves one current note. Notes that are
                    // already posted are not touched.
                    foreach (AccountNoteUpdateInfo info in account.Notes)
                    {
                        if (info.PostingNoteStatus == EPostingNoteStatus.NotPosted && info.AccountNoteID != null)
                        {
                            if (!success)
                            {
                                item.UpdatePostingNote(note, info.AccountNoteID.Value);
                                success = true;
                            }
                            else
                            {
                                item.UpdatePostingNote("", info.AccountNoteID.Value);
                            }
                        }
                    }
                    // With no unposted note to reuse, a new note is added for the account.
                    if (!success)
                    {
                        AccountNoteUpdateInfo info = new AccountNoteUpdateInfo();
                        info.ItemAccountID = account.ItemAccountID;
                        info.Note = note;
                        item.UpdatePostingNote(info);
                    }
                }
            }
            catch (Exception ex)
            {
                result.Message = "Error re-doing posting note. " + ex.Message;
                result.ReturnCode = ClrReturnCode.Error;
            }
        }

        /// <summary>
        /// Moves an item to another status within its business unit, and refuses a move to the
        /// status it already has. It then runs, in order, the reversal or letter cancellation, the
        /// posting-note rebuild and the redeposit undo, and finally saves the item. An Error from
        /// any of these steps is downgraded to SuccessButReportMessage and its message collected,
        /// so the move itself still goes through.
        /// </summary>
        private void ChangeSubQueue(X9Item item, ItemDetail detailFrom, DBLogger log, ItemUpdateInfo uItemTo, ItemUpdateExInfo uItemExTo, ItemAccountInfo uAccountTo, string completedMsg, EAuditType auditType, ClrResult result)
        {
            if (detailFrom.ItemStatus == uItemTo.ItemStatus)
            {
                result.Message = "Item already assigned to " + uItemTo.ItemStatus.ToString();
                result.ReturnCode = ClrReturnCode.Error;
                return;
            }

            string extraMessage = "";
            // Which cleanup runs depends on AllowReverseMember, because ReverseAdjustmentIfNeeded
            // throws when it is off.
            if (X9Settings.AllowReverseMember)
            {
                ReverseAdjustmentIfNeeded(item, detailFrom, uItemTo, ref result);
            }
            else
            {
                CancelLetterIfNeeded(item, detailFrom, uItemTo, ref result);
            }
            // Any Error on result here is turned into SuccessButReportMessage, including one the
            // caller set before this call, and its message starts extraMessage.
            if (result.ReturnCode == ClrReturnCode.Error)
            {
                result.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                extraMessage = result.Message;
            }
            // The notes are rebuilt for the target status before the redeposit undo moves money,
            // so both see the same iuiTo.
            RedoPostingNotesIfNeeded(item, detailFrom, ref uItemTo, ref uItemExTo, ref result);
            if (result.ReturnCode == ClrReturnCode.Error)
            {
                result.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                extraMessage += result.Message;
            }
            UndoRedepositIfNeeded(item, detailFrom, ref uItemTo, ref uItemExTo, ref uAccountTo, ref result);
            if (result.ReturnCode == ClrReturnCode.Error)
            {
                result.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                extraMessage += result.Message;
            }
            // Moving into LateReturns deletes the item's letters that are not yet generated.
            if (uItemTo.ItemStatus == EItemStatus.LateReturns)
            {
                item.DeleteNonGeneratedLetters(detailFrom);
            }
            // Leaving Completed reopens the current account through UndoClosedStatus before the
            // save.
            if (detailFrom.ItemStatus == EItemStatus.Completed)
            {
                item.UndoClosedStatus(detailFrom.CurrentAccount.ItemAccountID);
            }
            // The processed flag and review order are saved in the same Update as the new status.
            uItemExTo.Processed = true;
            uItemExTo.ReviewOrder = 1L;
            item.Update(uItemTo, uItemExTo);
            // Keeps SuccessButReportMessage when an earlier step downgraded an Error, and sets
            // Success otherwise. The message is the action text followed by any collected step
            // messages.
            if (result.ReturnCode != ClrReturnCode.SuccessButReportMessage)
            {
                result.ReturnCode = ClrReturnCode.Success;
            }
            result.Message = completedMsg + ". " + extraMessage;
            // ItemCategoryID.Value throws when the item has no category, and the caller's catch
            // reports that.
            log.LogItemAudit(item.ItemIdentifier, auditType, detailFrom.ItemCategoryID.Value, result.Message);
        }

        /// <summary>
        /// Moves an item to the business unit named in iuiTo.ItemCategoryID. It undoes a redeposit,
        /// replaces the target status when the new unit lacks it, rebuilds notes, then runs
        /// item.Reassign for each account. With no accounts, or when any account was adjusted or
        /// needs no adjustment, iuiTo gets the new status and result becomes Success; otherwise
        /// result is Error. It does not call item.Update itself; the Reassign action saves iuiTo
        /// afterwards.
        /// </summary>
        private void Reassign(X9Item item, ItemDetail detailFrom, ItemAdjustmentInfo iai, DBLogger log, ref ItemUpdateInfo iuiTo, ref ItemUpdateExInfo iuiExTo, ref ItemAccountInfo updateAccountTo, string completedMsg, EAuditType auditType, ref ClrResult result)
        {
            // Without a target category nothing is moved, and the throw reaches the caller's
            // catch.
            if (iuiTo == null || !iuiTo.ItemCategoryID.HasValue)
            {
                throw new Exception("Item category is null.  Item not assigned");
            }
            // Set first so the review order goes with whatever update the caller makes.
            iuiExTo.ReviewOrder = 1L;
            string extraResultMessage = "";
            UndoRedepositIfNeeded(item, detailFrom, ref iuiTo, ref iuiExTo, ref updateAccountTo, ref result);
            if (result.ReturnCode == ClrReturnCode.Error)
            {
                result.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                extraResultMessage = result.Message;
            }

            // buFrom is the item's current unit and buTo the target. Both are resolved after the
            // redeposit undo, whose batch adjustment already used them by id.
            BusinessUnit buFrom = X9Settings.GetBusinessUnit(detailFrom.ItemCategoryID.Value);
            BusinessUnit buTo = X9Settings.GetBusinessUnit(iuiTo.ItemCategoryID.Value);
            // A target status that is missing, or not a sub-queue of the new unit, is replaced by
            // Research and logged. Example: TargetItemStatus Hold going to a unit without Hold
            // becomes Research.
            if (!iai.TargetItemStatus.HasValue || !buTo.SubQueues.Contains((int)iai.TargetItemStatus.Value))
            {
                log.LogItemInformationMessage(item.ItemIdentifier, auditType, buTo.ItemCategoryID, string.Format("Changing item status from {0} to {1} because {0} is not valid for {2}.  Changing to Research.", iai.TargetItemStatus, EItemStatus.Research, buTo.BusinessUnitName));
                iai.TargetItemStatus = EItemStatus.Research;
            }

            RedoPostingNotesIfNeeded(item, detailFrom, ref iuiTo, ref iuiExTo, ref result);
            if (result.ReturnCode == ClrReturnCode.Error)
            {
                result.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                extraResultMessage = result.Message;
            }

            bool noAccountStyle = false;

            EAdjustType adjustResult = EAdjustType.None;
            string adjustResultMessage = "";
            // noAccountStyle becomes true when the item has no accounts, or when any one account's
            // call succeeds or ends in None, LowerInterest or FromInterest. One allowed account is
            // enough, so a refused account among several does not stop the move.
            if (detailFrom.ItemAccounts.Count == 0)
            {
                noAccountStyle = true;
            }
            else
            {
                foreach (ItemAccountInfo account in detailFrom.ItemAccounts)
                {
                    bool isTest = true;

                    // The shared iai is refilled for each account. After the loop it holds the
                    // last account's values, and adjustResult and its message are also the last
                    // account's.
                    iai.MemberAccount = account.AccountNum;
                    iai.ItemAccountID = account.ItemAccountID;
                    iai.AccountType = account.AccountType;
                    iai.AccountSubType = account.AccountSubType;
                    iai.AccessNumber = account.AccessNumber;
                    iai.Amount = account.Amount ?? 0m;
                    iai.FeeAmount = account.FeeAmount;
                    iai.IsPosted = account.IsPosted;
                    bool adjusted = item.Reassign(iai, buFrom, buTo, true, out adjustResult, out adjustResultMessage, isTest, true);

                    // Interest-related outcomes delete the account's letters that are not yet
                    // generated.
                    if (adjustResult == EAdjustType.LowerInterest || adjustResult == EAdjustType.FromInterest)
                    {
                        item.DeleteNonGeneratedLetters(account);
                    }
                    if (adjusted || adjustResult == EAdjustType.None || adjustResult == EAdjustType.LowerInterest || adjustResult == EAdjustType.FromInterest)
                    {
                        noAccountStyle = true;
                    }
                }
            }
            

            // A target unit with an account type is recorded as the original category.
            // CloseItemAccounts may later use it to move a closed item back.
            if (!string.IsNullOrWhiteSpace(buTo.AccountType))
            {
                iuiTo.OriginalItemCategoryID = buTo.ItemCategoryID;
            }
            if (noAccountStyle)
            {
                // Items leaving redeposit keep the status the caller set. Others become Unmatched
                // when they land in the savings-and-checking queue with no match account, or with
                // the NoAccountIn937 or ManuallyMovedToExceptions rule; otherwise they become
                // Research.
                if (detailFrom.ItemStatus != EItemStatus.Redeposits)
                {
                    if (buTo.BusinessQueue.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID && (string.IsNullOrEmpty(detailFrom.MatchAccountNumber) || detailFrom.RoutingRule == ERoutingRule.NoAccountIn937 || detailFrom.RoutingRule == ERoutingRule.ManuallyMovedToExceptions))
                    {
                        iuiTo.ItemStatus = EItemStatus.Unmatched;
                    }
                    else
                    {
                        iuiTo.ItemStatus = EItemStatus.Research;
                    }
                }
                // Without a completedMsg, as for the Reassign action, the message names the source
                // and target queues. Either way any collected step message is appended.
                if (string.IsNullOrEmpty(completedMsg))
                {
                    result.Message = string.Format("Transferred from {0} to {1}. {2}", buFrom.BusinessQueue.Name, buTo.BusinessQueue.Name, extraResultMessage);
                }
                else
                {
                    result.Message = completedMsg + ". " + extraResultMessage;
                }
                if (result.ReturnCode != ClrReturnCode.SuccessButReportMessage)
                {
                    result.ReturnCode = ClrReturnCode.Success;
                }
                // Two audit entries are written, one under the caller's audit type and one as
                // Adjustment.
                log.LogItemAudit(item.ItemIdentifier, auditType, detailFrom.ItemCategoryID.Value, "Success. " + result.Message);
                log.LogItemAudit(item.ItemIdentifier, EAuditType.Adjustment, detailFrom.ItemCategoryID.Value, result.Message);
            }
            else
            {
                // A refused move reports Error with the last account's adjustment outcome. An
                // unmatched item gets a message saying it is still unmatched instead of the
                // adjustment text.
                if (detailFrom.ItemStatus == EItemStatus.Unmatched)
                {
                    result.Message = string.Format("Item not transferred from {0} to {1}. {2} not adjusted because item is still unmatched.", buFrom.BusinessQueue.Name, buTo.BusinessQueue.Name, adjustResult);
                }
                else
                {
                    result.Message = string.Format("Item not transferred from {0} to {1}. {2} not adjusted. {3} ", buFrom.BusinessQueue.Name, buTo.BusinessQueue.Name, adjustResult, adjustResultMessage);
                }
                result.ReturnCode = ClrReturnCode.Error;
                log.LogErrorMessage(item.ItemIdentifier, auditType, detailFrom.ItemCategoryID.Value, result.Message);
            }
        }

        public ClrResult AddPostingNote(ClrUser user, ClrItemIdentifier iid, string message)
        {
            return new ClrResult() { ReturnCode = ClrReturnCode.NotImplemented, Message = "You will be able to add posting notes" };

        }
        public ClrResult AddInformationNote(ClrUser user, ClrItemIdentifier iid, string message)
        {
            return new ClrResult() { ReturnCode = ClrReturnCode.NotImplemented, Message = "You will be able to add informational notes" };
        }


        /// <summary>
        /// Reports the first problem found. The accounting service is checked only when SOA is
        /// enabled, and before maintenance, so a service outage is reported ahead of a maintenance
        /// window. With neither problem the result is Success with "System is running".
        /// </summary>
        public ClrResult SystemStatus()
        {
            ClrResult ret = new ClrResult();
            ret.ReturnCode = ClrReturnCode.Success;
            ret.Message = "System is running";
            if (X9Settings.EnableSOA && !X9ServerGlobals.IsAccountingServiceRunning)
            {
                ret.ReturnCode = ClrReturnCode.ExternalServiceIsDown;
                ret.Message = "SOA system is down";
                return ret;
            }

            if (X9Maintain.IsDoingMaintenance())
            {
                ret.ReturnCode = ClrReturnCode.DatabaseIsDown;
                ret.Message = "System is doing maintenance";
                return ret;
            }

            ret.ReturnCode = ClrReturnCode.Success;

            return ret;
        }

        /// <summary>
        /// Builds a posting note for one account from stored detail: the amount, account number and
        /// bank come from the account, and the check data from the item. A null target status gives
        /// Completed. The return reason is its first character, or a space when missing:
        /// ReturnReasonChar "A" gives 'A', and null or "" gives ' '.
        /// </summary>
        public string CreatePostingNote(X9Item item, ItemDetail detailFrom, ItemAccountInfo account, EItemStatus? statusTo, DateTime? depositDate)
        {
            ItemNoteParts parts = new ItemNoteParts();
            parts.ItemAmount = account.Amount ?? 0m;
            parts.DepositAccount = account.AccountNum;
            parts.BankName = account.BankName;
            parts.ItemStatus = statusTo == null ? EItemStatus.Completed : statusTo.Value;
            parts.RRN = detailFrom.RRN;
            parts.CheckAccount = detailFrom.AccountNumber;
            parts.CheckNumber = detailFrom.CheckNumber;
            parts.SequenceNum = detailFrom.SequenceNum;
            parts.ReturnReasonCode = !string.IsNullOrEmpty(detailFrom.ReturnReasonChar) ? detailFrom.ReturnReasonChar[0] : ' ';
            parts.DepositDate = depositDate;
            return item.CreatePostingNote(parts);
        }

        /// <summary>
        /// Builds a posting note from client-supplied account data, as AddItemAccount and
        /// UpdateItemAccount send it. The status is always Research, and only the bank name comes
        /// from the stored account record.
        /// </summary>
        public string CreatePostingNote(X9Item item, ClrAccountInfo info, ItemAccountInfo accountInfo)
        {
            ItemNoteParts parts = new ItemNoteParts();
            parts.ItemAmount = info.Amount ?? 0m;
            parts.DepositAccount = info.Account;
            parts.BankName = accountInfo.BankName;
            parts.ItemStatus = EItemStatus.Research;
            parts.RRN = info.RRN;
            parts.CheckAccount = info.CheckAccount;
            parts.CheckNumber = info.CheckNumber;
            parts.SequenceNum = info.SequenceNum;
            parts.ReturnReasonCode = !string.IsNullOrEmpty(info.ReturnReasonCode) ? info.ReturnReasonCode[0] : ' ';
            parts.DepositDate = info.DepositDate;
            return item.CreatePostingNote(parts);
        }

        /// <summary>
        /// Adds a deposit account to a return item after the accounting service confirms the
        /// account exists. The item is marked processed before the lookup, so an account that is
        /// not found still leaves the item processed. A found account is stored with the business
        /// unit for its account type, plus a posting note for the savings-and-checking type. The
        /// result is SuccessButReportMessage with a summary.
        /// </summary>
        public ClrResult AddItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info)
        {
            ClrResult ret = new ClrResult();
            DBLogger log = new DBLogger("Add Item Account", user.UserID);
            try
            {
                log.UserID = user.UserID;

                // A missing accounting service throws, and the catch turns that into an "Unable to
                // add" Error.
                AccountingServicesWithRetry soa = X9ServerGlobals.AccountingService;
                if (soa == null)
                {
                    throw new Exception("Accounting services not available");
                }

                X9Item item = new X9Item(X9Settings.ConnectionString, EItemType.ReturnItem, iid.ReturnItemID);
                item.UserID = user.UserID;
                item.Processed(user.UserID);
                BusinessUnit buTo = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                // The inquiry is given the original date and the business day before it, each as
                // YYYYMMDD text. A null Amount makes the nullable-to-decimal cast throw, which
                // ends as the "Unable to add" Error.
                AccountInqResult newAccount = soa.AccountInquiry(item.ItemIdentifier, info.RRN, info.Account, (double)(decimal)info.Amount, info.ChannelName, info.OriginalDate.ToYYYYMMDD(), info.OriginalDate.AddBusinessDays(-1).ToYYYYMMDD(), true);
                if (newAccount.AccountFound)
                {
                    ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                    ItemAccountInfo account = new ItemAccountInfo();
                    AccountingServicesWithRetry.ConvertToAccountInfo(info.Account, newAccount, ref account);
                    // AddAccount returns the new account's id. Setting it on the record makes the
                    // UpdateAccount below fill in that same account.
                    account.ItemAccountID = item.AddAccount(info.Account, info.AccountType, info.AccountSubType, info.Amount ?? 0m);
                    account.FeeAmount = info.FeeAmount;
                    account.BankName = info.BankName;
                    // An account type sent by the client replaces the one the inquiry returned.
                    if (!string.IsNullOrEmpty(info.AccountType))
                    {
                        account.AccountType = info.AccountType;
                    }
                    // Only the savings-and-checking type may carry a fee; for other types a
                    // positive fee sets Error and logs a message. That Error code stays until the
                    // return, while the message is replaced by the added-account summary.
                    if (account.AccountType != buTo.AccountType)
                    {
                        if (info.FeeAmount > decimal.Zero)
                        {
                            ret.ReturnCode = ClrReturnCode.Error;
                            ret.Message = "Account " + info.Account + " cannot have a fee. Saving with no fee.";
                            log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, ret.Message);
                        }
                    }
                    BusinessUnit buForAccount = X9Settings.GetBusinessUnitByAccountType(account.AccountType);
                    // An account type with no configured business unit falls back to the
                    // savings-and-checking category.
                    account.ItemCategoryID = buForAccount == null ? X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID : buForAccount.ItemCategoryID;
                    if (account.AccountType == buTo.AccountType)
                    {
                        account.UpdateNoteInfo.Note = CreatePostingNote(item, info, account);
                    }
                    item.UpdateAccount(account);
                    if (string.IsNullOrEmpty(account.AccountType))
                    {
                        ret.Message = string.Format("Added {0} for {1:C}. {2}-{3}", info.Account, info.Amount, account.AccountType, account.AccessNumber);
                    }
                    else
                    {
                        ret.Message = string.Format("Added {0} for {1:C}. {2}-{3}", info.Account, info.Amount, account.AccountType, account.AccessNumber);
                    }

                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, ret.Message);
                }
                else
                {
                    // An account the service does not know is not added, and the client is asked
                    // to edit the account list.
                    ret.ReturnCode = ClrReturnCode.Error;
                    ret.Message = "Account " + info.Account + " not found. Please edit the account list.";
                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, ret.Message);
                }
            }
            catch (Exception ex)
            {
                ret.ReturnCode = ClrReturnCode.Error;
                ret.Message = "Unable to add " + info.Account;
                log.LogErrorMessage(ex);
            }

            return ret;
        }

        /// <summary>
        /// Updates one stored account of a return item. The account id must be positive. A changed
        /// account number is checked with the accounting service first and refused if not found.
        /// The close and charged-off statuses, amount, fee and type come from the client, and the
        /// savings-and-checking type gets a rebuilt posting note. The item is marked processed
        /// before any account change.
        /// </summary>
        public ClrResult UpdateItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info)
        {
            ClrResult ret = new ClrResult();
            DBLogger log = new DBLogger("Update Item Account", user.UserID);
            try
            {
                log.UserID = user.UserID;

                if (info.ItemAccountID <= 0)
                {
                    throw new Exception("ItemAccountID not set");
                }
                // A number change without a number throws before anything is written.
                if (info.ChangeAccountNum && string.IsNullOrEmpty(info.Account))
                {
                    throw new Exception("Changing account number, but account not set");
                }
                // A null account number becomes empty, so the messages and the posting note get
                // text instead of null.
                if (info.Account == null)
                {
                    info.Account = "";
                }

                X9Item item = new X9Item(X9Settings.ConnectionString, EItemType.ReturnItem, iid.ReturnItemID);
                item.UserID = user.UserID;
                item.Processed(user.UserID);

                ItemAccountInfo account = new ItemAccountInfo();
                account.BankName = info.BankName;

                // SuccessButReportMessage is the default result. Only a failed inquiry replaces it
                // before the write.
                ret.ReturnCode = ClrReturnCode.SuccessButReportMessage;
                BusinessUnit buTo = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                if (info.ChangeAccountNum)
                {
                    AccountingServicesWithRetry soa = X9ServerGlobals.AccountingService;
                    if (soa == null)
                    {
                        throw new Exception("Accounting services not available");
                    }

                    // A null Amount counts as 0 for the inquiry; in AddItemAccount the same null
                    // makes the cast throw.
                    AccountInqResult newAccount = soa.AccountInquiry(item.ItemIdentifier, info.RRN, info.Account, (double)(info.Amount ?? 0m), info.ChannelName, info.OriginalDate.ToYYYYMMDD(), info.OriginalDate.AddBusinessDays(-1).ToYYYYMMDD(), true);
                    if (newAccount.AccountFound)
                    {
                        AccountingServicesWithRetry.ConvertToAccountInfo(info.Account, newAccount, ref account);
                    }
                    else
                    {
                        ret.ReturnCode = ClrReturnCode.Error;
                        ret.Message = "Account " + info.Account + " not found. Please edit the account list.";
                        log.LogInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, ret.Message);
                        return ret;
                    }
                }

                // Choosing a new target close status also reopens the account's split close
                // status.
                if (info.TargetCloseStatus != null)
                {
                    account.TargetCloseStatus = (ECloseStatus)info.TargetCloseStatus.Value;
                    account.SplitCloseStatus = ECloseStatus.NotClosed;
                }
                if (info.ChargedOffStatus != null)
                {
                    account.ChargedOffStatus = (EChargedOffStatus)info.ChargedOffStatus.Value;
                }
                account.ItemAccountID = info.ItemAccountID;
                account.FeeAmount = info.FeeAmount;
                account.Amount = info.Amount;
                // The type and subtype change together, and only when a type is sent.
                if (!string.IsNullOrEmpty(info.AccountType))
                {
                    account.AccountType = info.AccountType;
                    account.AccountSubType = info.AccountSubType;
                }
                if (account.AccountType == buTo.AccountType)
                {
                    account.UpdateNoteInfo.Note = CreatePostingNote(item, info, account);
                }
                item.UpdateAccount(account);
                // The access number is filled only by the inquiry, so updates without a number
                // change get the short message.
                if (string.IsNullOrEmpty(account.AccountType) || string.IsNullOrEmpty(account.AccessNumber))
                {
                    ret.Message = string.Format("Updated {0} for {1:C}", info.Account, info.Amount);
                }
                else
                {
                    ret.Message = string.Format("Updated {0} for {1:C}. {2}-{3}", info.Account, info.Amount, account.AccountType, account.AccessNumber);
                }
                log.LogInformationMessage(item.ItemIdentifier, EAuditType.ManualGeneralItem, info.ItemCategoryID, ret.Message);
            }
            catch (Exception ex)
            {
                ret.ReturnCode = ClrReturnCode.Error;
                ret.Message = "Unable to update account " + info.Account;
                log.LogErrorMessage(ex);
            }

            return ret;
        }

        /// <summary>
        /// Closes an item's accounts one at a time using each account's target close status. A
        /// status whose adjustment is Fee posts a member adjustment through the accounting service;
        /// any other status just records the split close status. Accounts of another known type
        /// that have an access number are skipped on split items. Outside the savings-and-checking
        /// category, DDA accounts with an UNKNOWN target are skipped too. Afterwards any accounts
        /// still open can trigger routing, and split items are checked by PostCloseForSplits.
        /// </summary>
        private ClrResult CloseItemAccounts(ItemDetail detailFrom, X9Item item, ItemUpdateInfo uItemTo, ItemUpdateExInfo uItemExTo)
        {
            int? OverrideBOFDSequence = null;
            ClrResult ret = new ClrResult();
            DBLogger log = new DBLogger("Close Item Accounts", uItemTo.UserID);
            try
            {
                // The result starts as Error, so an item whose accounts are all skipped reports
                // that nothing was closed.
                ret.ReturnCode = ClrReturnCode.Error;
                ret.Message = "Accounts were not closed";

                log.UserID = uItemTo.UserID;
                // ItemCategoryID.Value throws for an item without a category, which the catch
                // reports as "Unable to close item".
                BusinessUnit buFrom = X9Settings.GetBusinessUnit(detailFrom.ItemCategoryID.Value);
                if (buFrom == null)
                {
                    throw new Exception("Item category not set");
                }
                // numOpenAccounts counts the open accounts seen so far, minus the ones closed, so
                // accounts later in the list are not yet included. Example: with two open accounts
                // that both close, the first sees 1 and gets Completed and the count drops to 0,
                // then the second sees 1 again. A skipped open account still adds to the count.
                int numOpenAccounts = 0;
                ret.Message = "Accounts were not closed.  Account type must be " + buFrom.AccountType;
                foreach (ItemAccountInfo accountFrom in detailFrom.ItemAccounts)
                {
                    ItemAccountInfo updateAccount = new ItemAccountInfo();
                    updateAccount.ItemAccountID = accountFrom.ItemAccountID;
                    if ((accountFrom.SplitCloseStatus ?? ECloseStatus.NotClosed) == ECloseStatus.NotClosed)
                    {
                        ++numOpenAccounts;
                    }
                    // An unconfigured account type only triggers a warning; the account is then
                    // closed as if it had buFrom's type.
                    bool knownAccountType = !string.IsNullOrEmpty(accountFrom.AccountType) && X9Settings.IsValidAccountType(accountFrom.AccountType);
                    if (!knownAccountType)
                    {
                        log.LogWarningMessage(item.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, $"Account Type ({accountFrom.AccountType}) is not configured in the system, so {accountFrom.AccountNum} will be closed by {buFrom.BusinessUnitName}");
                    }
                    if (buFrom.AccountType != null && !string.IsNullOrEmpty(accountFrom.AccountType) && knownAccountType && buFrom.AccountType != accountFrom.AccountType 
                        && !string.IsNullOrEmpty(accountFrom.AccessNumber))
                    {
                        if (detailFrom.IsSplit == true)
                        {
                            continue;
                        }
                        if (detailFrom.ItemCategoryID != X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
                        {
                            if (accountFrom.AccountType == "DDA" && accountFrom.TargetCloseStatus == ECloseStatus.UNKNOWN)
                            {
                                continue;
                            }
                        }
                    }
                    // On the Fee path this account is saved as the current account before the
                    // adjustment runs.
                    uItemExTo.CurrentAccount = accountFrom.AccountNum;
                    EAdjustType adjust = EAdjustType.None;
                    ItemAdjustmentInfo iai = new ItemAdjustmentInfo();
                    iai.MemberAccount = accountFrom.AccountNum;
                    iai.AccountType = accountFrom.AccountType;
                    iai.AccountSubType = accountFrom.AccountSubType;
                    iai.Amount = accountFrom.Amount ?? 0m;
                    iai.AccessNumber = accountFrom.AccessNumber;
                    iai.RoutingNum = detailFrom.RoutingNum;
                    iai.AccountName = detailFrom.MemberName;
                    iai.OverdrawnStatus = accountFrom.OverdrawnStatus;
                    iai.FeeAmount = accountFrom.FeeAmount;
                    iai.ItemAccountID = accountFrom.ItemAccountID;
                    // The adjustment comes from the close status in buFrom whose id equals the
                    // account's target status. With no target, or no match, it stays None and the
                    // account closes without an adjustment.
                    foreach (DynCloseStatus cs in buFrom.CloseStatuses)
                    {
                        if (accountFrom.TargetCloseStatus.HasValue && cs.id == (int)accountFrom.TargetCloseStatus.Value)
                        {
                            adjust = cs.Adjust;
                            break;
                        }
                    }

                    // Research while another counted account is still open, Completed otherwise.
                    EItemStatus status = numOpenAccounts > 1 ? EItemStatus.Research : EItemStatus.Completed;
                    bool isResult = false;
                    if (adjust == EAdjustType.Fee)
                    {
                        // Items routed with no account or no access number cannot be fee-adjusted.
                        // The message is set and the account stays open.
                        if (detailFrom.RoutingRule == ERoutingRule.AccountFoundWithNoAccessNumber || detailFrom.RoutingRule == ERoutingRule.NoAccountIn937)
                        {
                            ret.Message = "Member adjustment is not allowed on an item with no account or access number";
                        }
                        else
                        {
                            isResult = true;
                            iai.TargetCloseStatus = accountFrom.TargetCloseStatus;
                            iai.TargetItemStatus = status;
                            // Notes are rebuilt only for an account that has none yet.
                            if (accountFrom.NumNotes == 0)
                            {
                                RedoPostingNotesIfNeeded(item, detailFrom, ref uItemTo, ref uItemExTo, ref ret);
                            }
                            item.Update(uItemExTo);
                            string evalMessage = "Item could not be adjusted and was not closed";
                            try
                            {
                                if (item.MemberAdjustItemSync(iai, buFrom, out OverrideBOFDSequence))
                                {
                                    log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Adjustment, detailFrom.ItemCategoryID, $"Adjusted item");
                                }
                                else
                                {
                                    isResult = false;
                                }
                            }
                            catch(Exception ex)
                            {
                                // Two exception texts get their own messages: a missing access
                                // number, and any text containing "manually handle", which is
                                // passed through as it is.
                                if (ex.Message.Contains("Access number not found"))
                                {
                                    evalMessage = "The item cannot be adjusted and closed because the access number is missing. ";
                                }
                                if (ex.Message.Contains("manually handle"))
                                {
                                    evalMessage = ex.Message;
                                }

                                log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, evalMessage);
                                isResult = false;
                            }

                            // A failed adjustment ends as NotAdjusted with evalMessage as the
                            // message.
                            if (!isResult)
                            {
                                ret.Message = evalMessage;
                                ret.ReturnCode = ClrReturnCode.NotAdjusted;
                            }
                        }
                    }
                    else
                    {
                        // Without a Fee adjustment, the item status and the account's split close
                        // status are written directly.
                        uItemTo.ItemStatus = status;
                        updateAccount.SplitCloseStatus = accountFrom.TargetCloseStatus;
                        item.Update(uItemTo);
                        item.UpdateAccount(updateAccount);
                        isResult = true;
                    }
                    if (isResult)
                    {
                        --numOpenAccounts;
                        ret.Message = string.Format("Closed {0} for {1:c} ({2})", iai.MemberAccount, iai.Amount, accountFrom.TargetCloseStatus.ToString().InsertSpacesBeforeCaps());
                        ret.ReturnCode = ClrReturnCode.Success;
                        log.LogItemAudit(item.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, ret.Message);
                        // A unit without an account type moves a closed non-split item back to the
                        // original category recorded during reassignment.
                        if (string.IsNullOrWhiteSpace(buFrom.AccountType))
                        {
                            if (detailFrom.OriginalItemCategoryID.HasValue && detailFrom.IsSplit == false)
                            {
                                uItemTo.ItemCategoryID = detailFrom.OriginalItemCategoryID;
                                item.Update(uItemTo);
                                log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ManualClose, detailFrom.OriginalItemCategoryID, "Moved closed item back to " + detailFrom.OriginalItemCategoryName);
                            }
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(ret.Message))
                        {
                            ret.Message = string.Format("{0} for {1:c} was not closed", iai.MemberAccount, iai.Amount);
                        }
                        // A failure after an earlier account succeeded turns that Success back
                        // into Error. A NotAdjusted code is kept.
                        if (ret.ReturnCode == ClrReturnCode.Success)
                        {
                            ret.ReturnCode = ClrReturnCode.Error;
                        }
                        log.LogErrorMessage(item.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, ret.Message);
                    }
                }

                // When accounts are still open after a successful close, the item is routed again,
                // at most once per open account. The loop goes on only while routing reports
                // Success and the AccountIsClosedSplit rule, and each pass replaces ret.
                if (ret.ReturnCode == ClrReturnCode.Success && numOpenAccounts > 0)
                {
                    // Routing needs a ClrUser, so one is built from the logger's user id.
                    ClrUser user = new ClrUser();
                    user.UserID = log.UserID ?? -1;
                    for (int i = 0; i < numOpenAccounts; ++i)
                    {
                        if (ret.ReturnCode == ClrReturnCode.Success)
                        {
                            RoutingResult rr = new RoutingResult();
                            ret = RouteItemSync(user, detailFrom.ReturnItemID , true, out rr);
                            if (rr.RoutingRule != ERoutingRule.AccountIsClosedSplit)
                            {
                                break;
                            }
                        }
                    }
                }

                // Split items are logged before and after PostCloseForSplits for tracing.
                if (detailFrom.IsSplit == true)
                {
                    item.LogSplitAccountInfo("Split", "Before Split Close", "Line 2094 in X9ImageClearing.cs");
                    PostCloseForSplits(ref ret, ref item, ref detailFrom, ref log);
                    item.LogSplitAccountInfo("Split", "After Split Close", "Line 2098 in X9ImageClearing.cs");
                }
            }
            catch (Exception ex)
            {
                ret.ReturnCode = ClrReturnCode.Error;
                ret.Message = "Unable to close item";
                log.LogErrorMessage(ex, detailFrom.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, ret.Message);
            }
            return ret;
        }

        /// <summary>
        /// Method to determine if all split accounts have been closed, and if they have we go ahead 
        /// and move the item to the last business queue, otherwise do nothing
        /// </summary>
        /// <param name="result"></param>
        /// <param name="item"></param>
        /// <param name="detailFrom"></param>
        /// <param name="log"></param>
        private void PostCloseForSplits(ref ClrResult result, ref X9Item item, ref ItemDetail detailFrom, ref DBLogger log)
        {
            int numOpenAccounts = 0;
            try
            {
                // Accounts are reloaded from the store instead of read from detailFrom, so closes
                // made earlier in this request are counted. An empty list throws and is reported
                // as a routing error.
                var accounts = item.GetAccounts(new List<EItemDetailField>() { EItemDetailField.AccountDefaultinfo });
                if (accounts == null || accounts.Count == 0)
                {
                    throw new Exception("No accounts found when revieing close status for splits");
                }
                StringBuilder entireAccountListString = new StringBuilder();
                StringBuilder openAccountListString = new StringBuilder();
                foreach (var acct in accounts)
                {
                    string acctString = $"{acct.AccountNum}({acct.SplitCloseStatus ?? ECloseStatus.NotClosed}) ";
                    if ((acct.SplitCloseStatus ?? ECloseStatus.NotClosed) == ECloseStatus.NotClosed)
                    {
                        numOpenAccounts += 1;
                        openAccountListString.Append(acctString);
                    }
                    entireAccountListString.Append(acctString);
                }
                // The last split category is read from the item and stored on detailFrom; its
                // LastSplitCategoryName then appears in the log and the messages.
                detailFrom.LastSplitCategoryID = item.GetLastSplitCategoryID();

                log.TechyInfo = $"LastSplitCategory:{detailFrom.LastSplitCategoryName} Accounts:{entireAccountListString}";
                log.ForceTechyInfo = true;

                // A failed close only gets a note appended, and open accounts get their list
                // appended. The item moves only when every account is closed.
                if (result.ReturnCode != ClrReturnCode.Success)
                {
                    result.Message = $"{result.Message} (Split routing not completed)";
                }
                else if (numOpenAccounts > 0)
                {
                    result.Message = $"{result.Message} (Accounts still open: {openAccountListString.ToString()})";
                }
                else
                {
                    // The last split category is set to -1 on the extended record, and the
                    // reservation is released on both records. A positive last category routes the
                    // item to it as Research and starts the benchmark matching the security,
                    // overdrawn or business default unit. Otherwise the item is Completed.
                    ItemUpdateExInfo exInfo = new ItemUpdateExInfo();
                    exInfo.Reservation = EReservation.NoRequirement;
                    exInfo.LastSplitCategoryID = -1;
                    ItemUpdateInfo info = new ItemUpdateInfo();
                    info.Reservation = EReservation.NoRequirement;
                    if (detailFrom.LastSplitCategoryID > 0)
                    {
                        info.ItemCategoryID = detailFrom.LastSplitCategoryID;
                        info.ItemStatus = EItemStatus.Research;

                        if (detailFrom.LastSplitCategoryID == X9Settings.RoutingRules.SecurityItemCategoryID)
                        {
                            item.ItemBenchmarkStart(EBenchmarkType.Security);
                        }
                        else if (detailFrom.LastSplitCategoryID == X9Settings.RoutingRules.OverdrawnAccountsItemCategoryID)
                        {
                            item.ItemBenchmarkStart(EBenchmarkType.OverdrawnAccounts);
                        }
                        else if (detailFrom.LastSplitCategoryID == X9Settings.RoutingRules.BusinessDefaultItemCategoryID)
                        {
                            item.ItemBenchmarkStart(EBenchmarkType.Research);
                        }
                        result.Message = "Split accounts closed, then routed to " + detailFrom.LastSplitCategoryName;
                        result.ReturnCode = ClrReturnCode.Success;
                    }
                    else
                    {
                        info.ItemStatus = EItemStatus.Completed;
                    }
                    item.Update(info, exInfo);
                }
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = $"Split accounts closed, but error routing to {detailFrom.LastSplitCategoryName}";
                log.LogErrorMessage(ex, detailFrom.ItemIdentifier, EAuditType.ManualClose, detailFrom.ItemCategoryID, result.Message);
            }
        }

        /// <summary>
        /// Public entry for closing an item's accounts. It loads detail, requires a reservation,
        /// marks the change as manual and delegates to the private CloseItemAccounts, whose result
        /// it returns.
        /// </summary>
        public ClrResult CloseItemAccounts(ClrUser user, ClrItemIdentifier iid)
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger("Close Item Accounts", user.UserID);
            // The item is built outside the try so the catch can log with its identifier.
            X9Item item = new X9Item(X9Settings.ConnectionString, EItemType.ReturnItem, iid.ReturnItemID);
            try
            {
                log.UserID = user.UserID;
                ItemDetail detailFrom = item.GetDetail(null);
                if (detailFrom == null)
                {
                    result.ReturnCode = ClrReturnCode.Error;
                    result.Message = "Item detail not found";
                    return result;
                }

                ItemUpdateInfo info = new ItemUpdateInfo();
                info.UserID = user.UserID;
                info.Reservation = EReservation.RequireReservation;

                ItemUpdateExInfo infoEx = new ItemUpdateExInfo();
                infoEx.UserID = user.UserID;
                info.Reservation = EReservation.RequireReservation;
                infoEx.ManuallyProcessed = true;
                result = CloseItemAccounts(detailFrom, item, info, infoEx);
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Unable to close item (outside message)";
                log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.ManualClose, null, result.Message);
            }
            return result;
        }


        private void RouteItemAsync(ClrUser user, long? returnItemID)
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger("Route Item Sync", user.UserID);
            ItemIdentifier iid = new ItemIdentifier(EItemType.ReturnItem, returnItemID);
            try
            {
                X9Item item = new X9Item(X9Settings.ConnectionString, EItemType.ReturnItem, returnItemID);
                ItemUpdateInfo info = new ItemUpdateInfo();
                info.UserID = user.UserID;
                info.Reservation = EReservation.NoRequirement;
                info.ItemCategoryID = X9Settings.RoutingRules.WaitingItemCategoryID;
                item.Update(info);
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Unable to route item asynchronously";
                log.LogErrorMessage(ex, iid, EAuditType.ManualException, null, result.Message);
            }
        }

        /// <summary>
        /// Runs the routing engine on a return item and maps its rule to a ClrResult.
        /// AccountNotFoundInSystem, AccountIsClosed, GeneralReview, AccountLookupError and
        /// GeneralError become Error, with the rule name before the message; every other rule is
        /// Success. Example: GeneralReview with message "x" gives "GeneralReview. x". rr is set
        /// before the try, so callers get a non-null RoutingResult even after an exception.
        /// </summary>
        private ClrResult RouteItemSync(ClrUser user, long? returnItemID, bool autoClose, out RoutingResult rr)
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger("Route Item Sync", user.UserID);
            ItemIdentifier iid = new ItemIdentifier(EItemType.ReturnItem, returnItemID);
            rr = new RoutingResult();
            try
            {
                X9Routing routing = new X9Routing();
                rr = routing.RouteItemSync(user.UserID, returnItemID, autoClose, true);
                if (rr.RoutingRule == ERoutingRule.AccountNotFoundInSystem || rr.RoutingRule == ERoutingRule.AccountIsClosed
                    || rr.RoutingRule == ERoutingRule.GeneralReview || rr.RoutingRule == ERoutingRule.AccountLookupError
                    || rr.RoutingRule == ERoutingRule.GeneralError)
                {
                    result.ReturnCode = ClrReturnCode.Error;
                    result.Message = rr.RoutingRule.ToString() + ". " + rr.Message;
                }
                else
                {
                    result.ReturnCode = ClrReturnCode.Success;
                    result.Message = rr.Message;
                }
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Unable to route item synchronously";
                log.LogErrorMessage(ex, iid, EAuditType.ManualException, null, result.Message);
            }
            return result;
        }

        /// <summary>
        /// Creates an item from paper capture data and routes it. match true is for an unknown
        /// deposit account, which ReMatch looks up. match false requires the account and stores it
        /// as an unmatched match account. Routing auto-closes only in the match case. The result
        /// carries the new item's id, plus its status and category when routing set both.
        /// </summary>
        public ClrResult AddPaperItem(ClrUser user, ClrPaperItemInfo info, bool match)
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger("Add Paper Item", user.UserID);
            ItemIdentifier iid = new ItemIdentifier();
            try
            {
                // Each mode refuses the opposite input before anything is created, naming the
                // other entry point.
                if (match)
                {
                    if (!string.IsNullOrEmpty(info.DepositAccountNum))
                    {
                        result.Message = "When the Deposit Account Number is known, please use Transfer to Research instead.";
                        result.ReturnCode = ClrReturnCode.Error;
                        return result;
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(info.DepositAccountNum))
                    {
                        result.Message = "When the Deposit Account Number is not known, please use Match instead.";
                        result.ReturnCode = ClrReturnCode.Error;
                        return result;
                    }
                }

                PaperItemInfo pInfo = new PaperItemInfo();
                pInfo.AuxOnUs = info.AuxOnUs;
                pInfo.BusinessDate = info.BusinessDate;
                // The deposit account is trimmed before saving; the unmatched branch below still
                // stores the untrimmed value from info.
                if (info.DepositAccountNum != null)
                {
                    pInfo.DepositAccountNum = info.DepositAccountNum.Trim();
                }
                pInfo.EndoringSeqNum = info.EndoringSeqNum;
                pInfo.EPC = info.EPC;
                pInfo.FrontImage = info.FrontImage;
                pInfo.GenerateLetter = info.GenerateLetter;
                pInfo.ItemAmount = info.ItemAmount;
                pInfo.OnUs = info.OnUs;
                pInfo.RearImage = info.RearImage;
                pInfo.ReturnReason = info.ReturnReason;
                pInfo.ReturnRef = info.ReturnRef;
                pInfo.RoutingNum = info.RoutingNum;
                pInfo.SourceGeneralLedger = info.SourceGeneralLedger;
                pInfo.DoGLAdjustment = info.DoGLAdjustment;
                pInfo.InformationNote = info.InformationNote;
                pInfo.PaperCaptureFileName = info.OriginalFilename;

                // A missing or non-positive return reference is replaced by a new one before
                // saving.
                if (pInfo.ReturnRef <= 0)
                {
                    pInfo.ReturnRef = GetReturnRefForPaperItem();
                    log.LogItemInformationMessage(iid, EAuditType.ManualPaperCapture, null, "Resetting RRN just before saving new paper item");
                }

                // AddPaperItem fills iid with the new item's identifier, which every later call
                // and log entry uses.
                if (!new ElleDex().AddPaperItem(pInfo, Service.ServiceSettings.m_LoadOptions, out iid))
                {
                    result.Message = "Error adding item";
                    result.ReturnCode = ClrReturnCode.Error;
                    log.LogErrorMessage(iid, EAuditType.ManualPaperCapture, null, result.Message);
                    return result;
                }
                else
                {
                    result.ReturnItemID = iid.ReturnItemID;
                    X9Item item = new X9Item(X9Settings.ConnectionString, iid);
                    if (match)
                    {
                        int? OverrideBOFDSeq;
                        EItemStatus? OverrideItemStatus;
                        EMatchType? OverrideMatchType;
                        string message;
                        item.ReMatch(EAuditType.ManualPaperCapture, false, info.DepositAccountNum, info.BOFDSeqNum, info.EndoringSeqNum, info.BusinessDate, out message, out OverrideBOFDSeq, out OverrideItemStatus, out OverrideMatchType);
                    }
                    else
                    {
                        //  we need to save the account and route information
                        ItemUpdateInfo updateInfo = new ItemUpdateInfo();
                        updateInfo.Reservation = EReservation.NoRequirement;
                        updateInfo.MatchAccountNum = info.DepositAccountNum;
                        updateInfo.MatchType = EMatchType.Unmatched;
                        item.Update(updateInfo);
                    }

                    //
                    //  Route item
                    //
                    bool autoClose = match;
                    RoutingResult rr = new X9Routing().RouteItemSync(user.UserID, iid.ReturnItemID, autoClose, false);
                    // Success needs both a category and a status from routing. The item exists
                    // either way, and the final audit entry is written in both cases.
                    if (rr.ItemCategoryID != null && rr.ItemStatus != null)
                    {
                        BusinessUnit buTo = X9Settings.GetBusinessUnit(rr.ItemCategoryID.Value);
                        result.ItemStatus = (int?)rr.ItemStatus ;
                        result.ItemCategoryID = rr.ItemCategoryID;
                        result.ReturnCode = ClrReturnCode.Success;
                        result.Message = string.Format("Successfully added paper capture item, and moved item to {1} in {0}", buTo.BusinessUnitName, (EItemStatus)result.ItemStatus.Value);
                        log.LogInformationMessage(iid, EAuditType.ManualPaperCapture, rr.ItemCategoryID, result.Message);
                    }
                    else
                    {
                        result.ReturnCode = ClrReturnCode.Error;
                        result.Message = "Item added to the system, but matching and routing was incomplete.";
                        log.LogErrorMessage(iid, EAuditType.ManualPaperCapture, rr.ItemCategoryID, result.Message);
                    }
                    log.LogItemAudit(iid, EAuditType.ManualGeneralItem, rr.ItemCategoryID, "Added paper capture item to system and routed");
                }
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Error with paper item";
                log.LogErrorMessage(ex, iid, EAuditType.ManualPaperCapture, null, result.Message);
            }
            return result;
        }

        /// <summary>
        /// Returns a new return reference from ElleDex, the same call AddPaperItem uses when a
        /// reference is missing.
        /// </summary>
        public long GetReturnRefForPaperItem()
        {
            return ElleDex.GetReturnRef();
        }

        public string GetSourceGeneralLedger()
        {
            return X9Settings.FedGeneralLedger;
        }

        /// <summary>
        /// Checks the accounting service without throwing. A false answer or any exception,
        /// including a null service instance, gives false, and each outcome is logged.
        /// </summary>
        public bool IsSOAHealthy()
        {
            DBLogger log = new DBLogger();
            bool result = false;
            try
            {
                result = X9ServerGlobals.AccountingService.IsSOAHealthy(false);
                if (result)
                {
                    log.LogInformationMessage("SOA is healthy");
                }
                else
                {
                    log.LogErrorMessage("SOA is NOT healthy");
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error checking SOA health at startup");
            }
            return result;
        }

        /// <summary>
        /// Reloads X9Settings. A failure is logged and returned as Error instead of thrown.
        /// </summary>
        public ClrResult ReloadSettings()
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger();
            try
            {
                X9Settings.ReloadSettings(false);
                result.ReturnCode = ClrReturnCode.Success;
                result.Message = "Reloaded settings";
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Unable to reload settings";
                log.LogErrorMessage(ex, result.Message);
            }
            return result;
        }

        /// <summary>
        /// Reloads the business-day calendar as of now and reports the current, earliest and latest
        /// business days it loaded.
        /// </summary>
        public ClrResult ReloadBusinessDays()
        {
            ClrResult result = new ClrResult();
            DBLogger log = new DBLogger();
            try
            {
                X9Calendar.LoadBusinessDays(true, DateTime.Now);
                result.ReturnCode = ClrReturnCode.Success;
                result.Message = $"Reloaded business days. Current:{X9Calendar.CurrentBusinessDayText} Earliest:{X9Calendar.EarliestBusinessDayText} Latest:{X9Calendar.LatestBusinessDayText}";
            }
            catch (Exception ex)
            {
                result.ReturnCode = ClrReturnCode.Error;
                result.Message = "Unable to reload business days";
                log.LogErrorMessage(ex, result.Message);
            }
            return result;
        }

        /// <summary>
        /// Treats an update as a MICR change when an amount is set or any of OnUs, AuxOnUs, EPC and
        /// RoutingNum is non-blank. DoActionItem copies these from the request as sent, so a value
        /// sent unchanged still counts. Example: only OnUs "123" gives true, while all blank with
        /// no amount gives false.
        /// </summary>
        private bool IsMicrChanged(ItemUpdateInfo updatedItem)
        {
            if (updatedItem == null)
            {
                return false;
            }
            if (updatedItem.ItemAmount.HasValue)
            {
                return true;
            }
            if (!string.IsNullOrWhiteSpace(updatedItem.OnUs))
            {
                return true;
            }
            if (!string.IsNullOrWhiteSpace(updatedItem.AuxOnUs))
            {
                return true;
            }
            if (!string.IsNullOrWhiteSpace(updatedItem.EPC))
            {
                return true;
            }
            if (!string.IsNullOrWhiteSpace(updatedItem.RoutingNum))
            {
                return true;
            }
            return false;
        }
    }
}
