/*
 * Shows the duplicate items for one drill-down selection (institution, agent, lockbox or date) in
 * a paged grid. It lets edit users change each duplicate's return status, reason and routing
 * number through client-side script handlers, and marks or unmarks all matching duplicates for
 * return on a background thread. The parent calls DisplayItems, which stores the drill id, level,
 * total count and day in ViewState before BindPagingGrid fetches one page. A bulk click captures
 * the session and user id, then starts a thread running MarkOrUnmarkAll. That thread reports
 * progress through session keys scoped by ClientID under a static lock. A timer-driven update
 * panel polls those keys and, on completion, shows the result and rebinds; Cancel sets a flag the
 * worker checks before each item.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Collections.Generic;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Drawing;
using System.Threading;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucBrowseDups : System.Web.UI.UserControl
{
    protected System.Web.UI.WebControls.Button btnMark;
    protected System.Web.UI.WebControls.DropDownList ddlReturnReasonAll;
    protected System.Web.UI.WebControls.Button btnUnMark;
    protected RefreshButton btnRefresh;
    protected System.Web.UI.Timer timerProgress;
    protected System.Web.UI.WebControls.Button btnCancel;
    protected System.Web.UI.WebControls.Label lblProgress;
    protected System.Web.UI.UpdatePanel upanelProgress;
    protected System.Web.UI.WebControls.Panel pnlMarkAll;
    protected System.Web.UI.WebControls.DropDownList ddlPageSize;
    protected System.Web.UI.WebControls.Label lblHeader;
    protected UtilityWeb.PagingGridView grdMatches;

    protected System.Web.Profile.DefaultProfile Profile
    { get { return (System.Web.Profile.DefaultProfile)Context.Profile; } }
    protected X9Web.global_asax ApplicationInstance
    { get { return (X9Web.global_asax)Context.ApplicationInstance; } }


    /// <summary>
    /// Band colour for the current duplicate row. It flips each time a duplicate row is bound, and
    /// the non-duplicate rows that follow reuse it. It starts as the default colour, not White, so
    /// the first flip yields White, then LightGray, then White again.
    /// </summary>
    private System.Drawing.Color lastColor;
    public event GaltaVia.Globals.ControlErrorEventHandler ControlErrorHandler;
    public delegate void BrowseEventHandler(object sender, GaltaVia.BrowseEventArgs BEA);
    public delegate void MarkProgressDelegate(string msg);
    public delegate void MarkCompletedDelegate(string msg);

    /// <summary>
    /// Static, so one lock is shared by every instance in the application. It orders session writes
    /// between the worker thread and the request threads that poll or cancel.
    /// </summary>
    private static readonly object markLock = new object();
    /// <summary>
    /// Captured on the request thread before the worker starts, because the worker has no request
    /// context of its own; null outside a bulk run.
    /// </summary>
    private System.Web.SessionState.HttpSessionState markSession = null;
    /// <summary>
    /// User id captured with the session so the worker can log under it and compare it with an
    /// item's reserving user.
    /// </summary>
    private int markUserID = 0;
    /// <summary>
    /// Hides the inherited Session so the progress properties below reach the captured session on
    /// the worker thread and the normal one otherwise.
    /// </summary>
    private new System.Web.SessionState.HttpSessionState Session
    {
        get { return markSession ?? base.Session; }
    }
    private List<GaltaVia.ReturnReasonItem> _ReturnReasons = null;
    /// <summary>
    /// Loaded once per control instance on first use, then reused for the bulk list and every row's
    /// reason list during a bind.
    /// </summary>
    private List<GaltaVia.ReturnReasonItem> ReturnReasons
    {
        get
        {
            if (_ReturnReasons == null)
            {
                _ReturnReasons = GaltaVia.Globals.ReturnReasons;
            }
            return _ReturnReasons;
        }
    }


    /// <summary>
    /// Each progress key is prefixed with ClientID, so two instances of this control in one session
    /// keep separate state. A missing key reads as false.
    /// </summary>
    protected bool ProcessingMark
    {
        get
        {
            if (Session[this.ClientID + "_ProcessingMark"] == null)
                return false;
            else
                return (bool)Session[this.ClientID + "_ProcessingMark"];
        }
        set { Session[this.ClientID + "_ProcessingMark"] = value; }
    }
    /// <summary>
    /// Set by the Cancel button and read by the worker before each item; EnableProgress clears it
    /// again.
    /// </summary>
    protected bool CancelMark
    {
        get
        {
            if (Session[this.ClientID + "_CancelMark"] == null)
                return false;
            else
                return (bool)Session[this.ClientID + "_CancelMark"];
        }
        set { Session[this.ClientID + "_CancelMark"] = value; }
    }
    /// <summary>
    /// Latest text written by the worker; null until something sets it.
    /// </summary>
    protected string ProgressMessage
    {
        get { return Session[this.ClientID + "_ProgressMessage"] as string; }
        set { Session[this.ClientID + "_ProgressMessage"] = value; }
    }
    /// <summary>
    /// Empty while idle or running, and non-empty only once the worker has finished.
    /// upanelProgress_Load treats a non-empty value as the signal to stop polling.
    /// </summary>
    protected string CompletedMarkMessage
    {
        get { return Session[this.ClientID + "_CompleteMark"] as string; }
        set { Session[this.ClientID + "_CompleteMark"] = value; }
    }


    /// <summary>
    /// Kept in ViewState so postbacks for paging and bulk actions see the same selection; reads 0
    /// when never set.
    /// </summary>
    private long DrillID
    {
        get
        {
            if (ViewState["DrillID"] != null)
                return int.Parse(ViewState["DrillID"].ToString());
            else
                return 0;
        }
        set { ViewState["DrillID"] = value; }
    }

    /// <summary>
    /// The setter also shows the bulk mark panel only at Institution level, so setting the level
    /// drives that visibility.
    /// </summary>
    private GaltaVia.BrowseEventArgs.BrowseLevel DrillLevel
    {
        get
        {
            if (ViewState["DrillLevel"] != null)
                return (GaltaVia.BrowseEventArgs.BrowseLevel)ViewState["DrillLevel"];
            else
                return 0;
        }
        set
        {
            ViewState["DrillLevel"] = value;
            pnlMarkAll.Visible = value == BrowseEventArgs.BrowseLevel.Institution;
        }
    }

    /// <summary>
    /// Total duplicate count supplied by the caller and used only for paging maths and the header.
    /// The first read from ViewState is cached in _ItemCount for the rest of the request.
    /// </summary>
    protected int ItemCount
    {
        get
        {
            if (!_ItemCount.HasValue)
            {
                _ItemCount = (int)ViewState["ItemCount"];
            }
            if (!_ItemCount.HasValue)
            {
                _ItemCount = -1;
            }
            return _ItemCount.Value;
        }
        set
        {
            _ItemCount = value;
            ViewState["ItemCount"] = value;
        }
    }
    private int? _ItemCount = default(int?);

    /// <summary>
    /// Day for the Date level, passed on to the duplicates query; null for the other levels.
    /// </summary>
    public DateTime? Day
    {
        get { return (DateTime?)ViewState["Day"]; }
        set { ViewState["Day"] = value; }
    }


    #region messaging

    /// <summary>
    /// Writes the message to the audit log, at item level when itemInfo is given. It then raises
    /// ControlErrorHandler so the host can display it. If logging throws, the failure is logged as
    /// an error and the event is still raised.
    /// </summary>
    private void ShowMessage(string message, MelsaRia.X9SQL.ItemIdentifier itemInfo = null)
    {
        DBLogger logger = new DBLogger("Screen Message/Duplicates");
        logger.UserID = GaltaVia.Globals.CurrentUser.UserID;
        try
        {
            if (itemInfo == null)
                logger.LogInformationMessage(EAuditType.General, message);
            else
                logger.LogItemInformationMessage(itemInfo, EAuditType.General, null, message);
        }
        catch (Exception ex)
        {
            logger.LogErrorMessage(ex, message);
        }

        if (ControlErrorHandler != null)
        {
            ControlErrorEventArgs Ev = new ControlErrorEventArgs(message);
            ControlErrorHandler(this, Ev);
        }
    }

    #endregion

    #region comm

    public event BrowseEventHandler NotifyParentHandler;
    /// <summary>
    /// Raises NotifyParentHandler with Level always set to DuplicateDetail, whatever level this
    /// control was showing.
    /// </summary>
    private void NotifyParent(BrowseEventArgs.BrowseAction Action, int ItemID, string ItemName)
    {
        if (NotifyParentHandler != null)
        {
            BrowseEventArgs BEA = new BrowseEventArgs(Action, ItemID, ItemName);
            BEA.Level = BrowseEventArgs.BrowseLevel.DuplicateDetail;
            NotifyParentHandler(this, BEA);
        }
    }

    #endregion

    /// <summary>
    /// Runs on every request: it wires the client toggleMarkAll script with the ClientIDs of the
    /// bulk reason list and the Mark button.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        ddlReturnReasonAll.Attributes.Add("onchange", string.Format("toggleMarkAll('{0}', '{1}');", ddlReturnReasonAll.ClientID.ToString(), btnMark.ClientID.ToString()));

        // Only the first load resets the progress state; later loads leave a running bulk action
        // alone.
        if (!IsPostBack)
        {
            EnableProgress(false);
        }
    }

    /// <summary>
    /// Stores "ViewDups" under DrillFrom, then passes the selected row's data key to the parent as
    /// a Selected action.
    /// </summary>
    protected void grdMatches_SelectedIndexChanged(object sender, EventArgs e)
    {
        // Take note of where I am coming from
        Session["DrillFrom"] = "ViewDups";
        int ItemID = Convert.ToInt32(grdMatches.SelectedDataKey.Value);
        string ItemName = "hello";
        NotifyParent(BrowseEventArgs.BrowseAction.Selected, ItemID, ItemName);
    }

    #region Display Data
    /// <summary>
    /// Dispay specialized from a action results
    /// </summary>
    /// <param name="BEA"></param>
    public void DisplaySpecial(BrowseEventArgs BEA)
    {
        // Assembles item detail criteria from the action result: its item status when one is
        // given, plus one criterion chosen by level.
        List<ItemDetailCriteria> detailCriteria = new List<ItemDetailCriteria>();

        // Use statuses from results request if they were provided
        if (BEA.ItemStatusFromAction != null)
        {
            detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((int)BEA.ItemStatusFromAction.Value).ToString()));
        }

        string selectedID = BEA.SelectedID.ToString();
        ItemDetailCriteria criteria = null;
        // Institution maps to the institution routing number, Agent to the payor routing number,
        // Lockbox to the deposit account number. Any other level adds no level criterion.
        switch (BEA.Level)
        {
            case GaltaVia.BrowseEventArgs.BrowseLevel.Institution:
                criteria = new ItemDetailCriteria(EItemDetailField.ECEInstitutionRoutingNum, selectedID);
                break;
            case GaltaVia.BrowseEventArgs.BrowseLevel.Agent:
                criteria = new ItemDetailCriteria(EItemDetailField.PayorRoutingNum, selectedID);
                break;
            case GaltaVia.BrowseEventArgs.BrowseLevel.Lockbox:
                criteria = new ItemDetailCriteria(EItemDetailField.BOFDDepAccountNum, selectedID);
                break;
            case GaltaVia.BrowseEventArgs.BrowseLevel.Date:
                //DEPOSIT_DATE has changed from a datetime to varchar so need to use CT operator
                if (BEA.Day != null)
                {
                    // The deposit date is matched with Like on the server's short date text, used
                    // as both bounds, and only active items are added.
                    string ServerDate = BEA.Day.Value.ToShortDateString();
                    criteria = new ItemDetailCriteria(EItemDetailField.DepositDate, ServerDate, ServerDate, EFieldCompareMethod.Like, EFieldOrder.NoOrder);
                    detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.IsActive, "1"));
                }

                break;
        }

        if (criteria != null)
        {
            detailCriteria.Add(criteria);
        }
    }

    /// <summary>
    /// Entry point from the parent. It binds the bulk reason list, stores the selection in
    /// ViewState and binds the grid at its current page index.
    /// </summary>
    public void DisplayItems(long DrillID, BrowseEventArgs.BrowseLevel Level, int itemCount, DateTime? day = null)
    {
        ddlReturnReasonAll.DataTextField = "ReturnText";
        ddlReturnReasonAll.DataValueField = "Key";
        ddlReturnReasonAll.DataSource = ReturnReasons;
        ddlReturnReasonAll.DataBind();

        this.DrillID = DrillID;
        // Assigning the level here also sets pnlMarkAll's visibility through the DrillLevel
        // setter.
        DrillLevel = Level;
        ItemCount = itemCount;
        this.Day = day;

        BindPagingGrid();
    }
    #endregion

    /// <summary>
    /// Used to tell user ctrl to refresh data without changing anything.
    /// Used for returning from an item change.
    /// </summary>
    public void RefreshData()
    {
        BindPagingGrid();
    }

    /// <summary>
    /// Called per grid row; header and footer rows return at once. A row whose item is the
    /// duplicate gets editable or read-only return controls, and any other row is shown as plain
    /// navy status text.
    /// </summary>
    protected void grdMatches_RowDataBound(object sender, GridViewRowEventArgs e)
    {
        if (!e.Row.RowType.Equals(DataControlRowType.DataRow))
            return;

        ItemDetail duplicate = e.Row.DataItem as ItemDetail;
        Label lblDupStatus = (Label)e.Row.FindControl("lblDupStatus");
        // A null IngestedAsDuplicate counts as false, so such rows read "Original".
        lblDupStatus.Text = (duplicate.IngestedAsDuplicate.GetValueOrDefault()) ? "Duplicate" : "Original";
        string itemID = duplicate.ItemID.ToString();
        TextBox txtID = (TextBox)e.Row.FindControl("hdnID");
        Label lblDupType = (Label)e.Row.FindControl("lblDupType");

        lblDupType.Text = duplicate.DuplicateTypeShortText;
        Label lblItemID = (Label)e.Row.FindControl("lblItemID");
        TextBox txtRoutingNum = (TextBox)e.Row.FindControl("txtRoutingNum");

        HtmlInputButton btnStatus = (HtmlInputButton)e.Row.FindControl("btnStatus");
        Label lblStatusLabel = (Label)e.Row.FindControl("lblStatus");
        HtmlInputButton btnSave = (HtmlInputButton)e.Row.FindControl("btnSave");
        DropDownList ddlReasons = (DropDownList)e.Row.FindControl("ddlReasons");
        System.Web.UI.WebControls.Image imgReasonError = (System.Web.UI.WebControls.Image)e.Row.FindControl("imgReasonError");
        System.Web.UI.WebControls.Image imgRoutingError = (System.Web.UI.WebControls.Image)e.Row.FindControl("imgRoutingError");
        bool isSuperUser = GaltaVia.Globals.IsSuperUser();
        bool isEditUser = GaltaVia.Globals.IsEditUser();

        // Set buttons
        btnMark.Enabled = isEditUser;
        // The bulk controls follow the edit role; setting them on every data row leaves them the
        // same as after the first row.
        btnUnMark.Enabled = isEditUser;
        ddlReturnReasonAll.Enabled = isEditUser;

        // canEdit groups by precedence: (super user and Returned) or not Returned, so returned
        // items are editable only by super users. The item must also be unreserved, and either the
        // returns setting is on with a positive ItemID or vendor mode is on, and the user must
        // have edit rights. Example: a returned item viewed by a non-super edit user gives false.
        if (duplicate.IsTheDuplicate.GetValueOrDefault())
        {
            // Set dependent editability of specific row
            bool canEdit = (isSuperUser && duplicate.ItemStatus == MelsaRia.X9SQL.EItemStatus.Returned || duplicate.ItemStatus != MelsaRia.X9SQL.EItemStatus.Returned)
                && duplicate.IsReserved.GetValueOrDefault(false) == false
                && ((MelsaRia.X9SQL.X9Settings.X9Returns_InForwards_OutReturns && duplicate.ItemID.GetValueOrDefault() > 0)
                || MelsaRia.X9SQL.X9Settings.VendorMode) && isEditUser;

            // Toggle row color
            if (lastColor == System.Drawing.Color.White)
                lastColor = System.Drawing.Color.LightGray;
            else
                lastColor = System.Drawing.Color.White;

            lblStatusLabel.Visible = false;
            btnStatus.Value = GaltaVia.Globals.ItemStatusText(duplicate.ItemStatus);
            ddlReasons.DataValueField = "Key";
            ddlReasons.DataTextField = "ReturnText";
            ddlReasons.DataSource = ReturnReasons;
            ddlReasons.DataBind();
            // The reason list is preselected only when the item's ReturnReasonKey resolves to a
            // return code.
            ReturnCode returnReason = X9Settings.GetReturnCode(duplicate.ReturnReasonKey);
            if (returnReason != null)
                ddlReasons.SelectedValue = returnReason.Key;
            // True only for returned items that also pass canEdit; it is handed to the client
            // status script as an argument.
            bool canEditReturned = duplicate.ItemStatus == EItemStatus.Returned ? canEdit : false;

            if (canEdit)
            {
                // The client scripts find this row's controls through the ClientIDs passed here,
                // together with the item id and DIN.
                btnSave.Attributes.Add("onclick", "SaveRow('" + itemID + "', '" + duplicate.PayorSequenceNum + "', '" + btnStatus.ClientID.ToString() + "', '" + ddlReasons.ClientID.ToString() + "', '" + txtRoutingNum.ClientID.ToString() + "', '" + btnSave.ClientID.ToString() + "');");
                btnStatus.Attributes.Add("onclick",
                    string.Format("ChangeStatusLabel('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}');", txtID.ClientID, btnStatus.ClientID, ddlReasons.ClientID, txtRoutingNum.ClientID, imgReasonError.ClientID, imgRoutingError.ClientID, isSuperUser,
                    btnSave.ClientID.ToString(), canEditReturned, MelsaRia.X9SQL.X9Settings.ScheduleReturnICL));

                // ValidateRow is wired to both fields; the numeric argument is 0 when it comes
                // from the reason list and 1 when it comes from the routing box.
                ddlReasons.Attributes.Add("onblur", "ValidateRow('" + itemID + "', '" + ddlReasons.ClientID.ToString() + "', '" + txtRoutingNum.ClientID.ToString() + "', '" + imgReasonError.ClientID + "', '" + imgRoutingError.ClientID + "', 0, true);");
                ddlReasons.Attributes.Add("onchange", string.Format("ReasonSelected('{0}','{1}','{2}');", ddlReasons.ClientID.ToString(), imgReasonError.ClientID, btnSave.ClientID.ToString()));
                txtRoutingNum.Attributes.Add("onblur", "ValidateRow('" + itemID + "', '" + ddlReasons.ClientID.ToString() + "', '" + txtRoutingNum.ClientID.ToString() + "', '" + imgReasonError.ClientID + "', '" + imgRoutingError.ClientID + "', 1, true);");
                txtRoutingNum.Attributes.Add("onkeyup", "MarkChange('" + btnSave.ClientID.ToString() + "');");
            }
            else
            {
                // Read-only path: the status button, reason list and routing box are swapped for
                // labels, and the error icons are hidden.
                lblStatusLabel.Visible = true;
                btnStatus.Visible = false;

                Label lblReason = (Label)e.Row.FindControl("lblReason");
                lblReason.Text = GaltaVia.Globals.GetReturnReasonText(duplicate.ReturnReasonChar, duplicate.ReturnReasonCatalystCode);
                lblReason.Visible = true;
                ddlReasons.Visible = false;
                imgReasonError.Visible = false;

                Label lblRoutingNum = (Label)e.Row.FindControl("lblRoutingNum");
                lblRoutingNum.Visible = true;
                txtRoutingNum.Visible = false;
                imgRoutingError.Visible = false;
            }

            // Special item styles
            if (duplicate.ItemStatus == MelsaRia.X9SQL.EItemStatus.MarkedForReturn)
            {
                // A reason of a single space is treated as no reason chosen and flagged invalid.
                if (duplicate.ReturnReasonChar == " ")
                {
                    ddlReasons.CssClass = "invalidElement";
                    imgReasonError.ImageUrl = "../Images/errorIcon.gif";
                }
                else
                {
                    ddlReasons.CssClass = "validElement";
                    imgReasonError.ImageUrl = "../Images/Clear.gif";
                }
                // The return routing number must be exactly 9 characters after trimming. For
                // example, "12345678" or an empty value shows the error icon.
                if (string.IsNullOrEmpty(duplicate.ReturnRoutingNum) || duplicate.ReturnRoutingNum.Trim().Length != 9)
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
            }
            else
            {
                // Disable change controls
                ddlReasons.Enabled = false;
                txtRoutingNum.Enabled = false;
                if (duplicate.ItemStatus == MelsaRia.X9SQL.EItemStatus.Presented)
                    btnStatus.Attributes.Add("class", "ButtonPresented");
                else
                    btnStatus.Attributes.Add("class", "ButtonReturned");

            }

            e.Row.ForeColor = System.Drawing.Color.Black;
        }
        else
        {
            // Non-duplicate row, the item the duplicate matches: every edit control is hidden and
            // only the status text is shown.
            txtRoutingNum.Visible = false;
            btnStatus.Visible = false;
            btnSave.Visible = false;
            lblStatusLabel.Visible = true;
            lblStatusLabel.Text = GaltaVia.Globals.ItemStatusText(duplicate.ItemStatus);
            ddlReasons.Visible = false;
            txtRoutingNum.Enabled = false;
            e.Row.ForeColor = System.Drawing.Color.Navy;
        }

        // Both row kinds take the current band colour, so each original is shaded like the
        // duplicate row bound just before it.
        e.Row.BackColor = lastColor;
        e.Row.CssClass = "DuplicateRow";
    }

    /// <summary>
    /// MarkOrUnmarkAll
    /// </summary>
    /// <param name="mark"></param>
    /// <param name="progressCallback"></param>
    /// <param name="completedCallback"></param>
    private void MarkOrUnmarkAll(bool mark, MarkProgressDelegate progressCallback, MarkCompletedDelegate completedCallback)
    {
        // Runs on the worker thread and reads user and session through markUserID and markSession.
        // Unmarking considers only items marked for return. Marking also includes presented items,
        // so already-marked items are marked again with the chosen reason.
        string method = (mark) ? "Mark" : "Unmark";

        DBLogger logger = new DBLogger(method + " for return");
        string lastMessage = "";
        try
        {
            progressCallback(method + "ing...");
            int UserID = markUserID;
            logger.UserID = UserID;
            List<string> statuses = new List<string>();
            statuses.Add(((int)EItemStatus.MarkedForReturn).ToString());
            if (mark)
                statuses.Add(((int)EItemStatus.Presented).ToString());

            string connectionString = GaltaVia.Globals.ConnectionString;
            // The bulk return code comes from the reason chosen in the list when the button was
            // clicked.
            ReturnCode returnCode = X9Settings.GetReturnCode(ddlReturnReasonAll.SelectedValue);
            X9Wrapper wrapper = new X9Wrapper();

            // Get list
            QueryOptions queryOptions = new QueryOptions();
            queryOptions.QueryRows = EQueryRows.All;
            List<ItemDetailCriteria> detailCriteria = new List<ItemDetailCriteria>();
            // Only Institution, Agent and Lockbox build a query. Any other level throws, which the
            // catch below turns into the failure message.
            switch (DrillLevel)
            {
                case BrowseEventArgs.BrowseLevel.Institution:
                    detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.ECEInstitutionRoutingNum, DrillID.ToString()));
                    break;
                case BrowseEventArgs.BrowseLevel.Agent:
                    detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.PayorRoutingNum, DrillID.ToString()));
                    break;
                case BrowseEventArgs.BrowseLevel.Lockbox:
                    detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.BOFDDepAccountNum, DrillID.ToString()));
                    break;
                default:
                    throw new Exception(string.Format("{0} item(s) not supported for {1}", method, DrillLevel));
            }
            detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, statuses, EFieldOrder.NoOrder));
            detailCriteria.Add(new ItemDetailCriteria(EItemDetailField.IsTheDuplicate, "1"));

            // The query returns only the duplicate rows, with no paging, using the level criterion
            // and the status list.
            List<ItemDetail> items = wrapper.ItemList(detailCriteria, queryOptions.Start, queryOptions.Top, EItemType.ForwardItem, true);
            logger.LogInformationMessage(string.Format("{0}ing {1} item(s) for return...", method, items.Count));

            // For each item, Mark/Unmark it
            int cantWorkCount = 0, itemCount = 0, errorCount = 0, successCount = 0;
            foreach (ItemDetail duplicate in items)
            {
                // Cancel is checked before each item, so items already processed keep their new
                // state.
                if (CancelMark)
                    break;

                itemCount++;
                progressCallback(string.Format("{0}ing {1} of {2}. DIN {3}", method, itemCount, items.Count, duplicate.PayorSequenceNum));

                // Preferable to use really short circuit logic
                if (duplicate.IsReserved.GetValueOrDefault(false) && duplicate.ReservedUserID != UserID)
                {
                    logger.LogItemInformationMessage(duplicate.ItemIdentifier, EAuditType.General, null, string.Format("Item is reserved and cannot be {0}ed", method.ToLower()));
                    cantWorkCount++;
                    continue;
                }

                bool marked = false;
                if (mark)
                    marked = X9ReturnClient.MarkItemForReturn(connectionString, duplicate.ItemID.Value, returnCode.Code, returnCode.CatalystCode, null);
                else
                    marked = X9ReturnClient.UnmarkItemForReturn(connectionString, duplicate.ItemID.Value, false);
                if (marked)
                    successCount++;
                else
                    errorCount++;
            }

            // Builds the summary. For 10 items with 7 successes, 1 failure and 2 reserved, it
            // reads "1 failures. Considered 10 item(s). 7 item(s) were marked for return. 2
            // item(s) were reserved and could not be updated." After a cancel, Considered still
            // reports the full list count.
            string cancelledMessage = (CancelMark) ? "Cancelled. " : "";
            string errors = (errorCount > 0) ? errorCount.ToString() + " failures. " : "";
            string warnings = (cantWorkCount > 0) ? string.Format("{0} item(s) were reserved and could not be updated. ", cantWorkCount) : "";
            logger.LogInformationMessage(string.Format("{0}{1}Considered {2} item(s). {3} item(s) were {4}ed for return. {5}", cancelledMessage, errors, items.Count, successCount, method.ToLower(), warnings));

            // The logger's LastMessage becomes the completion text handed to the callback.
            lastMessage = logger.LastMessage;
        }
        catch (Exception e)
        {
            // On any exception the completion text is this fixed failure sentence, so polling
            // still ends with a message.
            lastMessage = string.Format("Unable to {0} item for return", method.ToLower());
            logger.LogErrorMessage(e, lastMessage);
        }
        finally
        {
            // The completion callback runs in every case, which is what stops the poller.
            completedCallback(lastMessage);
        }
    }

    #region grid population

    /// <summary>
    /// Fetches one page, with 1-based rows. Page index 2 with page size 25 gives Start 51 and End
    /// 75.
    /// </summary>
    protected void BindPagingGrid()
    {
        try
        {
            int pageSize = int.Parse(ddlPageSize.SelectedValue);

            X9Wrapper wrapper = new X9Wrapper();
            QueryOptions queryOptions = new QueryOptions();
            queryOptions.QueryRows = EQueryRows.ByStartEnd;

            // Rows
            queryOptions.Start = pageSize * grdMatches.PageIndex + 1;
            queryOptions.End = queryOptions.Start + pageSize - 1;

            int TotalRows = ItemCount;

            #region Calculations

            // Now this can be used by the page grid to display the right total count

            int virtualPageSize = (TotalRows) / pageSize;

            // The result is really a page count: 101 rows at 25 per page gives 4 remainder 1, so 5
            // pages.
            if (TotalRows % pageSize > 0)
                virtualPageSize += 1;

            #endregion

            List<ItemDetail> duplicates = wrapper.DuplicatesList(queryOptions, DrillLevel, DrillID, Day);

            #region Consistency
            // An empty page throws, and the catch shows "No data" through ShowMessage instead of
            // binding.
            if (duplicates.Count == 0)
                throw new Exception("No data");
            #endregion


            // Page size and virtual count are derived from the rows returned. Five pages with 25
            // rows returned gives a virtual count of 125, which lets the grid draw its pager.
            grdMatches.VirtualItemCount = duplicates.Count * virtualPageSize;
            grdMatches.PageSize = duplicates.Count;
            grdMatches.DataSource = duplicates;
            grdMatches.DataBind();

            lblHeader.Text = string.Format("({0} Duplicates)", ItemCount);

            // When the returns setting is off, the bulk panel and the three return columns are
            // hidden.
            if (!X9Settings.X9Returns_InForwards_OutReturns)
            {
                pnlMarkAll.Visible = false;
                Globals.HideColumn(grdMatches, "Status");
                Globals.HideColumn(grdMatches, "Reason for Return");
                Globals.HideColumn(grdMatches, "Return Routing #");
            }

            GaltaVia.Globals.HideGridLine(grdMatches);
            GaltaVia.Globals.ReLabelColumn(grdMatches, "DIN", GaltaVia.Globals.PayorSequenceNumLabel);
        }
        catch (Exception ex)
        {
            ShowMessage(ex.Message, null);
        }
    }

    #region Grid Paging Events

    /// <summary>
    /// Stores the new index, then rebinds, since the grid holds only the current page.
    /// </summary>
    protected void grdMatches_PageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        grdMatches.PageIndex = e.NewPageIndex;
        BindPagingGrid();
    }

    /// <summary>
    /// A new page size restarts at the first page so Start stays within the data.
    /// </summary>
    protected void ddlPageSize_SelectedIndexChanged(object sender, EventArgs e)
    {
        grdMatches.PageIndex = 0;
        BindPagingGrid();
    }

    /// <summary>
    /// Release: CommandArgument is the row index. The item id comes from the row's first data key
    /// and the DIN from the PayorSequenceNum cell text; on success the grid is rebound before the
    /// message.
    /// </summary>
    protected void grdMatches_OnRowCommand(object sender, GridViewCommandEventArgs e)
    {
        // Release a specific item
        if (e.CommandName == "Release")
        {
            int index = Convert.ToInt32(e.CommandArgument);
            long itemID = Convert.ToInt32(grdMatches.DataKeys[index][0]);
            int PayorSequenceNumIndex = Globals.GetColumnIndexByName(grdMatches.Rows[index], "PayorSequenceNum");
            string DIN = grdMatches.Rows[index].Cells[PayorSequenceNumIndex].Text;
            MelsaRia.X9SQL.ItemIdentifier itemIdentifier = new MelsaRia.X9SQL.ItemIdentifier(MelsaRia.X9SQL.EItemType.ForwardItem, itemID);
            if (!X9Reserve.ManuallyReleaseItem(new ConnectionInfo(GaltaVia.Globals.ConnectionString), itemIdentifier))
                ShowMessage("Unable to release item " + DIN, itemIdentifier);
            else
            {
                BindPagingGrid();
                ShowMessage("Released item " + DIN, itemIdentifier);
            }
        }
    }

    #endregion

    #endregion

    #region mark asynch
    /// <summary>
    /// Writes both keys under the lock. Setting CompletedMarkMessage is what upanelProgress_Load
    /// detects as the end of the run.
    /// </summary>
    protected void MarkCompletedCallback(string msg)
    {
        lock (markLock)
        {
            ProgressMessage = msg;
            CompletedMarkMessage = msg;
        }
    }

    /// <summary>
    /// Called by the worker before the first item and before each item, replacing the text the
    /// poller shows.
    /// </summary>
    protected void MarkProgressCallback(string msg)
    {
        lock (markLock)
        {
            ProgressMessage = msg;
        }
    }

    /// <summary>
    /// EnableProgress(true) resets the flags and starts the timer first. Session and user are
    /// captured before the thread starts because the worker cannot get them from a request. The
    /// thread is not joined, so the request returns at once.
    /// </summary>
    protected void btnMark_Click(object sender, EventArgs e)
    {
        EnableProgress(true);
        markSession = base.Session;
        markUserID = GaltaVia.Globals.CurrentUser.UserID;

        Thread t = new Thread(() =>
        {
            this.MarkOrUnmarkAll(true, MarkProgressCallback, MarkCompletedCallback);
        });
        t.Start();
    }

    /// <summary>
    /// Same flow as btnMark_Click, with the worker told to unmark.
    /// </summary>
    protected void btnUnMark_Click(object sender, EventArgs e)
    {
        EnableProgress(true);
        markSession = base.Session;
        markUserID = GaltaVia.Globals.CurrentUser.UserID;

        Thread t = new Thread(() =>
        {
            this.MarkOrUnmarkAll(false, MarkProgressCallback, MarkCompletedCallback);
        });
        t.Start();
    }

    /// <summary>
    /// Only sets the flag; the worker stops at its next per-item check and still reports a summary.
    /// </summary>
    protected void btnCancel_Click(object sender, EventArgs e)
    {
        lock (markLock)
        {
            // Cancel check should occur in processing thread
            CancelMark = true;
        }
    }

    /// <summary>
    /// Runs on each timer-driven partial postback. A completion message is shown, progress is
    /// turned off and the grid rebound; EnableProgress clears the message, so the last branch then
    /// runs again harmlessly. While running, the label shows "Cancelled" or the latest progress,
    /// and it is rewritten only when the text changed.
    /// </summary>
    protected void upanelProgress_Load(object sender, EventArgs e)
    {
        if (!string.IsNullOrEmpty(CompletedMarkMessage))
        {
            ShowMessage(CompletedMarkMessage, null);
            EnableProgress(false);
            RefreshData();
        }

        if (ProcessingMark && string.IsNullOrEmpty(CompletedMarkMessage))
        {
            string text = (CancelMark) ? "Cancelled" : ProgressMessage;
            if (lblProgress.Text != text)
                lblProgress.Text = text;
        }

        if (!ProcessingMark && string.IsNullOrEmpty(CompletedMarkMessage))
        {
            EnableProgress(false);
        }
    }

    /// <summary>
    /// Resets cancel and both messages under the lock, switches the timer and Cancel button on or
    /// off, and sets ProcessingMark. The panel is then told to refresh.
    /// </summary>
    private void EnableProgress(bool enabled)
    {
        lock (markLock)
        {
            CancelMark = false;
            CompletedMarkMessage = "";
            ProgressMessage = "Processing...";
            timerProgress.Enabled = enabled;
            btnCancel.Visible = enabled;
            ProcessingMark = enabled;
            lblProgress.Text = (enabled) ? ProgressMessage : "";
        }
        upanelProgress.Update();
    }

    #endregion

    /// <summary>
    /// Rebinds the grid from the stored selection without changing the page index.
    /// </summary>
    protected void btnRefresh_RefreshButtonClicked(object sender, EventArgs e)
    {
        RefreshData();
    }
}
