/*
 * Shows a paged grid of items picked out by a list of item-detail criteria, and lets editors mark
 * returns row by row. A parent control supplies the criteria through one of the DisplayItems
 * overloads or through DisplaySpecial. The criteria list and item count are kept in ViewState, so
 * later postbacks for paging, page size, the status filter and refresh can rebind through
 * BindPagingGrid, which fetches one page at a time from X9Wrapper. Row binding gives each row
 * either editable return controls wired to client-side script or read-only labels, depending on
 * role, settings and item status. Selecting a row raises NotifyParentHandler, and errors and
 * release results go through ShowMessage, which logs to the database and raises
 * ControlErrorHandler.
 */
#region

using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

#endregion

public partial class ucBrowseItems : UserControl
{
    #region Variables

    /// <summary>
    /// Per-request cache for ItemCount; null means ViewState has not been read yet in this request.
    /// </summary>
    private int? _ItemCount;
    /// <summary>
    /// Filled on first use by the ReturnReasons property.
    /// </summary>
    private List<ReturnReasonItem> _ReturnReasons;
    // All: the file, cash letter or bundle criteria decide between forward and return items (the "_atm" types).
    private EItemType _showItemType = EItemType.All;

    #endregion

    #region Properties

    /// <summary>
    /// Pager mode kept across postbacks; NumericFirstLast is returned when nothing has been saved
    /// yet.
    /// </summary>
    private PagerButtons SavedPagerSettingsMode
    {
        get
        {
            if (ViewState["PagerSettingsMode"] == null)
            {
                return PagerButtons.NumericFirstLast;
            }
            return (PagerButtons) ViewState["PagerSettingsMode"];
        }
        set { ViewState["PagerSettingsMode"] = value; }
    }

    /// <summary>
    /// Reads Globals.ReturnReasons once per control instance, so every row bound in
    /// grdMatches_RowDataBound reuses the same list.
    /// </summary>
    private List<ReturnReasonItem> ReturnReasons
    {
        get
        {
            if (_ReturnReasons == null)
            {
                _ReturnReasons = Globals.ReturnReasons;
            }

            return _ReturnReasons;
        }
    }

    /// <summary>
    /// Criteria that drive every query. The value is cached in localCriteriaList, loaded from
    /// ViewState on first access, and replaced by an empty list if nothing was saved, so callers
    /// never get null.
    /// </summary>
    protected List<ItemDetailCriteria> savedCriteriaList
    {
        get
        {
            if (localCriteriaList == null)
            {
                localCriteriaList = (List<ItemDetailCriteria>) ViewState["CriteriaList"];
                if (localCriteriaList == null)
                {
                    localCriteriaList = new List<ItemDetailCriteria>();
                }
            }

            return localCriteriaList;
        }
        set
        {
            localCriteriaList = value;

            // ViewState can only persist serializable objects, so the list is stored there only
            // when ItemDetailCriteria is serializable. Otherwise the criteria last for this
            // request only, and the next postback starts from an empty list.
            var sample = new ItemDetailCriteria();
            if (sample.GetType().IsSerializable)
            {
                ViewState["CriteriaList"] = value;
            }
        }
    }

    /// <summary>
    /// Total number of matching items, used as the grid's virtual count; -1 means no count has been
    /// set or saved.
    /// </summary>
    protected int ItemCount
    {
        get
        {
            if (!_ItemCount.HasValue)
            {
                _ItemCount = (int?) ViewState["ItemCount"];
            }

            if (!_ItemCount.HasValue)
            {
                _ItemCount = -1;
            }

            return _ItemCount.Value;
        }
        set
        {
            // The field and ViewState are written together so the next postback reads back the
            // same count.
            _ItemCount = value;
            ViewState["ItemCount"] = value;
        }
    }

    /// <summary>
    /// The list and count queries take any item type: the file, cash letter or bundle in the
    /// criteria decides between forward and return items.
    /// </summary>
    public bool ShowReturnFiles
    {
        get { return _showReturnFiles; }
        // Whatever value is assigned, the item type used by the list and count queries is reset to
        // All.
        set
        {
            _showReturnFiles = value;
            _showItemType = EItemType.All;
        }
    }

    /// <summary>
    /// Category handed to the parent when a row is selected; kept in ViewState, null when unset.
    /// </summary>
    protected int? ItemCategoryID
    {
        get
        {
            if (ViewState["ItemCategoryID"] != null)
            {
                return (int?) ViewState["ItemCategoryID"];
            }
            return null;
        }
        set { ViewState["ItemCategoryID"] = value; }
    }


