using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.Security;
using System.Web.UI.WebControls.WebParts;

using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucDBLogDisplay : System.Web.UI.UserControl
{
    protected const int MaxMessageDisplayLength = 150;

    public event EventHandler BackClicked;

    public void DisplayLog(long? returnReferenceNumber = null, string backButtonText = null, string din = null)
    {
        this.ucDateRangeFilter1.Reset(ucDateRangeFilter.DateRange.Today);
        this.txtRrnLow.Text = this.txtRrnHigh.Text = string.Empty;

        // populate the dropdown lists with values
        this.RefreshUsers();
        this.RefreshAuditTypes();

        // display all log items for the RRN
        if (returnReferenceNumber.HasValue)
        {
            // A single RRN shows its whole history, so the date limit is lifted and every severity
            // except techy is enabled.
            this.txtRrnLow.Text = this.txtRrnHigh.Text = returnReferenceNumber.Value.ToString();
            this.ucDateRangeFilter1.SelectedDateRange = ucDateRangeFilter.DateRange.All;
            this.chkShowItemInfo.Checked = true;
            this.chkShowErrors.Checked = true;
            this.chkShowWarnings.Checked = true;
            this.chkShowInformation.Checked = true;
        }

        if (!string.IsNullOrEmpty(din))
        {
            // The same widening applies for a DIN, and it is applied after the RRN block, so both
            // can be set together.
            this.txtDinLow.Text = this.txtDinHigh.Text = din;
            this.ucDateRangeFilter1.SelectedDateRange = ucDateRangeFilter.DateRange.All;
            this.chkShowItemInfo.Checked = true;
            this.chkShowErrors.Checked = true;
            this.chkShowWarnings.Checked = true;
            this.chkShowInformation.Checked = true;
        }

        // show back button if back button text was given
        if (!string.IsNullOrWhiteSpace(backButtonText))
        {
            this.btnBack.Visible = true;
            this.btnBack.Text = backButtonText;
        }

        // In this mode RRN filtering does not apply, so its panel is hidden; BindHistory hides the
        // RRN column in the same mode.
        if(X9Settings.X9Returns_InForwards_OutReturns)
        {
            // hide rrn
            this.pnlRRN.Visible = false;
        }
        if(X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            this.pnlDIN.Visible = false; // hide din
        }

        this.Filter(); // call to show log grid
    }

    public bool IsHomePage // (Request.QueryString["M"] == "Home")
    {
        // HomeBranch counts as a home page as well, so both values suppress the automatic load in
        // Page_Load.
        get { return this.Request.QueryString["M"] == "Home" || this.Request.QueryString["M"] == "HomeBranch"; }
    }
    public bool IsBranchHomePage // (Request.QueryString["M"] == "HomeBranch")
    {
        get { return this.Request.QueryString["M"] == "HomeBranch"; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // Home page hosts, M=Home or M=HomeBranch, skip the automatic load and must call
        // DisplayLog themselves.
        if (!Page.IsPostBack && !IsHomePage)
        {
            this.DisplayLog(); // defaults to no rrn and master page back button text
        }

        // Event subscriptions don't survive a postback, so the date filter handler is attached
        // again on every load, including postbacks.
        this.ucDateRangeFilter1.NotifyParentHandler += delegate(object s1, EventArgs e1) { this.gvwDBLog.PageIndex = 0; this.Filter(); };
    }

    protected void btnBack_OnClick(object sender, EventArgs e)
    {
        // fire the parent event handler
        if (this.BackClicked != null) { this.BackClicked(this, EventArgs.Empty); }
    }

    protected void OnFilterChanged(object sender, EventArgs e)
    {
        this.gvwDBLog.PageIndex = 0; // a changed filter may yield fewer pages, so restart at the first
        this.Filter();
    }

    protected void chkShowItemAudit_OnCheckedChanged(object sender, EventArgs e)
    {
        this.RefreshAuditTypes(); // refresh the checkboxlist
        this.OnFilterChanged(sender, e); // fire the default filter changed handler
    }

    protected void btnAuditTypesDefaultItem_OnClick(object sender, EventArgs e)
    {
        List<CheckBox> checkBoxList = this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox)i.FindControl("chkAuditType")).ToList();
        foreach (CheckBox chk in checkBoxList)
        {
            // exclude Server/File Load/Navigation/Update Item/General audit types by default
            chk.Checked = chk.Text != "Server" // Server
                          && chk.Text != "File Load" // File Load
                          && chk.Text != "Navigation" // Navigation
                          && chk.Text != "Update Item" // Update Item
                          && chk.Text != "General" // General
                ;
        }

        // Item-info severity is turned on so that the selected item audit entries actually appear.
        this.chkShowItemInfo.Checked = true; // check item info by default
        this.Filter(); // fire the default filter changed handler
    }

    protected void btnAuditTypesDefaultFile_OnClick(object sender, EventArgs e)
    {
        List<CheckBox> checkBoxList = this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox)i.FindControl("chkAuditType")).ToList();
        foreach (CheckBox chk in checkBoxList)
        {
            // set only FileLoad audit types by default
            chk.Checked = chk.Text == "File Load";
        }

        this.Filter(); // fire the default filter changed handler
    }

    protected void btnAuditTypesSelectAll_OnClick(object sender, EventArgs e)
    {
        this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox)i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = true);
        this.Filter();
    }

    protected void btnAuditTypesDeselectAll_OnClick(object sender, EventArgs e)
    {
        this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox)i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = false);
        this.Filter();
    }

    protected void ddlPageSize_OnSelectedIndexChanged(object sender, EventArgs e)
    {
        // A page index from the old page size may lie beyond the last page at the new size, so
        // paging restarts at the first page.
        this.gvwDBLog.PageIndex = 0; // set the page index to 0
        this.OnFilterChanged(sender, e); // call the default filter handler
    }

    protected void gvwDBLog_OnPageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        // The grid uses a virtual item count, so the new index must be stored and the data fetched
        // again for that page.
        this.gvwDBLog.PageIndex = e.NewPageIndex; // set the selected page index
        this.Filter(); // fetch the data for the selected page
    }



    #region private helpers

    private void RefreshUsers()
    {
        List<UserInfo> userList = new X9User(Globals.ConnectionString).GetUsers; // returns usernames sorted by username asc

        // add a blank entry for no user filter
        this.ddlUsers.Items.Add(new ListItem(String.Empty, String.Empty));
        foreach (UserInfo user in userList) { this.ddlUsers.Items.Add(new ListItem(user.UserName, user.UserName)); }
    }

    private void RefreshAuditTypes()
    {
        // Types are ordered by their enum names so the checkbox list reads alphabetically.
        List<EAuditType> sortedTypes = Enum.GetValues(typeof(EAuditType)).OfType<EAuditType>().OrderBy(at => at.ToString()).ToList();

        // remove audit types not used in this mode
        if(X9Settings.X9Returns_InForwards_OutReturns && this.chkShowItemAudit.Checked)
        {
            // return only
            sortedTypes.Remove(EAuditType.ManualICLCreate); // AuditCaptureBundleWithReturnAndTransmit
            sortedTypes.Remove(EAuditType.ManualReturn); // AuditCaptureWithdrawReturns
            sortedTypes.Remove(EAuditType.ManualReturn); // AuditCapturePrepareReturnsToTransmit
            sortedTypes.Remove(EAuditType.ManualReturn); // AuditCaptureReturnInforward
            sortedTypes.Remove(EAuditType.GeneralItem);
            sortedTypes.Remove(EAuditType.GeneralItem);
            sortedTypes.Remove(EAuditType.FileLoad);
            sortedTypes.Remove(EAuditType.GeneralItem); // Missing Item
            sortedTypes.Remove(EAuditType.UpdateItem); // Edit Item/Origin
            sortedTypes.Remove(EAuditType.UpdateItem); // Add/Edit
            sortedTypes.Remove(EAuditType.UpdateItem); // Edit Detail
            sortedTypes.Remove(EAuditType.ManualReturn);
            sortedTypes.Remove(EAuditType.ManualReturn); // Edit Pending Return
            sortedTypes.Remove(EAuditType.UpdateItem); // Edit Image
            sortedTypes.Remove(EAuditType.Export); // Move to Archive
            sortedTypes.Remove(EAuditType.UpdateItem); // Set Reviewed Flag
            sortedTypes.Remove(EAuditType.UpdateItem); // Reset Reviewed Flag
            sortedTypes.Remove(EAuditType.UpdateItem); // Set Special Hdlg N Treatment
            sortedTypes.Remove(EAuditType.ManualSkipped); // Ignore till Replaced
            sortedTypes.Remove(EAuditType.Export); // IGD Export Data
            sortedTypes.Remove(EAuditType.Navigation); // Balancing Tool Viewer
            sortedTypes.Remove(EAuditType.General);
        }

        // set the items source to all the auditTypes
        this.rptAuditTypes.DataSource = sortedTypes;
        this.rptAuditTypes.DataBind();

        // hide the item categories if we're not showing them, or show it if we need to
        if (!this.chkShowItemAudit.Checked) { this.fieldSetAuditTypes.Visible = false; } 
        else { this.fieldSetAuditTypes.Visible = true; }

        // set the default state of the checkboxes to be the parent state
        this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox) i.FindControl("chkAuditType")).ToList().ForEach(chk => chk.Checked = this.chkShowItemAudit.Checked);
    }

    private void BindHistory(List<LogEntryCriteria> LECList)
    {
        // apply page size and start index
        this.gvwDBLog.PageSize = Convert.ToInt32(this.ddlPageSize.SelectedValue); // adjust grid page size
        this.gvwDBLog.EmptyDataText = "No matching records found.";

        // The query range is 1-based. For example, a PageSize of 50 on PageIndex 2 gives Start 101
        // and End 151.
        int start = (this.gvwDBLog.PageSize * this.gvwDBLog.PageIndex) + 1;
        int count = this.gvwDBLog.PageSize;

        // get a database object to connect in the query
        X9Query query = Globals.NewX9Query();
        QueryOptions opts = new QueryOptions{QueryRows = EQueryRows.ByStartEnd, Start = start, End = start + count, MaxCount = 10000};

        // setup the virtual page counts
        long rowCount = query.CountLogEnties(opts, LECList);

        // get the data
        List<LogEntry> dataList = query.GetLogEntries(opts, LECList);

        foreach (DataControlField col in this.gvwDBLog.Columns)
        {
            // All of these optional detail columns follow the single details checkbox.
            if (col.HeaderText == "Techy Info") { col.Visible = this.chkShowDetails.Checked; } // Toggle Techy Info
            if (col.HeaderText == "Benchmark") { col.Visible = this.chkShowDetails.Checked; } // Toggle Benchmark
            if (col.HeaderText == "Audit To" || col.HeaderText == "Audit From") { col.Visible = this.chkShowDetails.Checked; } // Toggle Audit
            if (col.HeaderText == "Item" || col.HeaderText == "Return Item" || col.HeaderText == "Item Category" || col.HeaderText == "Item Status") { col.Visible = this.chkShowDetails.Checked; } // Toggle item columns
            if (col.HeaderText == "Computer") { col.Visible = this.chkShowDetails.Checked; } // Toggle Computer
            if (col.HeaderText == "Source") { col.Visible = this.chkShowDetails.Checked; } // Toggle Source

            // hide header for RRN|IA|FileRef for outgoing
            if (col.HeaderText == "RRN" && X9Settings.X9Returns_InForwards_OutReturns) { col.Visible = false; }
            if (col.HeaderText == "Item Category" && X9Settings.X9Returns_InForwards_OutReturns) { col.Visible = false; }
            if (col.HeaderText == "FileRef" && X9Settings.X9Returns_InForwards_OutReturns) { col.Visible = false; }

            if (col.HeaderText == "DIN")
            {
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards) { col.Visible = false; }
                else { col.HeaderText = Globals.PayorSequenceNumLabel; }
            }
        }

        // set the label for payor sequence number
        this.legendDIN.InnerText = Globals.PayorSequenceNumLabel;

        // bind the new data grid
        this.gvwDBLog.VirtualItemCount =  rowCount < int.MaxValue ? (int)rowCount : int.MaxValue;
        this.gvwDBLog.DataSource = dataList;
        this.gvwDBLog.DataBind();
    }

    #endregion

    public void Filter()
    {
        // Only validators in the LogFilter group are checked; when they fail, the grid keeps its
        // previous contents.
        this.Page.Validate("LogFilter");
        if (!this.Page.IsValid) { return; }

        // Resetting to the current selection recomputes FromDate and ToDate, which are read just
        // below, and refreshes the button states.
        this.ucDateRangeFilter1.Reset(this.ucDateRangeFilter1.SelectedDateRange); // set the button states and date display from/to

        // date range filter of db
        DateTime fromDateTime = DateTime.Today, toDateTime = DateTime.Now;
        // A blank date leaves the default range of today at midnight up to now; a non-blank one
        // must parse, or Convert.ToDateTime throws.
        if (this.ucDateRangeFilter1.FromDate.Length > 0) { fromDateTime = Convert.ToDateTime(this.ucDateRangeFilter1.FromDate); }
        if (this.ucDateRangeFilter1.ToDate.Length > 0) { toDateTime = Convert.ToDateTime(this.ucDateRangeFilter1.ToDate); }

        // filter to bind to
        List<LogEntryCriteria> LECList = new List<LogEntryCriteria>(1);
        // The date range is passed as strings built from ToString, so its format follows the
        // current culture.
        LECList.Add(new LogEntryCriteria(ELogEntryField.LogDateTime, fromDateTime.ToString(), toDateTime.ToString(), EFieldOrder.Ascending));
        // EventTime is added only as a sort key, with no range of its own.
        LECList.Add(new LogEntryCriteria { FieldTag = ELogEntryField.LogDateTime, FieldOrder = EFieldOrder.Ascending, SortFieldOnly = true });

        // severity types to include
        List<string> SeverityList = new List<string>();
        if (chkShowInformation.Checked) { SeverityList.Add(((int)ELogType.Information).ToString()); }
        if (chkShowWarnings.Checked) { SeverityList.Add(((int)ELogType.Warning).ToString()); }
        if (chkShowErrors.Checked) { SeverityList.Add(((int)ELogType.Error).ToString()); }
        if (chkShowTechy.Checked) { SeverityList.Add(((int)ELogType.Techy).ToString()); }
        if (chkShowItemInfo.Checked) { SeverityList.Add(((int)ELogType.ItemInformation).ToString()); }

        // if the user has deselected all types, don't return any rows
        if (SeverityList.Count == 0)
        {
            // Binding null shows the grid's empty state without querying. BindHistory is skipped,
            // so the page size and the virtual count are not updated.
            this.gvwDBLog.DataSource = null;
            this.gvwDBLog.DataBind();
            return;
        }

        // add the severity criteria
        LECList.Add(new LogEntryCriteria(ELogEntryField.LogType, SeverityList, EFieldOrder.Ascending));

        // audit type criteria when item audit is shown
        if (this.chkShowItemAudit.Checked)
        {
            List<string> AuditList = this.rptAuditTypes.Items.Cast<RepeaterItem>().Select(i => (CheckBox)i.FindControl("chkAuditType"))
                .Where(chk => chk.Checked).Select(chk => ((int)Enum.Parse(typeof(EAuditType), chk.Text.Replace(" ", ""))).ToString()).ToList();

            // With item audit on but no type ticked, no audit-type criterion is added, so every
            // audit type comes back rather than none.
            if (AuditList.Any()) { LECList.Add(new LogEntryCriteria(ELogEntryField.AuditType, AuditList, EFieldOrder.Ascending)); }
        }

        // apply files type toggle
        string fileTypeMode = this.chkLstFileTypes.SelectedValue;
        // Any value other than Incoming or Outgoing adds no direction criterion, so both
        // directions are shown.
        if (fileTypeMode == "Incoming") { LECList.Add(new LogEntryCriteria(ELogEntryField.IsIncoming, true.ToString(), EFieldOrder.NoOrder)); }
        if (fileTypeMode == "Outgoing") { LECList.Add(new LogEntryCriteria(ELogEntryField.IsIncoming, false.ToString(), EFieldOrder.NoOrder)); }

        // apply RRN range criteria if any are set
        if (!string.IsNullOrWhiteSpace(this.txtRrnLow.Text) || !string.IsNullOrWhiteSpace(this.txtRrnHigh.Text))
        {
            string rrnLo = this.txtRrnLow.Text.Trim();
            string rrnHi = this.txtRrnHigh.Text.Trim();

            // One blank bound copies the other, so a single value becomes an exact match. For
            // example, a low of 123 with a blank high filters 123 to 123.
            if (rrnLo == "") { rrnLo = rrnHi; }
            if (rrnHi == "") { rrnHi = rrnLo; }

            LECList.Add(new LogEntryCriteria(ELogEntryField.ReturnRef, rrnLo, rrnHi, EFieldOrder.NoOrder));
        }

        // apply DIN range criteria the same way; the query joins the payor sequence in this mode only
        if (X9Settings.X9Returns_InForwards_OutReturns && (!string.IsNullOrWhiteSpace(this.txtDinLow.Text) || !string.IsNullOrWhiteSpace(this.txtDinHigh.Text)))
        {
            string dinLo = this.txtDinLow.Text.Trim();
            string dinHi = this.txtDinHigh.Text.Trim();
            if (dinLo == "") { dinLo = dinHi; }
            if (dinHi == "") { dinHi = dinLo; }

            LECList.Add(new LogEntryCriteria(ELogEntryField.PayorSequenceNum, dinLo, dinHi, EFieldOrder.NoOrder));
        }

        // apply username
        string userName = this.ddlUsers.SelectedValue;
        // The blank first entry added by RefreshUsers means no user filter.
        if (!string.IsNullOrWhiteSpace(userName)) { LECList.Add(new LogEntryCriteria(ELogEntryField.UserName, userName, EFieldOrder.Ascending)); }

        // execute the filter and bind to the grid
        this.BindHistory(LECList);
    }
    

}
