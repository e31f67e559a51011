/*
 * Filters a database log and shows one page at a time in gvwDBLog. DisplayLog resets the filters
 * to defaults (today, empty RRN and DIN ranges), reloads the user list and audit types, and can
 * narrow to one return reference number or DIN before calling Filter. Filter validates the
 * "LogFilter" group and turns each control's state into a LogEntryCriteriaP. BindHistory then runs
 * a count query and a query for one page of rows, and binds them with a virtual item count. Filter
 * changes reset the grid to its first page; paging events only move the page index.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using UtilityWeb;
using GaltaVia;

public partial class ucDBLogDisplay : System.Web.UI.UserControl
{
    protected const int MaxMessageDisplayLength = 150;

    public event EventHandler BackClicked;

    public void DisplayLog(long? returnReferenceNumber = null, string backButtonText = null, string din = null)
    {
        ucDateRangeFilter1.Reset(ucDateRangeFilter.DateRange.Today);
        txtRrnHigh.Text = txtRrnLow.Text = string.Empty;
        txtDinHigh.Text = txtDinLow.Text = string.Empty;

        RefreshUsers();
        RefreshAuditTypes();

        // Writing the same number into both boxes makes the range a single value. The date range
        // widens to All so older entries match, and four levels are checked; Techy is left as it
        // was.
        if (returnReferenceNumber != null)
        {
            txtRrnHigh.Text = txtRrnLow.Text = returnReferenceNumber.Value.ToString();
            ucDateRangeFilter1.SelectedDateRange = ucDateRangeFilter.DateRange.All;
            chkShowItemInfo.Checked = true;
            chkShowErrors.Checked = true;
            chkShowWarnings.Checked = true;
            chkShowInformation.Checked = true;
        }

        if (!string.IsNullOrEmpty(din))
        {
            txtDinHigh.Text = txtDinLow.Text = din;
            ucDateRangeFilter1.SelectedDateRange = ucDateRangeFilter.DateRange.All;
            chkShowItemInfo.Checked = true;
            chkShowErrors.Checked = true;
            chkShowWarnings.Checked = true;
            chkShowInformation.Checked = true;
        }

        if (!string.IsNullOrWhiteSpace(backButtonText))
        {
            btnBack.Visible = true;
            btnBack.Text = backButtonText;
        }

        // Item25ReturnMode hides the RRN filter here, and BindHistory hides the RRN grid column as
        // well.
        if (X9Settings.Item25ReturnMode)
        {
            pnlRRN.Visible = false;
        }

        if (X9Settings.ReturnDepositMode)
        {
            pnlDIN.Visible = false;
        }

        Filter();
    }

    private bool IsHomePage
    {
        get
        {
            return Request.QueryString["M"] == "Home";
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // With M=Home in the query string the initial load is skipped, and the grid stays empty
        // until DisplayLog is called.
        if (!Page.IsPostBack && !IsHomePage)
        {
            DisplayLog();
        }

        // Event handlers are not kept between requests, so this is attached on every request,
        // postbacks included. A date range change returns the grid to page one.
        ucDateRangeFilter1.NotifyParentHandler += (s1, e1) => { gvwDBLog.PageIndex = 0; Filter(); };
    }

    protected void btnBack_OnClick(object sender, EventArgs e)
    {
        if (BackClicked != null)
        {
            BackClicked(this, EventArgs.Empty);
        }
    }

    protected void OnFilterChanged(object sender, EventArgs e)
    {
        gvwDBLog.PageIndex = 0;
        Filter();
    }

    protected void chkShowItemAudit_OnCheckedChanged(object sender, EventArgs e)
    {
        // Rebuilding the list sets every audit checkbox to match chkShowItemAudit, so turning it
        // on selects all types.
        RefreshAuditTypes();
        OnFilterChanged(sender, e);
    }

    protected void btnAuditTypesDefaultItem_OnClick(object sender, EventArgs e)
    {
        var chkAt = (from RepeaterItem i in rptAuditTypes.Items
                     select (CheckBox)i.FindControl("chkAuditType")).ToList();

        foreach (var chk in chkAt)
        {
            // Matches on the displayed checkbox text, so these names must match the repeater's
            // labels exactly; every other type is checked.
            chk.Checked = chk.Text != "Server" &&
                            chk.Text != "File Load" &&
                            chk.Text != "Navigation" &&
                            chk.Text != "Update Item" &&
                            chk.Text != "General";
        }

        chkShowItemInfo.Checked = true;
        Filter();
    }

    protected void btnAuditTypesDefaultFile_OnClick(object sender, EventArgs e)
    {
        var chkAt = (from RepeaterItem i in rptAuditTypes.Items
                     select (CheckBox)i.FindControl("chkAuditType")).ToList();

        foreach (var chk in chkAt)
        {
            // Leaves only "File Load" checked; the level checkboxes are not touched.
            chk.Checked = (chk.Text == "File Load");
        }

        Filter();
    }

    protected void btnAuditTypesSelectAll_OnClick(object sender, EventArgs e)
    {
        (from RepeaterItem i in rptAuditTypes.Items
         select (CheckBox)i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = true);

        Filter();
    }

    protected void btnAuditTypesDeselectAll_OnClick(object sender, EventArgs e)
    {
        (from RepeaterItem i in rptAuditTypes.Items
         select (CheckBox)i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = false);

        Filter();
    }

    protected void ddlPageSize_OnSelectedIndexChanged(object sender, EventArgs e)
    {
        gvwDBLog.PageIndex = 0;
        OnFilterChanged(sender, e);
    }

    protected void gvwDBLog_OnPageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        // Only the index changes here; BindHistory derives the first row to fetch from it.
        gvwDBLog.PageIndex = e.NewPageIndex;
        Filter();
    }

    private void RefreshUsers()
    {
        var userInfos = new X9User(Globals.ConnectionString).GetUsers;
        // The empty first entry means no user filter, because Filter skips the UserId criterion
        // when the value is blank.
        ddlUsers.Items.Add(new System.Web.UI.WebControls.ListItem(string.Empty, string.Empty));
        foreach (UserInfo ui in userInfos)
            ddlUsers.Items.Add(new System.Web.UI.WebControls.ListItem(ui.UserName, ui.UserName));
    }

    private void RefreshAuditTypes()
    {
        // Audit types are sorted by enum name. Filter later rebuilds the enum value from each
        // checkbox's text with spaces removed.
        var auditTypes =
            Enum.GetValues(typeof(EAuditType)).OfType<EAuditType>().OrderBy(at => at.ToString()).ToList();

        // This only trims the choices offered. List.Remove does nothing for a value that is not
        // present.
        if (X9Settings.Item25ReturnMode && chkShowItemAudit.Checked)
        {
            auditTypes.Remove(EAuditType.CreateReturn);
            auditTypes.Remove(EAuditType.CutOffDepositCompleted);
            auditTypes.Remove(EAuditType.DuplicateRItem);
            auditTypes.Remove(EAuditType.DeleteItemFrmReurn);
            auditTypes.Remove(EAuditType.ExportItem);
            auditTypes.Remove(EAuditType.ExportItemList);
            auditTypes.Remove(EAuditType.ExportItemImages);
            auditTypes.Remove(EAuditType.CreateItem);
            auditTypes.Remove(EAuditType.UpdateItemCorrections);
            auditTypes.Remove(EAuditType.UpdateItemKeying);
            auditTypes.Remove(EAuditType.AccountBalancingCompleted);
            auditTypes.Remove(EAuditType.CutOffDepositCompleted);
            auditTypes.Remove(EAuditType.AddComment);
            auditTypes.Remove(EAuditType.ItemEdit);
            auditTypes.Remove(EAuditType.ReassignSequence);
            auditTypes.Remove(EAuditType.ItemRTA);
            auditTypes.Remove(EAuditType.RenumberItemRti);
            auditTypes.Remove(EAuditType.DuplicateItemCreated);
            auditTypes.Remove(EAuditType.ChangeProcDate);
            auditTypes.Remove(EAuditType.ReassignItem);
            auditTypes.Remove(EAuditType.SurChargeVoided);
            auditTypes.Remove(EAuditType.SurChargeRestored);
        }

        rptAuditTypes.DataSource = auditTypes;
        rptAuditTypes.DataBind();

        // The fieldset's visibility follows chkShowItemAudit, and so does each checkbox's checked
        // state below.
        if (!chkShowItemAudit.Checked)
        {
            fieldSetAuditTypes.Visible = false;
        }
        else
        {
            fieldSetAuditTypes.Visible = true;
        }

        (from RepeaterItem i in rptAuditTypes.Items
         select (CheckBox)i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = chkShowItemAudit.Checked);
    }

    private void BindHistory(List<MelsaRia.X9SQL.Query.LogEntryCriteriaP> LECList)
    {
        // The selected value must parse as an integer, or Convert.ToInt32 throws.
        gvwDBLog.PageSize = Convert.ToInt32(ddlPageSize.SelectedValue);
        gvwDBLog.EmptyDataText = "No matching records found.";

        // StartRow is 1-based. Example: page size 25 at page index 2 gives Start 51 and End 76.
        int StartRow = gvwDBLog.PageSize * gvwDBLog.PageIndex + 1;
        int MaxRows = gvwDBLog.PageSize;

        var xq = Globals.NewX9Query();
        var queryOptions = new QueryOptions { QueryRows = EQueryRows.MinAndMax, Start = StartRow, End = StartRow + MaxRows };
        // The total count feeds VirtualItemCount, so the pager can show every page even though
        // only one page of rows is bound. This works when custom paging is enabled on the grid.
        long Count = xq.CountLogEnties(queryOptions, LECList);
        var x9qList = xq.GetLogEntries(queryOptions, LECList);

        // Columns are found by header text, so renaming a header in the markup breaks these
        // toggles. The mode checks run after the detail checks, so Item Category stays hidden in
        // Item25ReturnMode even when details are shown.
        foreach (var c in gvwDBLog.Columns)
        {
            var field = c as DataControlField;

            if (field.HeaderText == "Techy Info")
            {
                field.Visible = chkShowDetails.Checked;
            }

            if (field.HeaderText == "Benchmark")
            {
                field.Visible = chkShowDetails.Checked;
            }

            if (field.HeaderText == "Audit To" || field.HeaderText == "Audit From")
            {
                field.Visible = chkShowDetails.Checked;
            }

            if (field.HeaderText == "Item" || field.HeaderText == "Return Item" || field.HeaderText == "Item Category" || field.HeaderText == "Item Status")
            {
                field.Visible = chkShowDetails.Checked;
            }

            if (field.HeaderText == "Computer")
            {
                field.Visible = chkShowDetails.Checked;
            }

            // Hide RRN column in the return item log
            if (field.HeaderText == "RRN" && X9Settings.Item25ReturnMode)
            {
                field.Visible = false;
            }

            // Hide Item Category column in the return item log
            if (field.HeaderText == "Item Category" && X9Settings.Item25ReturnMode)
            {
                field.Visible = false;
            }

            // Hide DIN column in the return item log
            if (field.HeaderText == "DIN" && X9Settings.ReturnDepositMode)
            {
                field.Visible = false;
            }
        }

        // The long count is clamped to int.MaxValue because VirtualItemCount is an int.
        gvwDBLog.VirtualItemCount = (int)(Count < int.MaxValue ? Count : int.MaxValue);
        gvwDBLog.DataSource = x9qList; gvwDBLog.DataBind();
    }

    public void Filter()
    {
        // If validation fails, the grid keeps its previous contents.
        Page.Validate("LogFilter");
        if (!Page.IsValid)
        {
            return;
        }

        // The date filter is reset to its own current range before FromDate and ToDate are read.
        ucDateRangeFilter1.Reset(ucDateRangeFilter1.SelectedDateRange);

        // An empty From means midnight today and an empty To means now. Non-empty text goes
        // through Convert.ToDateTime, which throws on unparseable input.
        DateTime dtFrom = DateTime.Today;
        DateTime dtTo = DateTime.Now;

        if (ucDateRangeFilter1.FromDate.Length > 0)
        {
            dtFrom = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
        }

        if (ucDateRangeFilter1.ToDate.Length > 0)
        {
            dtTo = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
        }

        var lecList = new List<LogEntryCriteriaP>(1);
        // The EventOccurred range sorts newest first; the next criterion only sorts, on
        // idxEventOccurred.
        lecList.Add(new LogEntryCriteriaP(ELogEntryField.EventOccurred, dtFrom.ToString(), dtTo.ToString(), EFieldOrder.OrderByDescending));

        var orderBelow = new LogEntryCriteriaP() { FieldTag = ELogEntryField.idxEventOccurred, FieldOrder = EFieldOrder.OrderByDescending, SortFieldOnly = true, };
        lecList.Add(orderBelow);

        var chkStrings = new List<string>();
        // Levels are sent as the integer values of EDBLogLevel, written as strings.
        if (chkShowInformation.Checked) { chkStrings.Add(((int)EDBLogLevel.Information).ToString()); }
        if (chkShowWarnings.Checked) { chkStrings.Add(((int)EDBLogLevel.Warning).ToString()); }
        if (chkShowErrors.Checked) { chkStrings.Add(((int)EDBLogLevel.Error).ToString()); }
        if (chkShowTechy.Checked) { chkStrings.Add(((int)EDBLogLevel.Techy).ToString()); }
        if (chkShowItemInfo.Checked) { chkStrings.Add(((int)EDBLogLevel.ItemInfo).ToString()); }
        // The grid is cleared without calling BindHistory, so the page size and virtual count are
        // not updated.
        if (chkStrings.Count == 0)
        {
            // Nothing is checked, so don't display any records
            gvwDBLog.DataSource = null; gvwDBLog.DataBind();
            return;
        }
        lecList.Add(new LogEntryCriteriaP(ELogEntryField.LogLevel, chkStrings, EFieldOrder.OrderByAscending));

        if (chkShowItemAudit.Checked)
        {
            // Example: "File Load" becomes "FileLoad" and then that enum member's integer.
            // Enum.Parse throws if the text names no member. With no type checked, no EventType
            // criterion is added, so every event type matches.
            var eaStrings = (from RepeaterItem i in rptAuditTypes.Items
                             select (CheckBox)i.FindControl("chkAuditType")).Where(chk => chk.Checked).Select(chk => ((int)Enum.Parse(typeof(EAuditType), chk.Text.Replace(" ", ""))).ToString()).ToList();

            if (eaStrings.Any())
            {
                lecList.Add(new LogEntryCriteriaP(ELogEntryField.EventType, eaStrings, EFieldOrder.OrderByAscending));
            }
        }

        // Only "Incoming" and "Outgoing" add a file-direction criterion; any other value leaves
        // direction unfiltered.
        string chkLstFileTypesValue = chkLstFileTypes.SelectedValue;
        if (chkLstFileTypesValue == "Incoming")
        {
            lecList.Add(new LogEntryCriteriaP(ELogEntryField.IncomingFileFlag, Boolean.TrueString, EFieldOrder.SortOnly));
        }
        if (chkLstFileTypesValue == "Outgoing")
        {
            lecList.Add(new LogEntryCriteriaP(ELogEntryField.IncomingFileFlag, Boolean.FalseString, EFieldOrder.SortOnly));
        }

        // A blank end takes the other end's value. Example: low "" and high "1200" becomes 1200 to
        // 1200.
        if (!string.IsNullOrWhiteSpace(txtRrnLow.Text) || !string.IsNullOrWhiteSpace(txtRrnHigh.Text))
        {
            var rrnLow = txtRrnLow.Text.Trim();
            var rrnHigh = txtRrnHigh.Text.Trim();

            if (rrnLow == "")
            {
                rrnLow = rrnHigh;
            }

            if (rrnHigh == "")
            {
                rrnHigh = rrnLow;
            }
            lecList.Add(new LogEntryCriteriaP(ELogEntryField.ReturnXRefNumber, rrnLow, rrnHigh, EFieldOrder.SortOnly));
        }

        // The DIN range fills a blank end from the other one, in the same way as RRN.
        if (!string.IsNullOrWhiteSpace(txtDinLow.Text) || !string.IsNullOrWhiteSpace(txtDinHigh.Text))
        {
            var dinLow = txtDinLow.Text.Trim();
            var dinHigh = txtDinHigh.Text.Trim();

            if (dinLow == "")
            {
                dinLow = dinHigh;
            }

            if (dinHigh == "")
            {
                dinHigh = dinLow;
            }

            lecList.Add(new LogEntryCriteriaP(ELogEntryField.DepositTicketID, dinLow, dinHigh, EFieldOrder.SortOnly));
        }

        var userId = ddlUsers.SelectedValue;
        if (!string.IsNullOrWhiteSpace(userId))
        {
            lecList.Add(new LogEntryCriteriaP(ELogEntryField.UserId, userId, EFieldOrder.OrderByAscending));
        }

        BindHistory(lecList);
    }
}