    /// <summary>
    /// Read from the request's query string on every access: true only when M equals "InReturns".
    /// </summary>
    public bool IsInclearingReturnFileMode
    {
        get { return Request.QueryString["M"] == "InReturns"; }
    }

    #endregion

    /// <summary>
    /// Write-only: sets the text the grid shows when it is bound to no rows.
    /// </summary>
    public string NoDataMessage
    {
        set { grdMatches.EmptyDataText = value; }
    }

    /// <summary>
    /// Raised by ShowMessage with the message as it was logged.
    /// </summary>
    public event Globals.ControlErrorEventHandler ControlErrorHandler;

    #region Shared

    /// <summary>
    /// Whether the status radio filter may be shown; Page_Load combines it with the routing
    /// setting.
    /// </summary>
    public bool ShowStatusSelector
    {
        get { return _ShowStatusSelector; }
        set { _ShowStatusSelector = value; }
    }

    /// <summary>
    /// The status radio list is filled only on the first request; on postbacks it keeps its items
    /// and selection. The filter panel's visibility is recomputed on every load.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            Globals.LoadDDLStatus(rblStatus);
        }

        if (IsInclearingReturnFileMode)
        {
            ShowStatusSelector = false;
        }
        pnlStatusFilter.Visible = ShowStatusSelector
                                  && !X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
    }


    /// <summary>
    /// Logs a message to the database under the current user, then raises ControlErrorHandler with
    /// it. When an exception is given it is logged as an error; otherwise the message is logged as
    /// information. Failures inside are logged and not rethrown.
    /// </summary>
    private void ShowMessage(string messageIn, ItemIdentifier itemInfo = null, Exception exIn = null,
                             bool exceptionOnScreen = false)
    {
        // Created outside the try so the catch block can still log through it.
        var dbLogger = new DBLogger("Screen Message/Item");
        dbLogger.UserID = Globals.CurrentUser.UserID;
        var displayedMessage = messageIn;
        try
        {
            // Generic Messages
            dbLogger.AuditType = EAuditType.General;
            dbLogger.Item = itemInfo;
            if (exceptionOnScreen)
            {
                // The exception text is added only on request; for example "Error displaying
                // items." with exception message "X" becomes "Error displaying items. X".
                displayedMessage = messageIn + " " + exIn.Message;
            }
            if (exIn != null)
            {
                dbLogger.LogErrorMessage(exIn, displayedMessage);
            }
            else
            {
                dbLogger.LogInformationMessage(EAuditType.General, displayedMessage);
            }
            // With no handler attached, the message is only logged.
            if (ControlErrorHandler != null)
            {
                var args = new ControlErrorEventArgs(displayedMessage);
                ControlErrorHandler(this, args);
            }
        }
        catch (Exception ex)
        {
            dbLogger.LogErrorMessage(ex, displayedMessage);
        }
    }

    #endregion

    #region For Parent

    /// <summary>
    /// Signature used by NotifyParentHandler to pass browse actions up to the hosting page or
    /// control.
    /// </summary>
    public delegate void BrowseEventHandler(object sender, BrowseEventArgs BEA);

    public event BrowseEventHandler NotifyParentHandler;
    /// <summary>
    /// Per-request copy behind savedCriteriaList; ViewState holds the copy that lasts across
    /// postbacks.
    /// </summary>
    private List<ItemDetailCriteria> localCriteriaList;
    private bool _showReturnFiles;
    private bool _ShowStatusSelector;

    /// <summary>
    /// Raises NotifyParentHandler at the Items level, and does nothing when no one is listening.
    /// The status and category overrides are copied only when they have values.
    /// </summary>
    private void NotifyParent(BrowseEventArgs.BrowseAction Action, long ItemID, long ReturnItemID, long CreditItemID,
                              string ItemName, EItemStatus? status, int? category)
    {
        if (NotifyParentHandler != null)
        {
            var args = new BrowseEventArgs(Action, ItemID, ReturnItemID, CreditItemID, ItemName);
            if (status != null)
            {
                args.OverrideItemStatus = status.Value;
            }
            if (category != null)
            {
                args.OverrideItemCategoryID = category;
            }
            args.Level = BrowseEventArgs.BrowseLevel.Items;
            NotifyParentHandler(this, args);
        }
    }

    protected void grdMatches_SelectedIndexChanged(object sender, EventArgs e)
    {
        Session["DrillFrom"] = "ViewItems";
        // The grid's data keys hold the forward, return and credit item IDs in that order, the
        // same order grdMatches_OnRowCommand reads them in.
        var itemId = Convert.ToInt32(grdMatches.SelectedDataKey[0]);
        var returnItemId = Convert.ToInt32(grdMatches.SelectedDataKey[1]);
        var creditItemId = Convert.ToInt32(grdMatches.SelectedDataKey[2]);

        var grid = (GridView) sender;
        // The radio value is cast straight to EItemStatus, so the radio values must be the enum's
        // numbers.
        var itemStatus = (EItemStatus) StringEx.ToInteger(rblStatus.SelectedValue);
        NotifyParent(BrowseEventArgs.BrowseAction.ItemSelectedAction, itemId, returnItemId, creditItemId, "hello",
                     itemStatus, ItemCategoryID);
    }

    /// <summary>
    ///   Displays the items of a bundle.
    /// </summary>
    /// <param name="BundleID"> </param>
    /// <param name="BundleItemCount"> </param>
    public void DisplayItems(long BundleID, int BundleItemCount)
    {
        // The bundle is filtered by a single ascending BundleID criterion. The count comes from
        // the caller, not from a count query, and the grid binds at its current page index.
        var cList = new List<ItemDetailCriteria>();
        var c = new ItemDetailCriteria(EItemDetailField.BundleID,
                                       BundleID.ToString(), EFieldOrder.Ascending);
        cList.Add(c);
        savedCriteriaList = cList;
        // The chained assignment sets both the saved ItemCount and the grid's virtual count to
        // BundleItemCount.
        grdMatches.VirtualItemCount = ItemCount = BundleItemCount;
        BindPagingGrid();
        pnlPageSizeSelector.Visible = ItemCount > 0;
        if (ShowStatusSelector)
        {
            // Selects the radio item whose value is "5" whenever the selector is enabled.
            rblStatus.SelectedValue = "5";
        }
    }

    /// <summary>
    /// Binds the grid to the received items and hides the status selector.
    /// </summary>
    /// <param name="dList"></param>
    public void DisplayItems(List<ItemDetail> dList)
    {
        // Binds the given list directly with no paging query, and the count is its length. Later
        // paging and refresh events rebind through BindPagingGrid from savedCriteriaList, not from
        // this list.
        grdMatches.DataSource = dList;
        ItemCount = dList.Count;
        grdMatches.VirtualItemCount = ItemCount;
        // A GridView cannot have both DataSource and DataSourceID set when it binds, so any
        // declared data source is cleared first.
        grdMatches.DataSourceID = null;
        grdMatches.DataBind();
        pnlStatusFilter.Visible = false;
        pnlPageSizeSelector.Visible = ItemCount > 0;
    }


    /// <summary>
    /// Main entry point. It saves the criteria, count and category, resets the pager to
    /// NumericFirstLast, binds the current page, and in X9Returns mode makes the status radio match
    /// any ItemStatus criterion. Any failure is reported through ShowMessage rather than thrown.
    /// </summary>
    public void DisplayItems(List<ItemDetailCriteria> cList, int Count, EItemStatus? itemStatus, int? category)
    {
        try
        {
            if (Count <= 0)
            {
                // Only hidden here; nothing in this method shows it again for a later positive
                // count.
                btnRefresh.Visible = false;
            }
            savedCriteriaList = cList;
            ItemCount = Count;
            grdMatches.VirtualItemCount = ItemCount;
            ItemCategoryID = category;
            grdMatches.PagerSettings.Mode = PagerButtons.NumericFirstLast;
            SavedPagerSettingsMode = grdMatches.PagerSettings.Mode;
            BindPagingGrid();
            pnlPageSizeSelector.Visible = ItemCount > 0;

            if (X9Settings.X9Returns_InForwards_OutReturns)
            {
                //Update the status radio button to reflect search by status

                var statusSearch = savedCriteriaList.Find(IDC => IDC.FieldTag == EItemDetailField.ItemStatus);
                if (statusSearch != null && !string.IsNullOrEmpty(statusSearch.EqualValue))
                {
                    // A non-numeric EqualValue throws here after the grid has already bound, so
                    // the error is reported through the catch below.
                    var StatusInSessionVar = int.Parse(statusSearch.EqualValue);
                    // The status number is selected only when it is below the number of radio
                    // items: with 6 items, "5" is selected and "6" is skipped.
                    if ((rblStatus.Items.Count > StatusInSessionVar))
                    {
                        rblStatus.SelectedValue = statusSearch.EqualValue;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Error displaying items.", null, ex);
        }
    }

    public void DisplaySpecial(BrowseEventArgs BEA)
    {
        // Builds criteria from the action, adds one more from the browse level, then hands
        // everything to the criteria overload of DisplayItems with the event's count, status and
        // category.
        var cList = new List<ItemDetailCriteria>();

        switch (BEA.Action)
        {
            case BrowseEventArgs.BrowseAction.ScanningErrorsAction:
                // Both fixed criteria are added, so results must match both.
                cList.Add(new ItemDetailCriteria(EItemDetailField.IqaSuspectStatus,
                                                 "1", EFieldOrder.NoOrder));
                cList.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus,
                                                 "2", EFieldOrder.NoOrder));
                break;
            case BrowseEventArgs.BrowseAction.GalleyCategoryAction:
                // X9Wrapper fills cList by reference from the action context.
                X9Wrapper.CriteriaForCategory(BEA.ActionContext, null, false, ref cList);
                break;
            default:
                // For other actions, a status criterion is added only when ItemStatusFromAction is
                // set, and a bundle criterion only when BundleName is non-null. With neither, only
                // the level criterion (if any) filters the items.
                if (BEA.ItemStatusFromAction != null)
                {
                    cList.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus,
                                                     ((int) BEA.ItemStatusFromAction).ToString(), EFieldOrder.NoOrder));
                }
                if (BEA.BundleName != null)
                {
                    cList.Add(new ItemDetailCriteria(EItemDetailField.X9BundleID,
                                                     BEA.BundleName, EFieldOrder.NoOrder));
                }
                break;
        }

        // SelectedID is passed as text to whichever field the level maps to; levels not listed add
        // no criterion.
        var selectedId = BEA.SelectedID.ToString();
        ItemDetailCriteria localCriteria = null;
        switch (BEA.Level)
        {
            case BrowseEventArgs.BrowseLevel.Daily:
                localCriteria = new ItemDetailCriteria(EItemDetailField.BOFDDepAccountNum,
                                                       selectedId, EFieldOrder.NoOrder);
                break;
            case BrowseEventArgs.BrowseLevel.BalanceSummary:
                localCriteria = new ItemDetailCriteria(EItemDetailField.ChannelID,
                                                       selectedId, EFieldOrder.NoOrder);
                break;
            case BrowseEventArgs.BrowseLevel.Bundle:
                localCriteria = new ItemDetailCriteria(EItemDetailField.BundleID,
                                                       selectedId, EFieldOrder.NoOrder);
                break;
            case BrowseEventArgs.BrowseLevel.Day:
                if (BEA.Day != null)
                {
                    // ToShortDateString follows the thread's current culture, and the same string
                    // is used as both start and end of the BusinessDate range.
                    var day = BEA.Day.Value.ToShortDateString();

                    localCriteria = new ItemDetailCriteria(EItemDetailField.BusinessDate, day, day,
                                                           EFieldCompareMethod.Full,
                                                           EFieldOrder.NoOrder);
                    // Added only at Day level and only when Day has a value, alongside the date
                    // range.
                    cList.Add(new ItemDetailCriteria(EItemDetailField.IsInvalidMarkedForReturn, "1", EFieldOrder.NoOrder));
                }
                break;
        }

        if (localCriteria != null)
        {
            cList.Add(localCriteria);
        }
        DisplayItems(cList, BEA.ElementCount, BEA.ItemStatus, BEA.ItemCategoryID);
    }

    #endregion

    /// <summary>
    /// Rebinds the current page from the saved criteria without recounting, so ItemCount changes
    /// only if this page turns out to be the last one.
    /// </summary>
    public void RefreshData()
    {
        BindPagingGrid();
    }

    /// <summary>
    /// Fetches and binds one page. The 1-based start row is PageSize*PageIndex+1; for example, page
    /// size 25 at page index 2 starts at row 51. Column hiding and relabeling run after DataBind,
    /// and only when rows came back. Errors are shown and leave the grid empty.
    /// </summary>
    private void BindPagingGrid()
    {
        // Data Fetch Source: ui=db
        // Update latest page size selection and calculate corresponding page index
        grdMatches.PageSize = int.Parse(ddlPageSize.SelectedValue);

        var intStart = grdMatches.PageSize*grdMatches.PageIndex + 1;
        // calculate page size
        var intPageSize = grdMatches.PageSize;


        try
        {
            var x9Wrapper = new X9Wrapper();
            var itemList = x9Wrapper.ItemList(savedCriteriaList, intStart, intPageSize,
                                              _showItemType, false);
            // A null result returns early: the grid keeps whatever it was last bound to and the
            // count is unchanged.
            if (itemList == null)
            {
                return;
            }

            // X9 Returns are a special case where we are always handling an "InReturns" list. Thus
            // dont' show it on those cases.
            if (X9Settings.X9Returns_InForwards_OutReturns && IsInclearingReturnFileMode)
            {
                ShowStatusSelector = false;
            }

            // Final trip at the end of the paging
            if (intPageSize > itemList.Count)
            {
                ItemCount = intStart + itemList.Count - 1;
            }

            grdMatches.VirtualItemCount = ItemCount;
            grdMatches.Visible = true;
            grdMatches.DataSource = itemList;
            grdMatches.DataBind();

            // Columns are found by header text; several settings can all be on, and each applies
            // its own set in turn.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && itemList.Count > 0)
            {
                Globals.HideColumn(grdMatches, "Reason for Return");
                Globals.HideColumn(grdMatches, "Return Routing #");
                Globals.HideColumn(grdMatches, "Sequence #");
                Globals.HideColumn(grdMatches, "Check #");
                Globals.HideColumn(grdMatches, "Routing");
                Globals.HideColumn(grdMatches, "On Us");
                Globals.HideColumn(grdMatches, "Status");
                Globals.HideColumn(grdMatches, "Item Status");
                Globals.HideColumn(grdMatches, "I/O");
            }

            if (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards && itemList.Count > 0)
            {
                Globals.HideColumn(grdMatches, "Reason for Return");
                Globals.HideColumn(grdMatches, "Return Routing #");
                Globals.HideColumn(grdMatches, "Sequence #");
                Globals.HideColumn(grdMatches, "Check #");
                Globals.HideColumn(grdMatches, "Routing");
                Globals.HideColumn(grdMatches, "On Us");
                Globals.HideColumn(grdMatches, "Status");
                Globals.HideColumn(grdMatches, "Item Status");
                Globals.HideColumn(grdMatches, "Split");
                Globals.HideColumn(grdMatches, "Queue");
                Globals.HideColumn(grdMatches, "Routing Rule");
            }

            if (X9Settings.X9Returns_InForwards_OutReturns && itemList.Count > 0)
            {
                Globals.HideColumn(grdMatches, "Rec");
                Globals.HideColumn(grdMatches, "Return Reference");
                Globals.HideColumn(grdMatches, "Split");
                Globals.HideColumn(grdMatches, "Account");
                Globals.HideColumn(grdMatches, "Queue");
                Globals.HideColumn(grdMatches, "Routing Rule");
                Globals.HideColumn(grdMatches, "Check #");
                Globals.HideColumn(grdMatches, "Routing");
                Globals.HideColumn(grdMatches, "On Us");
                Globals.HideColumn(grdMatches, "Sequence #");

                // Relabeling runs after the hiding above, so the hidden "Account" column and the
                // relabeled "MICR Account" column are distinct columns.
                Globals.ReLabelColumn(grdMatches, "MICR Account", "Account");
                Globals.ReLabelColumn(grdMatches, "DIN", Globals.PayorSequenceNumLabel);
            }

            // Applies to any non-empty page whatever the settings.
            if (itemList.Count > 0)
            {
                Globals.HideColumn(grdMatches, "Recorded");
                Globals.HideColumn(grdMatches, "Tracer");
                Globals.ReLabelColumn(grdMatches, "Item Status", "Status");
            }
        }
        catch (Exception ex)
        {
            // Only the exception text is passed, so it is logged as an information message without
            // the exception object.
            ShowMessage(ex.Message);
            // On any exception make sure to leave the grid cleared. Most errors do not clear the grid.
            grdMatches.DataSource = null;
            grdMatches.DataBind();
        }
    }

    /// <summary>
    /// For data rows only: sets the status button text, the returned flag and the status image,
    /// then either wires the row for editing or switches it to read-only labels. Finally it styles
    /// the row by status and sets a tooltip on the second cell.
    /// </summary>
    protected void grdMatches_RowDataBound(object sender, GridViewRowEventArgs e)
    {
        if (e.Row.RowType.Equals(DataControlRowType.DataRow))
        {
            // The row's data item must be an ItemDetail; any other type leaves itemDetail null and
            // the next line throws.
            var itemDetail = e.Row.DataItem as ItemDetail;
            var id = itemDetail.ItemID.ToString();
            var txtRoutingNum = (TextBox) e.Row.FindControl("txtRoutingNum");
            var btnStatus = (HtmlInputButton) e.Row.FindControl("btnStatus");
            btnStatus.Value = Globals.ItemStatusText(itemDetail.ItemStatus);
            var btnSave = (HtmlInputButton) e.Row.FindControl("btnSave");
            var hdnID = (TextBox) e.Row.FindControl("hdnID");
            var imgReasonError = (Image) e.Row.FindControl("imgReasonError");
            var imgRoutingError = (Image) e.Row.FindControl("imgRoutingError");
            var ddlReasons = (DropDownList) e.Row.FindControl("ddlReasons");
            var ddlStatus = (DropDownList) e.Row.FindControl("ddlStatus");
            // "1" when the item is already Returned, otherwise "0"; ChangeStatusLabel receives
            // this control's ID as its first argument.
            hdnID.Text = itemDetail.ItemStatus == EItemStatus.Returned ? "1" : "0";
            var imgStatus = (Image) e.Row.FindControl("imgStatus");
            // Tooltip and alternate text both take the form "<status text> (Status=<status number>
            // ID=<item ID>)".
            imgStatus.AlternateText =
                imgStatus.ToolTip = string.Format("{0} (Status={1} ID={2})", itemDetail.ItemStatusText,
                                                  (int) itemDetail.ItemStatus, itemDetail.ItemID);
            imgStatus.ImageUrl = Globals.GetItemStatusUrl(itemDetail.ItemStatus);

            //Apply role-based access for editing return items

            var canSuperUserEditPresented = Globals.IsSuperUser();

            // Editing is blocked for everyone when the X9Returns setting is on and the page is in
            // in-clearing return mode.
            var writeExclearingReturnFile = !(X9Settings.X9Returns_InForwards_OutReturns && IsInclearingReturnFileMode);

            var isEditor = writeExclearingReturnFile && Globals.IsEditUser();

            // LateReturns items can be edited only by super users; items in any other status can
            // be edited by any editor.
            var isSuperUserCanRouteAnyItems = canSuperUserEditPresented && itemDetail.ItemStatus == EItemStatus.LateReturns;
            var canEditStatus = isSuperUserCanRouteAnyItems || itemDetail.ItemStatus != EItemStatus.LateReturns;
            // && binds tighter than ||, so VendorMode alone is enough; otherwise the X9Returns
            // setting must be on and the item must have a positive ItemID.
            var hasItem = X9Settings.X9Returns_InForwards_OutReturns && itemDetail.ItemID > 0 || X9Settings.VendorMode;

            // A null IsReserved counts as not reserved; all four conditions must hold for the
            // editable controls.
            if (canEditStatus && !itemDetail.IsReserved.GetValueOrDefault(false) && hasItem && isEditor)
            {
                ddlReasons.DataValueField = "Key";
                ddlReasons.DataTextField = "ReturnText";
                ddlReasons.DataSource = ReturnReasons;
                ddlReasons.DataBind();
                // The saved reason is preselected only when its key resolves to a return code;
                // otherwise the list keeps its default first entry.
                var returnCode = X9Settings.GetReturnCode(itemDetail.ReturnReasonKey);
                if (returnCode != null)
                {
                    ddlReasons.SelectedValue = returnCode.Key;
                }

                // Client IDs are passed so the client-side handlers act on this row's own
                // controls; each value is wrapped in single quotes in the generated script.
                btnSave.Attributes.Add("onclick",
                                       "SaveRow('" + id + "', '" + itemDetail.PayorSequenceNum + "', '" +
                                       btnStatus.ClientID + "', '" + ddlReasons.ClientID + "', '" +
                                       txtRoutingNum.ClientID + "', '" + btnSave.ClientID + "');");
                var isLateReturn = itemDetail.ItemStatus == EItemStatus.LateReturns;
                // The two boolean values come out of string.Format as "True" or "False".
                btnStatus.Attributes.Add("onclick",
                                         string.Format(
                                             "ChangeStatusLabel('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}');",
                                             hdnID.ClientID, btnStatus.ClientID,
                                             ddlReasons.ClientID, txtRoutingNum.ClientID, imgReasonError.ClientID,
                                             imgRoutingError.ClientID, canSuperUserEditPresented, btnSave.ClientID,
                                             isLateReturn,
                                             X9Settings.ScheduleReturnICL));
                // The sixth argument of ValidateRow tells the two callers apart: 0 when the reason
                // list loses focus, 1 when the routing box does.
                ddlReasons.Attributes.Add("onblur",
                                          "ValidateRow('" + id + "', '" + ddlReasons.ClientID + "', '" +
                                          txtRoutingNum.ClientID + "', '" + imgReasonError.ClientID + "', '" +
                                          imgRoutingError.ClientID + "', 0, true);");
                ddlReasons.Attributes.Add("onchange",
                                          string.Format("ReasonSelected('{0}','{1}','{2}');", ddlReasons.ClientID,
                                                        imgReasonError.ClientID, btnSave.ClientID));
                txtRoutingNum.Attributes.Add("onblur",
                                             "ValidateRow('" + id + "', '" + ddlReasons.ClientID + "', '" +
                                             txtRoutingNum.ClientID + "', '" + imgReasonError.ClientID + "', '" +
                                             imgRoutingError.ClientID + "', 1, true);");

                // Any keystroke in the routing box flags the row's save button through MarkChange.
                txtRoutingNum.Attributes.Add("onkeyup", "MarkChange('" + btnSave.ClientID + "');");
            }
            else
            {
                // Read-only rows show labels and hide the input controls and their error icons.
                var lblStatus = (Label) e.Row.FindControl("lblStatus");
                lblStatus.Visible = true;
                btnStatus.Visible = false;
                var lblReason = (Label) e.Row.FindControl("lblReason");
                lblReason.Text = Globals.GetReturnReasonText(itemDetail.ReturnReasonChar, itemDetail.ReturnReasonCatalystCode);
                lblReason.Visible = true;
                ddlReasons.Visible = false;
                imgReasonError.Visible = false;
                var lblRoutingNum = (Label) e.Row.FindControl("lblRoutingNum");
                lblRoutingNum.Visible = true;
                txtRoutingNum.Visible = false;
                imgRoutingError.Visible = false;
            }

            // Status styling runs for both editable and read-only rows; statuses not listed here
            // keep the default styles and enabled state.
            switch (itemDetail.ItemStatus)
            {
                case EItemStatus.Returned:
                    // A single-space reason character means no reason has been chosen, so the
                    // reason is flagged as invalid.
                    if (itemDetail.ReturnReasonChar == " ")
                    {
                        ddlReasons.CssClass = "invalidElement";
                        imgReasonError.ImageUrl = "../Images/errorIcon.gif";
                    }
                    else
                    {
                        ddlReasons.CssClass = "validElement";
                        imgReasonError.ImageUrl = "../Images/Clear.gif";
                    }
                    // The routing number must be exactly 9 characters after trimming: "12345678"
                    // (8 characters) or an empty value is flagged.
                    if (String.IsNullOrEmpty(itemDetail.ReturnRoutingNum) || itemDetail.ReturnRoutingNum.Trim().Length != 9)
                    {
                        txtRoutingNum.CssClass = "invalidElement";
                        imgRoutingError.ImageUrl = "../Images/errorIcon.gif";
                    }
                    else
                    {
                        txtRoutingNum.CssClass = "validElement";
                        imgRoutingError.ImageUrl = "../Images/Clear.gif";
                    }
                    btnStatus.Attributes.Add("class", "ButtonMarked");
                    break;
                case EItemStatus.Presented:
                    ddlReasons.Enabled = false;
                    txtRoutingNum.Enabled = false;
                    btnStatus.Attributes.Add("class", "ButtonPresented");
                    break;
                case EItemStatus.LateReturns:
                    ddlReasons.Enabled = false;
                    txtRoutingNum.Enabled = false;
                    btnStatus.Attributes.Add("class", "ButtonReturned");
                    break;
                case EItemStatus.InvalidForReturn:
                    ddlReasons.Enabled = false;
                    txtRoutingNum.Enabled = false;
                    btnStatus.Attributes.Add("class", "ButtonInvalid");
                    break;
                case EItemStatus.Unmatched:
                    ddlReasons.Enabled = false;
                    txtRoutingNum.Enabled = false;
                    btnStatus.Attributes.Add("class", "ButtonWaiting");
                    break;
            }

            // Assumes the status is shown in the grid's second column.
            e.Row.Cells[1].ToolTip = itemDetail.ItemStatusText;
        }
    }

    /// <summary>
    /// Sets the new index first, because BindPagingGrid computes the start row from PageIndex.
    /// </summary>
    protected void grdMatches_PageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        grdMatches.PageIndex = e.NewPageIndex;
        BindPagingGrid();
    }

    protected void odsItems_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        // Supplies the saved criteria whenever the grid is bound through the odsItems object data
        // source.
        e.InputParameters["criteria"] = savedCriteriaList;
    }

    /// <summary>
    /// Edits the saved criteria in place: "All" removes the status criterion, and any other choice
    /// updates it or adds one. The control then recounts through the wrapper's count query and
    /// rebinds from the first page.
    /// </summary>
    protected void rblStatus_SelectedIndexChanged(object sender, EventArgs e)
    {
        try
        {
            // Compared case-insensitively by upper-casing the selected item's text.
            var isAll = rblStatus.SelectedItem.Text.ToUpper() == "ALL";
            var list = savedCriteriaList;
            var statusSearch = list.Find(IDC => IDC.FieldTag == EItemDetailField.ItemStatus);
            if (statusSearch != null)
            {
                // Allow "All" to remove the search
                if (isAll)
                {
                    list.Remove(statusSearch);
                }
                else
                {
                    statusSearch.EqualValue = rblStatus.SelectedValue;
                }
            }
            else
            {
                if (!isAll)
                {
                    list.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus,
                                                    rblStatus.SelectedValue, EFieldOrder.NoOrder));
                }
            }
            // Assigning through the setter writes the edited list to ViewState for later
            // postbacks.
            savedCriteriaList = list;

            var wrapper = new X9Wrapper();
            ItemCount = wrapper.ItemCount(list, _showItemType, true);

            // Back to the first page, because the old page index may lie beyond the new, smaller
            // result.
            grdMatches.PageIndex = 0;
            BindPagingGrid();
        }
        catch (Exception ex)
        {
            ShowMessage("Unable to change selection", null, ex);
        }
    }

    protected void ddlPageSize_SelectedIndexChanged(object sender, EventArgs e)
    {
        // Resetting the index keeps the start row in range: page index 10 at size 10 starts at row
        // 101, but at size 100 it would start at row 1001.
        grdMatches.PageIndex = 0;
        BindPagingGrid();
    }

    /// <summary>
    /// Handles the "Release" command, whose argument is the row index. It reads that row's three
    /// item IDs from the data keys and asks X9Reserve to release the item. On failure it reports
    /// the error and stops without rebinding; on success it rebinds the grid first, then reports.
    /// </summary>
    protected void grdMatches_OnRowCommand(object sender, GridViewCommandEventArgs e)
    {
        if (e.CommandName == "Release")
        {
            var rowIdx = Convert.ToInt32(e.CommandArgument);
            var fwd_itemId = Convert.ToInt32(grdMatches.DataKeys[rowIdx][0]);
            var retn_itemId = Convert.ToInt32(grdMatches.DataKeys[rowIdx][1]);
            var crdt_itemId = Convert.ToInt32(grdMatches.DataKeys[rowIdx][2]);

            var idx_SeqNum = Globals.GetColumnIndexByName(grdMatches.Rows[rowIdx], "PayorSequenceNum");
            // The sequence-number cell is located by column name and is used only in the messages.
            var seqNum = grdMatches.Rows[rowIdx].Cells[idx_SeqNum].Text; 
                                  
            var itemInfo = new ItemIdentifier
                {
                    ForwardItemID = fwd_itemId,
                    ReturnItemID = retn_itemId,
                    CreditItemID = crdt_itemId
                };
            if (!X9Reserve.ManuallyReleaseItem(new ConnectionInfo(Globals.ConnectionString), itemInfo))
            {
                ShowMessage("Unable to release item " + seqNum, itemInfo);
                return;
            }

            BindPagingGrid();
            ShowMessage("Released item " + seqNum, itemInfo);
        }
    }

    protected void btnRefresh_RefreshButtonClicked(object sender, EventArgs e)
    {
        // Rebinds the current page through the same path as RefreshData.
        RefreshData();
    }
}
