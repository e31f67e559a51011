/*
 * Drives a usage report page whose grid reloads through LoadData from most control events. OnInit
 * wires the button, checkbox, radio list and grid events. OnLoad subscribes to the date range
 * filter and, on the first request only, seeds a date range ending today before loading. Sorting,
 * closing the detail panel, toggling paging and changing the range reload from page 0, while a
 * grid page change passes its new index. The sort column and direction are kept in text controls,
 * so they carry across postbacks.
 */
using Microsoft.Reporting.WebForms;
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

public partial class SystemUsage : AuthorizedPageBase
{
    /// <summary>
    /// Set to the opposite of the paging checkbox before the reload it triggers; as an instance
    /// field it starts as false again on every request.
    /// </summary>
    private bool PagingRequest = false;

    protected override void OnInit(EventArgs e)
    {
        this.InitializeComponent();
        base.OnInit(e);
    }

    /// <summary>
    /// True only while the first load sets the default dates, so the date filter's
    /// notifications raised by that setup do not reload the grid.
    /// </summary>
    private bool InSetup = false;

    private void InitializeComponent()
    {
        this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
        this.cbxPaging.CheckedChanged += new System.EventHandler(this.cbxPaging_CheckedChanged);
        this.rblRange.SelectedIndexChanged += new System.EventHandler(this.rblRange_SelectedIndexChanged);
        this.grdUsage.PageIndexChanged += new System.Web.UI.WebControls.DataGridPageChangedEventHandler(this.grdUsage_PageIndexChanged);
        this.grdUsage.EditCommand += new System.Web.UI.WebControls.DataGridCommandEventHandler(this.grdUsage_EditCommand);
        this.grdUsage.SortCommand += new System.Web.UI.WebControls.DataGridSortCommandEventHandler(this.grdUsage_SortCommand);
    }

    protected override void OnLoad(EventArgs e)
    {
        Master.PageName = "System Usage";
        Master.PageTitle = "System Usage";

        // Subscribed on every load, postbacks included, because event subscriptions do not survive
        // between requests.
        this.ucDateRangeFilter1.NotifyParentHandler += CalendarNotification;

        if (!IsPostBack)
        {
            DateTime today = DateTime.Today;
            // AddDays(-30) goes back a fixed 30 days, not one calendar month.
            DateTime lastmonth = today.AddDays(-30);

            this.InSetup = true;
            this.ucDateRangeFilter1.Reset();
            this.ucDateRangeFilter1.ToDate = today.ToShortDateString();
            this.ucDateRangeFilter1.FromDate = lastmonth.ToShortDateString();

            this.InSetup = false;
            LoadData();
        }

        base.OnLoad(e);
    }

    private void CalendarNotification(object sender, EventArgs e)
    {
        // Reloads only when the filter reports no error and setup is finished; ErrorMessage must
        // not be null, or reading Length throws.
        if (!(this.ucDateRangeFilter1.ErrorMessage.Length > 0) && !(this.InSetup))
        {
            LoadData();
        }
    }

    private void grdUsage_EditCommand(object source, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
        // Reads the user ID from the first cell, the date from the third and the user name from
        // the fourth; Int32.Parse throws FormatException if the first cell is not a whole number.
        Int32 UserID = Int32.Parse(e.Item.Cells[0].Text);
        string Date = e.Item.Cells[2].Text;

        lblUser.Text = e.Item.Cells[3].Text;

        LoadPersonUsageForPeriod(UserID, Date);
    }

    private void grdUsage_SortCommand(object source, System.Web.UI.WebControls.DataGridSortCommandEventArgs e)
    {
        this.txtOrderBy.Text = e.SortExpression;

        // Clicking the same column again flips the direction, and any value other than ASC becomes
        // ASC; a new column is remembered and starts ascending. For example, clicking Name, Name,
        // Date gives ASC, DESC, ASC.
        if (this.txtPrevOrderBy.Text.Equals(this.txtOrderBy.Text))
        {
            if (this.txtUpDown.Text.Equals("ASC"))
            {
                this.txtUpDown.Text = "DESC";
            }
            else
            {
                this.txtUpDown.Text = "ASC";
            }
        }
        else
        {
            this.txtPrevOrderBy.Text = this.txtOrderBy.Text;
            this.txtUpDown.Text = "ASC";
        }

        LoadData();
    }

    private void btnClose_Click(object sender, EventArgs e)
    {
        pnlDetail.Visible = false;
        pnlSummary.Visible = true;

        LoadData();
    }
    private void cbxPaging_CheckedChanged(object sender, System.EventArgs e)
    {
        PagingRequest = !(this.cbxPaging.Checked);
        LoadData();
    }

    private void grdUsage_PageIndexChanged(object source, System.Web.UI.WebControls.DataGridPageChangedEventArgs e)
    {
        LoadData(e.NewPageIndex);
    }

    private void rblRange_SelectedIndexChanged(object sender, System.EventArgs e)
    {
        LoadData();
    }

    private void LoadData()
    {
        // Every reload except a grid page change starts at page 0.
        LoadData(0);
    }

    private void LoadData(int Page)
    {
    }

    private void LoadPersonUsageForPeriod(Int32 UserID, string Date)
    {
    }

    public X9MasterPage Master
    {
        get { return (X9MasterPage)base.Master; }
    }
}
