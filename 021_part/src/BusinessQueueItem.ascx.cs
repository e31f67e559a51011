/*
 * Shows one item for research in a business queue, lets the user reserve and edit it, and sends
 * review actions for it to the clearing service. DisplayItem drives each view. It stores the item
 * IDs in view state, loads the item row, and decides from role, status, processing state and
 * reservation whether the item is editable. It then hands the loaded ItemDetail to the child
 * controls. ItemDetail and the action list live in Session under keys built from ClientID and
 * ItemID, so ItemID must be set before either is read. SubmitAction compares the child controls'
 * fields with ItemDetail and sends only changed values, then stays on the item, redisplays it in
 * its new queue, moves on through NextItem or raises NavigateBack.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Security;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using static GaltaVia.Globals;
using System;
using X9ImageClearingRef;

/// <summary>
/// All per-view state is kept in ViewState or Session, because each postback builds a new instance
/// of the control; the only field, _x9Item, lasts for one request.
/// </summary>
public class ucBusinessQueueItem : UserControl
{
    #region Controls

    protected Button btnSubmitAction;
    protected DropDownList ddlActions;
    protected RequiredFieldValidator rfvAction;
    protected UpdatePanel pnlActions;
    protected Button btnNext;
    protected Button btnUnlockItem;
    protected Button btnSave;
    protected Button btnBack;
    /// <summary>
    /// Child controls each receive ItemDetail and a read-only flag from this control, and their
    /// Visible state decides which of their fields SubmitAction reads.
    /// </summary>
    protected ucItemImageAndMicr ucItemImageAndMicr;
    protected ucItemUnmatchedResearch ucItemUnmatchedResearch;
    protected ucItemReturnsResearch ucItemReturnsResearch;
    protected ucItemPostingNotes ucItemPostingNotes;
    protected ucItemInformationNotes ucItemInformationNotes;
    protected ucItemAccounts ucItemAccounts;
    protected ucItemIclInformation ucItemIclInformation;
    protected ucItemAddendums ucItemAddendums;
    protected ucItemClearingHistory ucItemClearingHistory;
    protected Panel pnlItemDetails;
    protected ucDBLogDisplay ucDBLogDisplay;
    protected Panel pnlItemLog;

    #endregion

    #region Data Types

    /// <summary>
    /// One entry in the action dropdown and the request SubmitAction sends. ActionId picks the
    /// review action, CloseStatusId is set only for 'Close - status' entries, and
    /// ReassignItemCategoryId only for 'Assign - queue' entries, so SubmitAction tells the variants
    /// apart by which of these is non-null.
    /// </summary>
    protected class ResearchAction
    {
        public int? ActionId { get; set; }

        public int? CloseStatusId { get; set; }

        public int? ReassignItemCategoryId { get; set; }

        public string DisplayText { get; set; }

        #region Perform next action flag

        /// <summary>
        /// Together with EnableNextOperation, decides whether SubmitAction loads the next item
        /// after a successful action. Entries built from business-unit review actions copy that
        /// action's flag, and all others keep the default true.
        /// </summary>
        public bool MoveNext { get; set; }

        public ResearchAction()
        {
            MoveNext = true;
        }

        #endregion
    }

    /// <summary>
    /// Selects which business-unit permission CanEditField checks: General uses AllowEditing, Micr
    /// uses AllowMicrEditing, and Action accepts either. Matching needs AllowEditing and a match
    /// type other than Unmatched, ManualComplete or Complete.
    /// </summary>
    protected enum FieldType
    {
        General,
        Micr,
        Action,
        Matching
    }

    #endregion

    #region Events

    /// <summary>
    /// Raised by ShowError for every message, success notices included; with no subscriber the
    /// message only reaches the audit log.
    /// </summary>
    public event ControlErrorEventHandler ControlErrorHandler;

    /// <summary>
    /// Raised after the Back button recalculates the item summary, and by SubmitAction in place of
    /// moving to the next item when EnableNextOperation is false.
    /// </summary>
    public event EventHandler NavigateBack;

    public string BackButtonText
    {
        get { return (string)ViewState["BackButtonText"]; }
        set { ViewState["BackButtonText"] = value; }
    }

    #endregion

    #region ViewState and Private Properties

    /// <summary>
    /// Unboxing a missing ViewState entry to long throws, so ItemID, ReturnItemID and CreditItemID
    /// must be set by DisplayItem before anything reads them. LoadItemDetail treats values of zero
    /// or below as absent.
    /// </summary>
    protected long ItemID
    {
        get { return (long)ViewState["ItemID"]; }
        set { ViewState["ItemID"] = value; }
    }

    protected long ReturnItemID
    {
        get { return (long)ViewState["ReturnItemID"]; }
        set { ViewState["ReturnItemID"] = value; }
    }

    protected long CreditItemID
    {
        get { return (long)ViewState["CreditItemID"]; }
        set { ViewState["CreditItemID"] = value; }
    }

    /// <summary>
    /// FileID, CLID and BundleID are carried through: every DisplayItem call made from NextItem,
    /// SubmitAction or UnlockItem passes the stored values back, and CLID also narrows the NextItem
    /// search.
    /// </summary>
    protected long? FileID
    {
        get { return (long?)ViewState["FileID"]; }
        set { ViewState["FileID"] = value; }
    }

    protected long? CLID
    {
        get { return (long?)ViewState["CLID"]; }
        set { ViewState["CLID"] = value; }
    }

    protected long? BundleID
    {
        get { return (long?)ViewState["BundleID"]; }
        set { ViewState["BundleID"] = value; }
    }

    /// <summary>
    /// Subqueue the caller expected the item to be in, stored as the int of EItemStatus. After
    /// reserving, DisplayItem makes the item read-only when the loaded status differs, and NextItem
    /// passes this value back when no further item is found.
    /// </summary>
    protected int? ItemStatus
    {
        get { return (int?)ViewState["ItemStatus"]; }
        set { ViewState["ItemStatus"] = value; }
    }

    /// <summary>
    /// The Business Queue the item will go to on navigating to the next item
    /// </summary>
    protected int? ItemCategoryID
    {
        // Not the same as ItemCategoryId below: this is the queue requested by the caller and may
        // be null, while ItemCategoryId is the category of the loaded row.
        get { return (int?)ViewState["ItemCategoryID"]; }
        set { ViewState["ItemCategoryID"] = value; }
    }

    #region Go to Next Item in Previous/Old Item Category

    /// <summary>
    /// Our flag to only go to a previous Business Queue and Item Status on NextButton clicked once
    /// </summary>
    protected bool GoToPreviousQueueOnNextItem
    {
        // Unset reads as false. SubmitAction sets it when it keeps access to an item moved into
        // another queue or subqueue, and NextItem clears it with both Previous values after one
        // use.
        get
        {
            if (ViewState["GoToPreviousQueueOnNextItem"] == null)
                return false;
            return (bool)ViewState["GoToPreviousQueueOnNextItem"];
        }
        set { ViewState["GoToPreviousQueueOnNextItem"] = value; }
    }

    /// <summary>
    /// Previous Business Queue we'll go to on next item 
    /// </summary>
    protected int? PreviousItemCategoryID
    {
        // PreviousItemCategoryID and PreviousItemStatus are captured from ItemCategoryID and
        // ItemStatus only when the flag is first raised, so a second transfer of the same item
        // still remembers the queue the user started in.
        get { return (int?)ViewState["PreviousItemCategoryID"]; }
        set { ViewState["PreviousItemCategoryID"] = value; }
    }

    /// <summary>
    /// Previous Item Status/Subqueue we'll go to
    /// </summary>
    protected int? PreviousItemStatus
    {
        get { return (int?)ViewState["PreviousItemStatus"]; }
        set { ViewState["PreviousItemStatus"] = value; }
    }

    #endregion

    /// <summary>
    /// Built on first use from the three IDs current at that moment and reused for the rest of the
    /// request; a later change to ItemID in the same request does not rebuild it. NextItem reads
    /// the found item's IDs from its ItemIdentifier after calling Next.
    /// </summary>
    public X9ItemClient X9Item
    {
        get
        {
            if (_x9Item == null)
            {
                _x9Item = new X9ItemClient(
                    new ConnectionInfo(ConnectionString),
                    new ItemIdentifier
                    {
                        ForwardItemID = ItemID,
                        CreditItemID = CreditItemID,
                        ReturnItemID = ReturnItemID
                    }
                    );
            }
            return _x9Item;
        }
    }
    X9ItemClient _x9Item;

    /// <summary>
    /// Missing means false, but DisplayItem sets it to true first and clears it only after a
    /// successful reservation that passes the moved-item checks.
    /// </summary>
    protected bool ItemIsReadOnly
    {
        get
        {
            if (ViewState["ItemIsReadOnly"] == null)
                return false;
            return Convert.ToBoolean(ViewState["ItemIsReadOnly"]);
        }
        set { ViewState["ItemIsReadOnly"] = value; }
    }

    /// <summary>
    /// True when DisplayItem received a return ID above zero. Only such items can be edited, get
    /// queue and subqueue criteria in NextItem, and show the research, notes and accounts panels.
    /// </summary>
    protected bool ItemIsReturnItem
    {
        get
        {
            if (ViewState["ItemIsReturnItem"] == null)
                return false;
            return Convert.ToBoolean(ViewState["ItemIsReturnItem"]);
        }
        set { ViewState["ItemIsReturnItem"] = value; }
    }

    /// <summary>
    /// Category of the loaded row, set in DisplayItemDetail, with -1 when the row has none. The
    /// permission checks, CanEditField and LoadActions all key off this value; when no business
    /// unit has that category, CanEditField returns false and LoadActions builds no list.
    /// </summary>
    protected int ItemCategoryId
    {
        get
        {
            if (ViewState["ItemCategoryId"] == null)
                return -1;
            return Convert.ToInt32(ViewState["ItemCategoryId"]);
        }
        set { ViewState["ItemCategoryId"] = value; }
    }

    /// <summary>
    /// Kept in Session under a key such as 'ucItem_42_ItemDetail' for ClientID 'ucItem' and ItemID
    /// 42. The key moves with ItemID, so each item shown has its own entry, and it is null until
    /// DisplayItemDetail stores the row.
    /// </summary>
    protected ItemDetail ItemDetail
    {
        get { return (ItemDetail)Session[ClientID + "_" + ItemID + "_ItemDetail"]; }
        set { Session[ClientID + "_" + ItemID + "_ItemDetail"] = value; }
    }

    /// <summary>
    /// Keyed like ItemDetail. SubmitAction indexes it with the dropdown's selected index, so it
    /// must hold exactly the list LoadActions bound, blank first entry included.
    /// </summary>
    protected List<ResearchAction> ResearchActions
    {
        get { return (List<ResearchAction>)Session[ClientID + "_" + ItemID + "_ResearchActions"]; }
        set { Session[ClientID + "_" + ItemID + "_ResearchActions"] = value; }
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// Defaults to true when unset. When false, an action that finishes raises NavigateBack instead
    /// of loading the next item.
    /// </summary>
    public bool EnableNextOperation
    {
        get
        {
            if (ViewState["EnableNextOperation"] == null)
                return true;
            return (bool)ViewState["EnableNextOperation"];
        }
        set { ViewState["EnableNextOperation"] = value; }
    }

    #endregion

    #region Initialization Events

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);
        // RegisterClientScriptInclude ignores a second registration under the same key, so
        // repeated loads or several instances of this control add the script tag only once.
        Page.ClientScript.RegisterClientScriptInclude("SubmitOnEnter.js", VirtualPathUtility.ToAbsolute("~/js/SubmitOnEnter.js"));
    }

    #endregion

    #region Event Handlers

    #region Buttons

    protected void btnBack_OnClick(object sender, EventArgs e)
    {
        // Update Item Type on exit
        X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.None, inBackground: false,
            fullCalc: false);
        // The summary recalculation runs in the foreground with no grouping and without a full
        // calculation, so the page waits for it before NavigateBack is raised.
        FireNavigateBack();
    }

    protected void btnSave_OnClick(object sender, EventArgs e)
    {
        SaveItem();
    }

    protected void btnNext_OnClick(object sender, EventArgs e)
    {
        // A null review order is passed here; SubmitAction instead passes the current item's
        // ReviewOrder.
        NextItem(null);
    }

    #region Private Methods - Action Buttons

    /// <summary>
    /// Submits the Save action, which SubmitAction finishes without moving on. It then reloads the
    /// row, so later comparisons in IsMicrChanged and SubmitAction see the saved values, and
    /// redraws the image and MICR, returns research and posting notes panels from it.
    /// </summary>
    void SaveItem()
    {
        var action = new ResearchAction
        {
            ActionId = (int) EReviewAction.Save,
            DisplayText = "Save"
        };

        SubmitAction(action);
        ItemDetail = LoadItemDetail(ItemID, ReturnItemID, CreditItemID);
        ucItemImageAndMicr.DisplayImageAndMicr(ItemDetail, !CanEditField(FieldType.Micr));
        ucItemReturnsResearch.DisplayReturnsResearch(ItemDetail, !CanEditField(FieldType.General));
        ucItemPostingNotes.DisplayPostingNotes(X9Item, ItemDetail, !CanEditField(FieldType.General));
    }
    #region More Changes

    protected void ucItemAccounts_OnAccountsUpdated(object sender, EventArgs e)
    {
        // Account edits refresh posting notes and rebuild the action list; pnlActions.Update sends
        // the rebuilt dropdown to the browser during a partial postback.
        ucItemPostingNotes.Refresh();
        LoadActions();
        pnlActions.Update();
    }

    protected void ucItemAccounts_OnCloseClicked(object sender, EventArgs e)
    {
        // A Close with no close status, so SubmitAction first saves the account close statuses
        // through ucItemAccounts and stops if that fails.
        var action = new ResearchAction
        {
            ActionId = (int) EReviewAction.Close,
            DisplayText = "Close"
        };
        SubmitAction(action);
    }

    #endregion
    protected void btnSubmitAction_OnClick(object sender, EventArgs e)
    {
        // Unsaved MICR edits are submitted first as a separate Save, which reloads ItemDetail, and
        // the chosen dropdown action then runs against the saved values. Calling SubmitAction with
        // no argument reads the action from the dropdown.
        if (IsMicrChanged())
            SaveItem();
        SubmitAction();
    }

    #endregion

    #region Validators

    protected void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        // All three server validators hand their checks to the shared Validation helpers.
        Validation.MicrField_OnServerValidate(source, args);
    }

    protected void OnUs_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.OnUs_OnServerValidate(source, args);
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.SqlSafeField_OnServerValidate(source, args);
    }

    #endregion

    #region Logs

    protected void OnReturnReferenceNumberClicked(object sender, EventArgs e)
    {
        // The details panel is hidden with CSS rather than Visible=false, so its markup is still
        // rendered and unsaved entries in its inputs stay on the page while the log for the item's
        // ReturnRef is shown.
        pnlItemDetails.Style.Add("display", "none");
        pnlItemLog.Visible = true;
        ucDBLogDisplay.DisplayLog(ItemDetail.ReturnRef, "Return to Item");
    }

    protected void ucDBLogDisplay_OnBackClicked(object sender, EventArgs e)
    {
        // Undoes both steps of OnReturnReferenceNumberClicked.
        pnlItemDetails.Style.Remove("display");
        pnlItemLog.Visible = false;
    }
    #endregion

    protected void btnUnlockItem_OnClick(object sender, EventArgs e)
    {
        UnlockItem();
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Entry point for showing an item. IDs of zero or below mean the item lacks that kind,
    /// itemCategoryID and itemStatus are the queue and subqueue the caller expects, and
    /// forceReadOnly turns editing off. Any exception is logged and shown as a generic error,
    /// leaving whatever panels were already drawn.
    /// </summary>
    public void DisplayItem(long itemID, long returnItemID, long creditItemID, long? fileID = null, long? clid = null,
        long? bundleID = null, int? itemCategoryID = null, int? itemStatus = null, bool forceReadOnly = false)
    {
        var log = new DBLogger();
        try
        {
            log.Item = new ItemIdentifier
            {
                ForwardItemID = itemID,
                ReturnItemID = returnItemID
            };

            ItemID = itemID;
            ReturnItemID = returnItemID;
            CreditItemID = creditItemID;
            FileID = fileID;
            CLID = clid;
            BundleID = bundleID;
            // Cleared under the new ItemID key; LoadActions rebuilds it further down.
            ResearchActions = null;
            // Start read-only; only a successful reservation below turns editing on.
            ItemIsReadOnly = true;
            ItemIsReturnItem = returnItemID > 0;
            ItemCategoryID = itemCategoryID;
            ItemStatus = itemStatus;

            // Hidden by default and shown only when another user's reservation is old enough.
            btnUnlockItem.Visible = false;
            #region Checking Reserve State of Item

            var itemIdentifier = new ItemIdentifier
            {
                ForwardItemID = itemID,
                ReturnItemID = returnItemID,
                CreditItemID = creditItemID
            };

            // This first load decides whether editing is possible; after a reservation succeeds
            // the row is loaded again, so the moved-item checks see its state after reserving.
            var details = LoadItemDetail(ItemID, ReturnItemID, CreditItemID);

            // Each check below can only turn editing off, so their order changes which messages
            // appear but not the outcome.
            var canEdit = !CurrentUserRole.IsReadOnlyUser;

            #region Remove Access if Item is Pending

            if (details.DynItemStatus.EItemStatus == EItemStatus.Presented)
            {
                ShowError("Item is waiting review.");
                canEdit = false;
            }

            #endregion

            #region Remove Access if in Read Only Mode

            if (forceReadOnly)
            {
                canEdit = false;
            }

            #endregion

            #region Remove Access if is Credit item

            if (!ItemIsReturnItem)
            {
                ShowError("Only return items can be edited.");
                canEdit = false;
            }

            #endregion

            #region Set Access (and check if currently processing if access allowed)

            // A client separate from the cached X9Item, carrying the current user's ID for
            // IsProcessing, Reserve, Accessed and Release.
            var x9Item = new X9ItemClient(ConnectionString, itemIdentifier) { UserID = CurrentUser.UserID };
            if (canEdit)
            {
                canEdit = !x9Item.IsProcessing();

                if (!canEdit)
                    ShowError("Item is currently processing.");
            }

            #region Scheduled for deletion???

            if (canEdit)
            {
                if (details.FlagForDeletion == true)
                {
                    canEdit = false;
                    ShowError("Item will be deleted shortly and no longer can be updated.");
                }
            }

            #endregion

            var connectionInfo = new ConnectionInfo(ConnectionString);
            if (canEdit)
            {
                // A false result keeps the item read-only and leads to the reservation-holder
                // message below.
                if (x9Item.Reserve())
                {
                    details = LoadItemDetail(ItemID, ReturnItemID, CreditItemID);

                    ItemIsReadOnly = false;

                    #region Checks to see if Item was Moved

                    // A changed business queue makes the item read-only unless it now sits in the
                    // Review or UnbalItem subqueue. The redeposit queue lists its items by status in
                    // their own categories, so there only the subqueue check below applies.
                    if (itemCategoryID != null && itemCategoryID != X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
                    {
                        if (details.ItemCategoryID != itemCategoryID)
                        {
                            if (details.ItemStatus != EItemStatus.Research
                                && details.ItemStatus != EItemStatus.Unmatched)
                            {
                                ItemIsReadOnly = true;
                                ShowError("Item is in read-only mode. Business queue changed to " +
                                          details.ItemCategoryName);
                            }
                        }
                    }

                    // Compares the reloaded status, as an int, with the requested subqueue. With
                    // itemStatus 3 and a loaded status whose value is 5, the item turns read-only
                    // and the message names the new status.
                    if (itemStatus != null)
                    {
                        if ((int) details.ItemStatus != itemStatus)
                        {
                            ItemIsReadOnly = true;
                            ShowError("Item is in read-only mode. Subqueue changed to  " +
                                      details.ItemStatus);
                        }
                    }

                    #endregion

                    // Reservations are reported to the tracker here; releases are reported below,
                    // in ReleaseItem and in NextItem.
                    AbandonedItemsTracker.Current.OnItemReserved(details);
                    x9Item.Accessed();
                }
                else
                {
                    ItemIsReadOnly = true;
                    ShowError("Unable to reserve item.");
                }
            }
            else if (!CurrentUserRole.IsReadOnlyUser)
            {
                // Reached when editing was turned off before reserving. Read-only users skip this
                // message.
                ItemIsReadOnly = true;
                ShowError("Item is in read-only mode.");
            }

            if (ItemIsReadOnly || !canEdit)
            {
                // Release is called on every read-only path, including when Reserve was never
                // tried; the reservation is then read back to name whoever holds it.
                x9Item.Release();
                AbandonedItemsTracker.Current.OnItemReleased(x9Item.ItemIdentifier);

                var reservation = X9Reserve.GetReservation(connectionInfo, x9Item.ItemIdentifier);
                var reservationAgeShown = false;

                if (!string.IsNullOrEmpty(reservation.UserName))
                {
                    if (reservation.ReservationDateTime.HasValue)
                    {
                        if (CurrentUserRole.IsAdminUser
                            || CurrentUserRole.IsSuperUser
                            || CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.
                                SavingsAndCheckingItemCategoryID)
                            || CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.
                                SavingsAndCheckingItemCategoryID))
                        {
                            // The age is rounded up to whole minutes, so a reservation 12.3
                            // minutes old shows as 13 minute(s). The unlock button needs canEdit,
                            // which here is still true only when Reserve failed or a moved-item
                            // check made the item read-only, and an unrounded age above
                            // MinutesBeforeManualItemUnlockEnabled.
                            var age = DateTime.UtcNow - reservation.ReservationDateTime.Value.ToUniversalTime();
                            ShowError(
                                $"Item has been reserved by {reservation.UserName} for {(int)Math.Ceiling(age.TotalMinutes)} minute(s)");

                            if (canEdit && (age.TotalMinutes > MinutesBeforeManualItemUnlockEnabled))
                                btnUnlockItem.Visible = true;

                            reservationAgeShown = true;
                        }
                    }
                }

                // Users outside the listed roles, or reservations without a timestamp, are shown
                // only the holder's name.
                if (!reservationAgeShown && !string.IsNullOrEmpty(reservation.UserName))
                {
                    ShowError($"Item is currently reserved by {reservation.UserName}.");
                }
            }

            #endregion

            // DisplayItemDetail must run before LoadActions and CanEditField, since it stores the
            // ItemDetail and ItemCategoryId that both read.
            DisplayItemDetail(details);

            LoadActions();

            ucItemImageAndMicr.DisplayImageAndMicr(details, !CanEditField(FieldType.Micr));
            ucItemAddendums.DisplayAddendums(itemID, returnItemID);

            var logger = new DBLogger("Item");
            // Every view is audited as navigation under the loaded category.
            logger.LogItemInformationMessage(itemIdentifier, EAuditType.Navigation, ItemCategoryId, $"Viewing Item. ({details.ItemContext})");
            DataBind();
            #endregion
        }
        catch (Exception e)
        {
            ShowError("Error displaying item");
            log.LogErrorMessage(e, "Error displaying item");
        }
    }

    /// <summary>
    /// Releases the current item by all three IDs and reports the release to the tracker. Only
    /// X9Exception is caught and shown; any other exception reaches the caller.
    /// </summary>
    public void ReleaseItem()
    {
        var connectionInfo = new ConnectionInfo(ConnectionString);
        var itemIdentifier = new ItemIdentifier
        {
            ForwardItemID = ItemID,
            ReturnItemID = ReturnItemID,
            CreditItemID = CreditItemID
        };

        try
        {
            X9Reserve.ReleaseItem(connectionInfo, itemIdentifier);
            AbandonedItemsTracker.Current.OnItemReleased(itemIdentifier);
        }
        catch (X9Exception ex)
        {
            new DBLogger("Item Detail", CurrentUser.UserID).LogErrorMessage(ex, "Error releasing item.");
            ShowError("Error releasing item " + ex.Result);
        }

    }

    public void NextItem(long? LastReviewOrder)
    {
        // Read-only users search with RequireReservation and all others with RequireNoReservation;
        // CLID narrows the search when set.
        var reviewCriteria = new ReviewCriteria
        {
            Reservation = CurrentUserRole.IsReadOnlyUser ? EReservation.RequireReservation : EReservation.RequireNoReservation,
            LastReviewOrder = LastReviewOrder,
            CLID = CLID
        };

        // Non-return items search without queue or subqueue criteria. Return items stay in the
        // current category and the loaded row's subqueue, or go once to the remembered previous
        // queue; a null PreviousItemStatus becomes the enum's zero value, and ItemDetail must
        // already be loaded.
        if (ItemIsReturnItem)
        {

            #region Go to Next Item in Previous/Old Item Category

            reviewCriteria.ItemCategoryID = GoToPreviousQueueOnNextItem
                ? PreviousItemCategoryID
                : ItemCategoryId;
            reviewCriteria.ItemStatus = GoToPreviousQueueOnNextItem
                ? (EItemStatus) PreviousItemStatus.GetValueOrDefault()
                : ItemDetail.ItemStatus;

            #endregion
        }
        // The tracker drops the current item before Next is asked for another.
        AbandonedItemsTracker.Current.OnItemReleased(X9Item.ItemIdentifier);
        var item = X9Item;
        if (!item.Next(reviewCriteria))
        {
            // When nothing matches, the current item is shown again, forced read-only and with its
            // requested queue and subqueue, and the Next button is hidden.
            ShowError("There are no more items that match your review criteria.");
            DisplayItem(ItemID, ReturnItemID, CreditItemID, FileID, CLID, BundleID, ItemCategoryID, ItemStatus, true);
            btnNext.Visible = false;
        }
        else
        {
            #region Go to Next Item in Previous/Old Item Category

            // The criteria used become the new item's expected queue and subqueue, so
            // DisplayItem's moved-item checks compare against them.
            DisplayItem(item.ItemIdentifier.ForwardItemID.GetValueOrDefault(),
                item.ItemIdentifier.ReturnItemID.GetValueOrDefault(), item.ItemIdentifier.CreditItemID.GetValueOrDefault(),
                FileID, CLID, BundleID, reviewCriteria.ItemCategoryID,
                reviewCriteria.ItemStatus.HasValue ? (int) reviewCriteria.ItemStatus.Value : (int?) null);

            #endregion
        }

        #region Go to Next Item in Previous/Old Item Category

        // Cleared on both paths, so the previous-queue redirect applies to a single NextItem call.
        GoToPreviousQueueOnNextItem = false;
        PreviousItemCategoryID = null;
        PreviousItemStatus = null;

        #endregion
    }

    #endregion

    #region Private Methods

    /// <summary>
    /// Every screen message, success notices included, is written to the audit log against the
    /// current item before it is shown. If building or writing that entry fails, for example when
    /// the IDs are not yet set, the message goes to the error log instead.
    /// </summary>
    private void ShowError(string message)
    {
        var log = new DBLogger("Screen Message");
        log.UserID = CurrentUser.UserID;
        try
        {
            var itemIdentifier = new ItemIdentifier
            {
                ForwardItemID = ItemID,
                ReturnItemID = ReturnItemID,
                CreditItemID = CreditItemID
            };
            log.LogItemInformationMessage(itemIdentifier, EAuditType.General, msg: message);
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, message);
        }

        // Fire event to show error on the top of the page (outside of update panel)
        if (ControlErrorHandler != null)
        {
            var args = new ControlErrorEventArgs(message);
            ControlErrorHandler(this, args);
        }
    }

    void FireNavigateBack()
    {
        if (NavigateBack != null)
            NavigateBack(this, EventArgs.Empty);
    }

    /// <summary>
    /// Grants the action when any of its role flags matches a role the user holds: system admin,
    /// system super user, business user or super user of the item's own category, or user or super
    /// user of the savings-and-checking category. Returns false when none match.
    /// </summary>
    bool UserCanAction(DynReviewAction reviewAction)
    {
        if (reviewAction.AllowSystemAdminUserGroup && CurrentUserRole.IsAdminUser)
            return true;

        if (reviewAction.AllowSystemSuperUserGroup && CurrentUserRole.IsSuperUser)
            return true;

        if (reviewAction.AllowBusinessSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(ItemCategoryId))
            return true;

        if (reviewAction.AllowBusinessUserGroup && CurrentUserRole.IsBusinessUnitUser(ItemCategoryId))
            return true;

        if (reviewAction.AllowSavingsAndCheckingUserGroup && CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        if (reviewAction.AllowSavingsAndCheckingSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        return false;
    }

    /// <summary>
    /// Same six checks as UserCanAction, applied to a queue offered under 'Assign'; the
    /// business-unit checks use the item's current category, not the target queue's.
    /// </summary>
    bool UserCanAssign(BusinessQueue queue)
    {
        if (queue.AllowSystemAdminUserGroup && CurrentUserRole.IsAdminUser)
            return true;

        if (queue.AllowSystemSuperUserGroup && CurrentUserRole.IsSuperUser)
            return true;

        if (queue.AllowBusinessSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(ItemCategoryId))
            return true;
        
        if (queue.AllowBusinessUserGroup && CurrentUserRole.IsBusinessUnitUser(ItemCategoryId))
            return true;

        if (queue.AllowSavingsAndCheckingUserGroup && CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        if (queue.AllowSavingsAndCheckingSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        return false;
    }

    /// <summary>
    /// Same six checks again, for a close status offered as a 'Close - status' entry.
    /// </summary>
    bool UserCanClose(DynCloseStatus closeStatus)
    {
        if (closeStatus.AllowSystemAdminUserGroup && CurrentUserRole.IsAdminUser)
            return true;

        if (closeStatus.AllowSystemSuperUserGroup && CurrentUserRole.IsSuperUser)
            return true;

        if (closeStatus.AllowBusinessSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(ItemCategoryId))
            return true;

        if (closeStatus.AllowBusinessUserGroup && CurrentUserRole.IsBusinessUnitUser(ItemCategoryId))
            return true;

        if (closeStatus.AllowSavingsAndCheckingUserGroup && CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        if (closeStatus.AllowSavingsAndCheckingSuperUserGroup && CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
            return true;

        return false;
    }

    /// <summary>
    /// Three gates in order: neither the user nor the item may be read-only, the user must be a
    /// business user or super user of the item's category or a super user, and the category's
    /// business unit must allow the kind of edit asked for.
    /// </summary>
    protected bool CanEditField(FieldType fieldType)
    {
        if (CurrentUserRole.IsReadOnlyUser || ItemIsReadOnly)
            return false;

        // Check User Queue Permissions
        if (!CurrentUserRole.IsBusinessUnitUser(ItemCategoryId) &&
            !CurrentUserRole.IsBusinessUnitSuperUser(ItemCategoryId) && !IsSuperUser())
            return false;

        // Check Business Unit permissions
        try
        {
            // Single throws when no business unit, or more than one, has this category, and the
            // catch turns both cases into no editing. Example: a unit with AllowEditing true and
            // AllowMicrEditing false gives General and Action true and Micr false.
            var businessUnit = X9Settings.BusinessUnits.Single(bu => bu.ItemCategoryID == ItemCategoryId);
            switch (fieldType)
            {
                case FieldType.General:
                    return businessUnit.AllowEditing;
                case FieldType.Micr:
                    return businessUnit.AllowMicrEditing;
                case FieldType.Action:
                    return (businessUnit.AllowEditing || businessUnit.AllowMicrEditing);
                case FieldType.Matching:
                    // Matching also reads ItemDetail, so it needs the row stored by
                    // DisplayItemDetail.
                    return (businessUnit.AllowEditing && ItemDetail.MatchType != EMatchType.Unmatched &&
                            ItemDetail.MatchType != EMatchType.ManualComplete &&
                            ItemDetail.MatchType != EMatchType.Complete && ItemDetail.MatchType != EMatchType.ManualComplete);
                default:
                    return false;
            }
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Loads the item detail from sqlc
    /// </summary>
    ItemDetail LoadItemDetail(long itemID, long returnItemID, long creditItemID)
    {
        // Fetches a single row by exactly one ID, preferring ItemID, then ReturnItemID, then
        // CreditItemID, and returns null when nothing matches. With ItemID -1 and ReturnItemID 77
        // it filters on ReturnItemID 77; if no ID is above zero no criterion is added.
        var query = NewX9Query();

        var options = new QueryOptions
        {
            Top = 1,
            QueryRows = EQueryRows.All
        };

        var criterion = new List<ItemDetailCriteria>();
        if (itemID > 0)
            criterion.Add(new ItemDetailCriteria(EItemDetailField.ItemID, itemID.ToString(), EFieldOrder.NoOrder));
        else if (returnItemID > 0)
            criterion.Add(new ItemDetailCriteria(EItemDetailField.ReturnItemID, returnItemID.ToString(), EFieldOrder.NoOrder));
        else if (creditItemID > 0)
            criterion.Add(new ItemDetailCriteria(EItemDetailField.CreditItemID, creditItemID.ToString(), EFieldOrder.NoOrder));

        // The item type follows ItemID alone, so any call without a forward ID, including one
        // keyed by credit ID, queries as a return item.
        EItemType itemType = itemID > 0 ? EItemType.ForwardItem : EItemType.ReturnItem;

        var fields = new List<EItemDetailField>
        {
            EItemDetailField.ReturnItemID,
            EItemDetailField.ItemID,
            EItemDetailField.SequenceNum,
            EItemDetailField.LastUpdatedDateTime,
            EItemDetailField.DepositDate,
            EItemDetailField.ItemAmount,
            EItemDetailField.OnUs,
            EItemDetailField.EPC,
            EItemDetailField.ItemAmount,
            EItemDetailField.AuxOnUs,
            EItemDetailField.RoutingNum,
            EItemDetailField.NumAccounts,
            EItemDetailField.ItemStatus,
            EItemDetailField.CreditItemID,
            EItemDetailField.IsSplit,
            EItemDetailField.ReturnReasonChar,
            EItemDetailField.ReturnStatus,
            EItemDetailField.ReturnRef,
            EItemDetailField.MakerName,
            EItemDetailField.CheckDate,
            EItemDetailField.PayeeName,
            EItemDetailField.IsPaperCapture,
            EItemDetailField.MatchType,
            EItemDetailField.MatchAccountNumber,
            EItemDetailField.DepositDate,
            EItemDetailField.CheckNum,
            EItemDetailField.AccountDefaultinfo,
            EItemDetailField.RoutingNum,
            EItemDetailField.CashLetterBusinessDate,
            EItemDetailField.PayorRoutingNum,
            EItemDetailField.MakerName,
            EItemDetailField.ItemCategoryID,
            EItemDetailField.X9CashLetterID,
            EItemDetailField.X9CashLetterID,
            EItemDetailField.ItemCategoryID,
            EItemDetailField.BOFDSequenceNum,
            EItemDetailField.IsSplit,
            EItemDetailField.CLID,
            EItemDetailField.CashLetterBusinessDate,
            EItemDetailField.FlagForDeletion,
            EItemDetailField.IsReserved,
            EItemDetailField.LastUpdatedDateTime,
            EItemDetailField.PayorSequenceNum,
            EItemDetailField.IsSplit,
            EItemDetailField.NumAccounts,
            EItemDetailField.ReviewOrder,
            EItemDetailField.ReturnReason,
            EItemDetailField.IsClosed,
            EItemDetailField.NumPostingNotes,
            EItemDetailField.MicrConf,
            EItemDetailField.MicrConf,
            EItemDetailField.MicrConf,
            EItemDetailField.MicrConf,
            EItemDetailField.MicrConf,
            EItemDetailField.ItemAmount,
            EItemDetailField.ItemChannelID // with ItemChannelShortName, the channel ucItemAccounts sends with an account (AddItemAccount)
        };

        // Loads through this method are audited as navigation.
        options.AuditType = EAuditType.Navigation;

        var results = query.GetItemDetailP(options, criterion, fields, itemType);
        return results.FirstOrDefault();
    }

    void DisplayItemDetail(ItemDetail itemDetail)
    {
        var items = new List<ItemDetail>();
        items.Add(itemDetail);
        // Storing the row and its category first matters: CanEditField, called for each child
        // control below, reads both.
        ItemDetail = itemDetail;
        ItemCategoryId = itemDetail.ItemCategoryID ?? -1;

        // A Completed item shows the unmatched-research and clearing-history panels and hides the
        // editing panels; its matching fields are editable only under FieldType.Matching.
        var isClosed = (itemDetail.ItemStatus == EItemStatus.Completed);
        if (isClosed)
        {
            ucItemReturnsResearch.Visible = false;
            ucItemPostingNotes.Visible = false;
            ucItemInformationNotes.Visible = false;
            ucItemAccounts.Visible = false;
            ucItemClearingHistory.Visible = true;

            ucItemUnmatchedResearch.Visible = true;
            ucItemUnmatchedResearch.DisplayUnmatchedResearch(ItemDetail, !CanEditField(FieldType.General), !CanEditField(FieldType.Matching));
            ucItemClearingHistory.DisplayClearingHistory(ReturnItemID);
        }
        else
        {
            var bu = X9Settings.GetBusinessUnit(ItemCategoryId);
            // Accounting is allowed when the business unit exists and either sets no account type
            // or matches the primary account's type, with its fallback. A unit with type A allows
            // it on an A account and not on a B one.
            var allowAccounting = bu != null &&
                (itemDetail.PrimaryAccount.GetAccountTypeWithFallback() == bu.AccountType
                || string.IsNullOrWhiteSpace(bu.AccountType));

            var allowAccountChanges = bu != null && bu.AllowAccountEditing;

            ucItemReturnsResearch.Visible = true;
            ucItemPostingNotes.Visible = true;
            ucItemInformationNotes.Visible = true;
            ucItemAccounts.Visible = true;
            ucItemClearingHistory.Visible = true;
            ucItemUnmatchedResearch.Visible = false;

            ucItemReturnsResearch.DisplayReturnsResearch(ItemDetail, !CanEditField(FieldType.General));
            // Pass in X9Item instead of a connection string so the ItemIdentifier will be the same.
            ucItemPostingNotes.DisplayPostingNotes(X9Item, ItemDetail, !CanEditField(FieldType.General));
            ucItemInformationNotes.DisplayInformationNotes(X9Item, ItemDetail, !CanEditField(FieldType.General));
            ucItemAccounts.DisplayAccounts(X9Item, ItemDetail, !CanEditField(FieldType.General), allowAccountChanges, allowAccounting);
            ucItemClearingHistory.DisplayClearingHistory(ReturnItemID);
        }

        // Applied after both branches, so a non-return item never shows the research, notes or
        // accounts panels whatever its status, while clearing history stays visible.
        if (!ItemIsReturnItem)
        {
            ucItemReturnsResearch.Visible = false;
            ucItemPostingNotes.Visible = false;
            ucItemInformationNotes.Visible = false;
            ucItemAccounts.Visible = false;
            ucItemUnmatchedResearch.Visible = false;
        }

        // ICL information is shown for every item.
        ucItemIclInformation.DisplayIclInformation(ItemDetail);
    }

    /// <summary>
    /// Loads the review actions into the drop down list
    /// </summary>
    void LoadActions()
    {
        try
        {
            // With no business unit for the category, the list is cleared and the dropdown's
            // source set to null without rebinding.
            var businessUnit = X9Settings.BusinessUnits.FirstOrDefault(bu => bu.ItemCategoryID == ItemCategoryId);
            if (businessUnit == null)
            {
                ResearchActions = null;
                ddlActions.DataSource = null;
                return;
            }

            ResearchActions = new List<ResearchAction>();

            if (businessUnit.ReviewActions != null)
            {
                // Business-unit actions come first, limited to those listed for the item's current
                // subqueue and allowed for the user's roles; each keeps its own MoveNext flag.
                ResearchActions.AddRange(
                    businessUnit.ReviewActions.Where(
                        action =>
                            action.SubQueues.Contains(ItemDetail.ItemStatus) && UserCanAction(action))
                        .Select(
                            action =>
                                new ResearchAction
                                {
                                    ActionId = action.id,
                                    DisplayText = action.Text,
                                    MoveNext = action.MoveNext
                                }));
            }

            #region Close and Assign Actions

            // The review sub-queue is Research, this version's name of the Review sub-queue (as in the moved-item test in DisplayItem).
            var isInReviewSubQueue = ItemDetail.ItemStatus == EItemStatus.Research;
            // Assign entries depend on the subqueues configured for the Reassign action in
            // AllReviewActions, not on the business unit's own action list.
            var isInReassignable = X9Settings.AllReviewActions.GetSubQueues((int) EReviewAction.Reassign).Contains(ItemDetail.ItemStatus);

            if (isInReviewSubQueue)
            {
                var reviewAction = X9Settings.AllReviewActions.
                    SingleOrDefault(a => a.id == (int) EReviewAction.Close);

                // A plain Close is offered when AllReviewActions has no Close definition, or when
                // it has one and the user may use it.
                if ((reviewAction == default(DynReviewAction)) || UserCanAction(reviewAction))
                    ResearchActions.Add(new ResearchAction
                    {
                        ActionId = (int)EReviewAction.Close,
                        CloseStatusId = null,
                        DisplayText = "Close"
                    });
            }

            // One 'Close - status' entry is added per close status the user may use, and only in
            // the Research subqueue.
            if (isInReviewSubQueue && businessUnit.CloseStatuses != null)
                ResearchActions.AddRange(
                    businessUnit.CloseStatuses.Where(status => UserCanClose(status)).Select(
                        status => new ResearchAction
                        {
                            ActionId = (int) EReviewAction.Close,
                            CloseStatusId = status.id,
                            DisplayText = "Close - " + status.Text
                        }));

            #region "Assign" dropdown items

            if (isInReassignable && businessUnit.ReassignQueues != null)
                ResearchActions.AddRange(
                    businessUnit.ReassignQueues.Where(queue => UserCanAssign(queue)).Select(
                        queue => new ResearchAction
                        {
                            ActionId = (int) EReviewAction.Reassign,
                            ReassignItemCategoryId = queue.ItemCategoryID,
                            DisplayText = "Assign - " + queue.FullName
                        }));

            #endregion

            #endregion

            // A blank entry at index 0 gives the dropdown an empty first entry and keeps
            // ResearchActions[i] matched to dropdown entry i for SubmitAction.
            ResearchActions.Insert(0, new ResearchAction());

            ddlActions.DataSource = ResearchActions;
            ddlActions.DataBind();

            // The subqueue's default action, if it has one, is preselected. A default Close with a
            // close status is used only for items that are not split and have at most one account;
            // otherwise the first entry with the default ActionId is chosen. IndexOf of a
            // FirstOrDefault that found nothing is -1, so no match leaves the selection alone.
            var subQueue = businessUnit.SubQueues.FirstOrDefault(q => q.EItemStatus == ItemDetail.ItemStatus);

            if (subQueue != null)
            {
                if (subQueue.DefaultReviewAction.HasValue)
                {
                    if (subQueue.DefaultReviewAction == EReviewAction.Close && subQueue.DefaultCloseStatus.HasValue
                        && ItemDetail.IsSplit != true && !(ItemDetail.NumAccounts > 1))
                    {
                        var index =
                            ResearchActions.IndexOf(
                                ResearchActions.FirstOrDefault(
                                    a => a.ActionId == (int) subQueue.DefaultReviewAction.Value &&
                                         a.CloseStatusId == (int) subQueue.DefaultCloseStatus.Value));

                        if (index >= 0)
                            ddlActions.SelectedIndex = index;
                    }
                    else
                    {
                        var index =
                            ResearchActions.IndexOf(
                                ResearchActions.FirstOrDefault(
                                    a => a.ActionId == (int) subQueue.DefaultReviewAction.Value));

                        if (index >= 0)
                            ddlActions.SelectedIndex = index;
                    }
                }
            }
        }
        catch (Exception e)
        {
            // Errors here are only logged; the user sees no message.
            var log = new DBLogger("Load Actions", CurrentUser.UserID);
            log.LogErrorMessage(e, "Error loading actions");
        }
    }

    /// <summary>
    /// Runs one review action for the current item. It validates, checks the close rules, builds a
    /// ClrUpdateInfo holding only changed fields, calls the service, then stays, redisplays in a
    /// new queue, goes to the next item or navigates back. A null action means the dropdown choice.
    /// </summary>
    private void SubmitAction(ResearchAction action = null)
    {
        try
        {
            // The dropdown's required-field validator is enabled only when the action comes from
            // the dropdown; Save and Close built in code skip it.
            rfvAction.Enabled = action == null;
            Page.Validate("Action");
            if (!Page.IsValid)
            {
                ShowError("Error performing action: " + Validation.GetValidationError(Page));
                return;
            }

            if (action == null)
                action = ResearchActions[ddlActions.SelectedIndex];

            // A plain Close first saves pending account close statuses through ucItemAccounts, and
            // nothing is sent when that save fails.
            if (action.ActionId == (int) EReviewAction.Close && action.CloseStatusId == null
                && !ucItemAccounts.SaveAccountChanges(true))
            {
                ShowError("Error saving account close statuses.");
                return;
            }

            // A close with a status is refused for split items, or items with more than one
            // account, unless the routing rules allow closing splits in this category.
            if (action.ActionId == (int) EReviewAction.Close && action.CloseStatusId != null
                && (ItemDetail.IsSplit == true || ItemDetail.NumAccounts > 1)
                && !X9Settings.RoutingRules.CanCloseSplits(ItemDetail.ItemCategoryID))
            {
                ShowError("Cannot close with status for split accounts. Please select 'Close' instead.");
                return;
            }

            var agent = GetService();

            var clrUser = new ClrUser
            {
                UserID = CurrentUser.UserID
            };

            var itemIdentifier = new ClrItemIdentifier
            {
                ReturnItemID = ReturnItemID,
                ForwardItemID = ItemID,
                CreditItemID = CreditItemID
            };

            var isRematch = action.ActionId == (int) EReviewAction.Rematch;

            // Rematch and LookupAccountAndTransferToResearch both reset the research fields. The stored match fields are
            // cleared only while the item is not closed.
            if (isRematch || action.ActionId == (int) EReviewAction.LookupAccountAndTransferToResearch)
            {
                // Clearing the match fields and redisplaying by return ID reloads ItemDetail and
                // reserves the item again, and DisplayItem also stores -1 as ItemID and
                // CreditItemID. The itemIdentifier built above keeps the original IDs for the
                // service call.
                if (ItemDetail.ItemStatus != EItemStatus.Completed)
                {
                    var rematchIdentifier = new ItemIdentifier
                    {
                        ReturnItemID = ReturnItemID,
                        ForwardItemID = null,
                        CreditItemID = null
                    };
                    X9Item.ClearFieldsForRematch(rematchIdentifier);
                    DisplayItem(-1, ReturnItemID, -1);
                }

                // Payee, maker and both dates are set to empty in the returns research panel
                // before the values are read from it below; an empty payee keeps the stored name
                // and empty dates are not sent.
                ucItemReturnsResearch.PayeeName = "";
                ucItemReturnsResearch.MakerName = "";
                ucItemReturnsResearch.DepositDate = "";
                ucItemReturnsResearch.CheckDate = "";
            }

            // Category and status are always sent with their current values; each other field is
            // added only when it differs from ItemDetail.
            var updateInfo = new ClrUpdateInfo
            {
                ItemCategoryID = ItemDetail.ItemCategoryID,
                ItemStatus = ItemDetail.ItemStatusAsInt
            };
            // Amount is read only for paper-captured items while the image panel is visible, and
            // is sent only when non-null and different from the stored amount.
            var newAmount = (ucItemImageAndMicr.Visible) && (ItemDetail.IsPaperCapture == true)
                ? ucItemImageAndMicr.Amount
                : null;

            if (ItemDetail.ItemAmount != newAmount)
            {
                if (newAmount != null) updateInfo.Amount = newAmount;
            }

            // Fields read from a hidden panel are null, so hidden panels never supply values.
            var auxOnUs = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.AuxOnUs : null;
            var epc = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.EPC : null;
            var routingNumber = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.RoutingNum : null;
            var onUs = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.OnUs : null;

            var payorBusinessDate = ucItemUnmatchedResearch.Visible ? ucItemUnmatchedResearch.PayorBusinessDate : null;
            var payorSequenceNumber = ucItemUnmatchedResearch.Visible ? ucItemUnmatchedResearch.PayorSequenceNumber : null;
            var bofdSequenceNumber = ucItemUnmatchedResearch.Visible ? ucItemUnmatchedResearch.BofdSequenceNumber : null;
            var depositAccountNumber = ucItemUnmatchedResearch.Visible ? ucItemUnmatchedResearch.DepositAccountNumber : null;

            var payeeName = ucItemReturnsResearch.Visible ? ucItemReturnsResearch.PayeeName : null;
            var makerName = ucItemReturnsResearch.Visible ? ucItemReturnsResearch.MakerName : null;
            var depositDate = ucItemReturnsResearch.Visible ? ucItemReturnsResearch.DepositDate : null;
            var checkDate = ucItemReturnsResearch.Visible ? ucItemReturnsResearch.CheckDate : null;
            
            var returnStatus = ucItemReturnsResearch.Visible ? ucItemReturnsResearch.ReturnStatus : null;

            // AuxOnUs and OnUs are sent together when either changed, with null sent as empty; an
            // empty AuxOnUs is then replaced by a single space.
            if (!ItemDetail.AuxOnUs.NullCheckEquals(auxOnUs, true) || !ItemDetail.OnUs.NullCheckEquals(onUs, true))
            {
                updateInfo.AuxOnUs = auxOnUs == null ? "" : auxOnUs.SafeTrim();
                updateInfo.OnUs = onUs == null ? "" : onUs.SafeTrim();
                // Messes up RRN
                if (updateInfo.AuxOnUs == "")
                {
                    updateInfo.AuxOnUs = " ";
                }
            }

            // EPC is likewise sent as one space when emptied.
            if (!ItemDetail.EPC.NullCheckEquals(epc, true))
            {
                updateInfo.EPC = epc.SafeTrim();
                // Messes up RRN
                if (updateInfo.EPC == "")
                {
                    updateInfo.EPC = " ";
                }
            }

            // The routing number entry is compared with the row's RoutingNum9 value.
            if (!ItemDetail.RoutingNum9.NullCheckEquals(routingNumber, true))
            {
                updateInfo.RoutingNumber = routingNumber.SafeTrim();
            }

            // Dates are parsed with Convert.ToDateTime, which uses the current culture, and only
            // the date part is compared, so a blank field never clears a stored date. A rematch
            // resends the payor business date even when it is unchanged.
            if (!string.IsNullOrWhiteSpace(payorBusinessDate))
            {
                var dtPayorBusinessDate = Convert.ToDateTime(payorBusinessDate);
                if (ItemDetail.PayorBusinessDate.GetValueOrDefault().Date != dtPayorBusinessDate.Date || isRematch)
                { 
                    updateInfo.OverrideEndorsementDate = dtPayorBusinessDate.Date; 
                }
            }

            // Payor and BOFD sequence numbers are resent on every rematch, as null when the field
            // is null.
            if (!ItemDetail.PayorSequenceNum.NullCheckEquals(payorSequenceNumber, true) || isRematch)
            {
                updateInfo.OverrideEndorsementSequence = payorSequenceNumber == null ? null : payorSequenceNumber.SafeTrim();
            }

            if (!ItemDetail.BOFDSequenceNum.NullCheckEquals(bofdSequenceNumber, true) || isRematch)
            {
                updateInfo.OverrideBOFDSequence = bofdSequenceNumber == null ? null : bofdSequenceNumber.SafeTrim();
            }

            if (isRematch)
            {
                updateInfo.ForceRematch = true;
            }

            // The deposit account is forced, and the rematch switched off, only when the entry
            // differs from the BOFD deposit account and the unmatched panel allows forced edits;
            // otherwise a changed account is sent as a plain override.
            if (!ItemDetail.MatchAccountNumber.NullCheckEquals(depositAccountNumber, true) || isRematch)
            {
                updateInfo.ForceOverrideDepositAccount = !ItemDetail.BOFDDepAccountNum.NullCheckEquals(depositAccountNumber, true) && ucItemUnmatchedResearch.ForceAllowDepositAccountNumberEdit;
                updateInfo.OverrideDepositAccount = depositAccountNumber == null ? null : depositAccountNumber.SafeTrim();

                if (updateInfo.ForceOverrideDepositAccount.Value)
                {
                    updateInfo.ForceRematch = false;
                }
            }

            // LookupAccountAndTransferToResearch always forces the deposit account override without a rematch, whatever the
            // checks above decided.
            if (action.ActionId == (int) EReviewAction.LookupAccountAndTransferToResearch)
            {
                updateInfo.ForceOverrideDepositAccount = true;
                updateInfo.ForceRematch = false;
                updateInfo.OverrideDepositAccount = depositAccountNumber == null
                    ? null
                    : depositAccountNumber.SafeTrim();
            }

            if (!ItemDetail.PayeeName.NullCheckEquals(payeeName, true))
            {
                if (string.IsNullOrEmpty(payeeName))
                {
                    // blank name is not allowed, don't update the field
                    if (!string.IsNullOrEmpty(ItemDetail.PayeeName))
                    {
                        updateInfo.PayeeName = ItemDetail.PayeeName;
                    }
                }
                else
                {
                    updateInfo.PayeeName = payeeName.SafeTrim();
                }
            }

            if (!ItemDetail.MakerName.NullCheckEquals(makerName, true))
            {
                updateInfo.MakerName = makerName.SafeTrim();
            }

            if (!string.IsNullOrWhiteSpace(depositDate))
            {
                var dt = Convert.ToDateTime(depositDate);
                if (ItemDetail.DepositDate.GetValueOrDefault().Date != dt.Date)
                    updateInfo.DepositDate = dt.Date;
            }
            if (!string.IsNullOrWhiteSpace(checkDate))
            {
                var dt = Convert.ToDateTime(checkDate);
                if (ItemDetail.CheckDate.GetValueOrDefault().Date != dt.Date)
                    updateInfo.CheckDate = dt.Date;
            }

            #region "Assign" dropdown items

            // Only 'Assign - queue' entries carry a target category.
            if (action.ReassignItemCategoryId.HasValue)
            {
                updateInfo.ReassignItemCategoryID = action.ReassignItemCategoryId;
            }

            #endregion

            // ReturnStatus must be an EReturnClearingStatus name or number, since Enum.Parse
            // throws otherwise and the outer catch then reports 'Unable to …'.
            EReturnClearingStatus? clearingStatus = null;
            if (!string.IsNullOrWhiteSpace(returnStatus))
                clearingStatus = (EReturnClearingStatus)Enum.Parse(typeof(EReturnClearingStatus), returnStatus);
            updateInfo.ReturnStatus = clearingStatus == null ? (int?)null : (int)clearingStatus.Value;

            var benchmark = new Benchmark();
            // Refusals come back in finalResult.ReturnCode; exceptions are handled by the catch
            // below.
            var finalResult = agent.DoActionItem(action.ActionId, action.CloseStatusId, clrUser, itemIdentifier, updateInfo);

            // Timing is logged only when SQL tracing is enabled.
            if (X9Settings.TraceSQL)
                new DBLogger {Benchmark = benchmark.Duration}.LogTechyMessage(
                    $"Finished action {finalResult.Message}");

            #region Rematch button

            if (isRematch)
            {
                // Set before the result is checked, so the unmatched panel records the attempt
                // even when the rematch fails.
                ucItemUnmatchedResearch.RematchAttempted = true;
            }

            #endregion

            // SuccessButReportMessage counts as success. It only adds a message to the screen.
            if (finalResult.ReturnCode != ClrReturnCode.Success
                && finalResult.ReturnCode != ClrReturnCode.SuccessButReportMessage)
            {
                ShowError("Error performing action: " + finalResult.Message);
                return;
            }

            if (finalResult.ReturnCode == ClrReturnCode.SuccessButReportMessage)
            {
                if (string.IsNullOrWhiteSpace(finalResult.Message))
                    ShowError("Successfully performed action.");
                else
                    ShowError("Success. " + finalResult.Message);
            }

            #region "Save" Action stays on the item

            // Save stays on the current item and never moves to the next one.
            if (action.ActionId == (int) EReviewAction.Save)
            {
                return;
            }

            #endregion

            #region Keep Access Upon Transferring to New Queue

            // nextGo lets a rematch move on to the next item whatever its action's MoveNext flag
            // says.
            var nextGo = false;

            // These actions can move the item to another queue or subqueue, so the item is
            // reloaded to see where it went.
            if (isRematch
                || action.ActionId == (int) EReviewAction.Research
                || action.ActionId == (int) EReviewAction.Exception
                || action.ActionId == (int) EReviewAction.Reassign
                || action.ActionId == (int) EReviewAction.LateReturns)
            {
                var newItemDetail = LoadItemDetail(X9Item.ItemIdentifier.ForwardItemID.GetValueOrDefault(),
                    X9Item.ItemIdentifier.ReturnItemID.GetValueOrDefault(),
                    X9Item.ItemIdentifier.CreditItemID.GetValueOrDefault());

                bool categoryChanged;
                // A category change is judged against the detail held by the returns research
                // panel, or failing that the unmatched research panel; with neither, the category
                // counts as unchanged.
                if (ucItemReturnsResearch != null && ucItemReturnsResearch.ItemDetail != null
                    && ucItemReturnsResearch.ItemDetail.ItemCategoryID != newItemDetail.ItemCategoryID)
                    categoryChanged = true;
                else if (ucItemUnmatchedResearch != null && ucItemUnmatchedResearch.ItemDetail != null)
                    categoryChanged = ucItemUnmatchedResearch.ItemDetail.ItemCategoryID != newItemDetail.ItemCategoryID;
                else
                    categoryChanged = false;

                var isNotClosed = newItemDetail.ItemStatus != EItemStatus.Completed;
                var transferStatuses = new List<EItemStatus>
                {
                    EItemStatus.Unmatched,
                    EItemStatus.Exceptions,
                    EItemStatus.Research
                };
                var excludedRoutingRules = new List<ERoutingRule?>
                {
                    ERoutingRule.GeneralError,
                    ERoutingRule.AutoAccepted
                };

                if (isRematch)
                {
                    // Equivalent to: not closed, or ItemDetail's status is Unmatched. A rematch
                    // that closed an Unmatched item still moves on.
                    nextGo = isNotClosed || !isNotClosed && ItemDetail.ItemStatus == EItemStatus.Unmatched;
                }

                var canAccessNewQueue = !categoryChanged
                    && (CurrentUserRole.IsBusinessUnitUser(newItemDetail.ItemCategoryID ?? -1)
                        || CurrentUserRole.IsBusinessUnitSuperUser(newItemDetail.ItemCategoryID ?? -1)
                        || IsSuperUser());

                // Access is kept when the category is unchanged, the user has rights to the new
                // category, the new status is Unmatched, Exceptions or Research, an Exceptions
                // item was not routed by GeneralError or AutoAccepted, and a rematched item is
                // still open. A Research action leaving the item in Exceptions with no routing
                // rule keeps it on screen.
                if (canAccessNewQueue && transferStatuses.Contains(newItemDetail.ItemStatus)
                    && (!excludedRoutingRules.Contains(newItemDetail.RoutingRule) || newItemDetail.ItemStatus != EItemStatus.Exceptions)
                    && (!isRematch || isNotClosed))
                {
                    var statusText = newItemDetail.ItemStatus.ToString().InsertSpacesBeforeCaps();
                    if (newItemDetail.ItemCategoryID == ItemCategoryID)
                        ShowError($"Success. Item {newItemDetail.RRN} has been transferred to {statusText}. You are still accessing this item.");
                    else
                        ShowError($"Success. Item {newItemDetail.RRN} has been transferred to {statusText} in {newItemDetail.ItemCategoryName}. You are still accessing this item.");

                    // The queue the user came from is remembered only on the first move away from
                    // it, so NextItem later returns there rather than to the item's new queue.
                    if (!GoToPreviousQueueOnNextItem
                        && (newItemDetail.ItemCategoryID != ItemCategoryID || (int) newItemDetail.ItemStatus != ItemStatus))
                    {
                        GoToPreviousQueueOnNextItem = true;
                        PreviousItemCategoryID = ItemCategoryID;
                        PreviousItemStatus = ItemStatus;
                    }

                    // Redisplaying with the new category and status as the expected ones keeps
                    // DisplayItem's moved-item checks from locking the item; the method then
                    // returns without moving on.
                    DisplayItem(X9Item.ItemIdentifier.ForwardItemID.GetValueOrDefault(),
                        X9Item.ItemIdentifier.ReturnItemID.GetValueOrDefault(),
                        X9Item.ItemIdentifier.CreditItemID.GetValueOrDefault(),
                        FileID, CLID, BundleID, newItemDetail.ItemCategoryID, (int) newItemDetail.ItemStatus);
                    return;
                }

                // When access is not kept, a completed item's service message is shown and the
                // flow continues to the next-item step.
                if (ItemDetail.ItemStatus == EItemStatus.Completed && !string.IsNullOrWhiteSpace(finalResult.Message))
                    ShowError("Success. " + finalResult.Message);
            }
            else if (ItemDetail.ItemStatus == EItemStatus.Completed && action.ActionId != (int) EReviewAction.Skip
                     && !string.IsNullOrWhiteSpace(finalResult.Message))
            {
                // Skip never reports the service message for a completed item.
                ShowError("Success. " + finalResult.Message);
            }

            #endregion

            // With next enabled, the item changes only when MoveNext or nextGo holds; otherwise
            // the same item stays on screen. With next disabled, every action reaching this point
            // navigates back.
            if (EnableNextOperation)
            {
                if (action.MoveNext || nextGo)
                {
                    NextItem(ItemDetail.ReviewOrder);
                }
            }
            else
            {
                FireNavigateBack();
            }
        }
        catch (Exception ex)
        {
            // action is still null if the failure came before the dropdown choice was read, giving
            // 'Unable to ' with nothing after it. A message containing 'no connection', in any
            // letter case, is reported as the application server being down.
            FlagSystemError(ex);
            var errorMessage = "Unable to " + action?.DisplayText;
            var log = new DBLogger("Item Detail", CurrentUser.UserID);
            if (ex.Message.ToLower().Contains("no connection"))
            {
                var serverDownMessage = "Application server is down. " + errorMessage;
                log.LogErrorMessage(ex, serverDownMessage);
                ShowError(serverDownMessage);
            }
            else
            {
                log.LogErrorMessage(ex, errorMessage);
                ShowError(errorMessage);
            }
        }
    }

    void UnlockItem()
    {
        try
        {
            // Only admin, super and savings-and-checking users may unlock, the same roles shown
            // the reservation age. Others get a SecurityException, which the catch reports as a
            // generic unlock error.
            if (!CurrentUserRole.IsAdminUser
                && !CurrentUserRole.IsSuperUser
                && !CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
                && !CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID))
                throw new SecurityException("You do not have permission to perform this action.");

            ConnectionInfo connectionInfo = new ConnectionInfo(ConnectionString);
            X9Reserve.ManuallyReleaseItem(connectionInfo, ItemDetail.ItemIdentifier);

            // After the manual release, DisplayItem runs again with the current category and
            // status and tries to reserve the item for the current user.
            DisplayItem(X9Item.ItemIdentifier.ForwardItemID.GetValueOrDefault(),
                X9Item.ItemIdentifier.ReturnItemID.GetValueOrDefault(),
                X9Item.ItemIdentifier.CreditItemID.GetValueOrDefault(),
                FileID, CLID, BundleID, ItemDetail.ItemCategoryID, (int) ItemDetail.ItemStatus);
        }
        catch (Exception e)
        {
            var errorMessage = "Error unlocking item.";
            var log = new DBLogger("Item Detail", CurrentUser.UserID);
            log.LogErrorMessage(e, errorMessage);

            ShowError(errorMessage);
        }
    }

    bool IsMicrChanged()
    {
        // Applies the same change checks as SubmitAction to amount, AuxOnUs, OnUs, EPC and routing
        // number, returning true at the first difference. With no ItemDetail loaded there is
        // nothing to compare, so it returns false.
        if (ItemDetail == null)
            return false;
        
        var amount = (ucItemImageAndMicr.Visible) && (ItemDetail.IsPaperCapture == true)
                    ? ucItemImageAndMicr.Amount
                    : null;
        // A null amount, from a hidden panel or an item that is not paper-captured, never counts
        // as a change.
        if (ItemDetail.ItemAmount != amount && amount != null)
            return true;

        var auxOnUs = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.AuxOnUs : null;

        var epc = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.EPC : null;

        var routingNumber = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.RoutingNum : null;

        var onUs = ucItemImageAndMicr.Visible ? ucItemImageAndMicr.OnUs : null;

        if (!ItemDetail.AuxOnUs.NullCheckEquals(auxOnUs, true))
            return true;

        if (!ItemDetail.OnUs.NullCheckEquals(onUs, true))
            return true;

        if (!ItemDetail.EPC.NullCheckEquals(epc, true))
            return true;

        if (!ItemDetail.RoutingNum9.NullCheckEquals(routingNumber, true))
            return true;

        return false;
    }

    #endregion

    #endregion
}
