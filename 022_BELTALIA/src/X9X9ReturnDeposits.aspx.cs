/*
 * Drives a two-level browse of active cash letters: the home level lists them a page at a time,
 * and selecting one lists its bundles with per-item-category counts that link to X9BusinessQueue.
 * Browse level, cash letter ID and name, and page count live in view state, while the current page
 * number lives in session. OnLoad seeds that state from the query string on the first request, and
 * click and command handlers change it. OnPreRender then picks the data source for the level and
 * binds, which calls the Selecting handlers, OnSelected to rebuild the pager, and the row handlers
 * that group rows by date and track the oldest recorded time.
 */
using System;
using System.Linq;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using System.Collections.Generic;

using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class X9ReturnDeposits : AuthorizedPageBase
{
    /// <summary>
    /// This literal is captured while the summary repeater binds and is written in OnPreRender. If
    /// it has not been captured by then, its text is left as is.
    /// </summary>
    private Literal _ltlOldestRecordedDateTime;
    /// <summary>
    /// Holds the lowest RecordedDateTime seen while the main grid binds at home level. It stays
    /// null until a row has been bound.
    /// </summary>
    private DateTime? _oldestRecordedDateTime;

    protected Literal ltlCashLetterName;

    protected Panel pnlBreadCrumb;
    protected Repeater rptMainGrid;
    protected ObjectDataSource odsActiveCashLetters;
    protected ObjectDataSource odsBundles;
    protected ObjectDataSource odsActiveCashLettersSummary;
    protected ObjectDataSource odsItemCategories;
    protected Repeater rptPager;
    protected HtmlTableRow rowPager;

    #region Properties

    /// <summary>
    /// Null selects the home listing, and BrowseBundles selects the bundle listing of CLID.
    /// OnPreRender switches on this value.
    /// </summary>
    protected BrowseEventArgs.BrowseLevel? BrowseLevel
    {
        get { return (BrowseEventArgs.BrowseLevel?)ViewState["BrowseLevel"]; }
        set { ViewState["BrowseLevel"] = (object)value; }
    }

    protected int? CLID
    {
        get { return (int?)ViewState["CLID"]; }
        set { ViewState["CLID"] = (object)value; }
    }

    protected string CashLetterName
    {
        get { return (string)ViewState["CashLetterName"]; }
        set { ViewState["CashLetterName"] = (object)value; }
    }

    /// <summary>
    /// This is kept in session under the page's ClientID rather than in view state, so the chosen
    /// page survives going away and returning with NavigatingBack. OnLoad clears it on any other
    /// first request.
    /// </summary>
    protected int? CurrentPageNumber
    {
        get { return (int?)Session[this.ClientID + "_CurrentPageNumber"]; }
        set { Session[this.ClientID + "_CurrentPageNumber"] = (object)value; }
    }

    protected int? PageCount
    {
        get { return (int?)ViewState["PageCount"]; }
        set { ViewState["PageCount"] = (object)value; }
    }
    #endregion

    #region Event Handlers

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        if (!IsPostBack)
        {
            // Enum.Parse throws on a value that is not a BrowseLevel name or number, and
            // Convert.ToInt32 below throws on a non-numeric CLID. Either error escapes OnLoad.
            if (!string.IsNullOrWhiteSpace(Request.QueryString["BrowseLevel"]))
                this.BrowseLevel = (BrowseEventArgs.BrowseLevel)Enum.Parse(
                    typeof(BrowseEventArgs.BrowseLevel), Request.QueryString["BrowseLevel"]);
            else
                this.BrowseLevel = null;

            if (!string.IsNullOrWhiteSpace(Request.QueryString["CLID"]))
                this.CLID = Convert.ToInt32(Request.QueryString["CLID"]);
            else
                this.CLID = null;

            this.CashLetterName = Request.QueryString["CashLetterName"];

            // if we are going back to The home page, 
            // we need to clear the page number since it was meant to only 
            // navigate you back if the page viewed is greater than 1.
            if (string.IsNullOrWhiteSpace(Request.QueryString["NavigatingBack"]))
            {
                this.CurrentPageNumber = null;
            }

            // A message left in session is shown once through the master page and then cleared, so
            // a reload does not repeat it.
            string homePageMessage = Session["HomePageMessage"] as string;
            if (!string.IsNullOrWhiteSpace(homePageMessage))
            {
                X9MasterPage masterPage = this.Master as X9MasterPage;
                if (masterPage != null)
                    masterPage.PostMessage(homePageMessage);

                Session["HomePageMessage"] = null;
            }
        }
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // The pager starts hidden. RefreshPager, reached through odsActiveCashLetters_OnSelected
        // during the home-level DataBind, shows it again for more than one page, and the bundle
        // level leaves it hidden.
        this.rowPager.Visible = false;

        X9MasterPage masterPage = (X9MasterPage)(this.Master);
        DBLogger IRDLogger = new DBLogger("Home Page");

        if (BrowseLevel == null)
        {
            masterPage.PageTitle = Globals.TitleSubText + ": Home Page";
            this.pnlBreadCrumb.Visible = false;
            this.rptMainGrid.DataSource = this.odsActiveCashLetters;
        }
        else if (this.BrowseLevel == BrowseEventArgs.BrowseLevel.BrowseBundles)
        {
            masterPage.PageTitle = Globals.TitleSubText + ": View Bundles";
            this.pnlBreadCrumb.Visible = true;
            this.ltlCashLetterName.Text = Server.HtmlEncode(CashLetterName);
            this.rptMainGrid.DataSource = this.odsBundles;

        }

        // This is checked after the data source is chosen but before DataBind, so no query runs
        // during maintenance. The one-argument Response.Redirect ends the response, so nothing
        // below executes.
        if (X9Calc.IsDoingMaintenance())
        {
            IRDLogger.LogInformationMessage(X9Settings.SystemShortName + " is doing maintenance so the home page information is temporarily not available, so redirecting to the activity log.");
            Response.Redirect("~/AMP/X9ShowDBLog.aspx");
        }

        this.rptMainGrid.DataBind();

        // The oldest time is known only after DataBind has run the row handler over every item.
        if (this._ltlOldestRecordedDateTime != null)
        {
            if (_oldestRecordedDateTime.HasValue)
                this._ltlOldestRecordedDateTime.Text = _oldestRecordedDateTime.Value.ToString("MM/dd/yyyy hh:mm tt");
            else
                this._ltlOldestRecordedDateTime.Text = string.Empty;
        }
        MelsaRia.X9SQL.UserRole oUserRole = Globals.CurrentUserRole;
        MelsaRia.X9SQL.UserInfo oUser = Globals.CurrentUser;
        IRDLogger.AuditType = EAuditType.Navigation;
        // Every render of this page writes a navigation audit entry with the user's name and group
        // type.
        IRDLogger.LogInformationMessage(string.Format("{0} at home page. {1}. ",oUser.UserName, oUserRole.MemberGroupTypeText));
        }


    #region rptMainGrid

    protected void rptMainGrid_OnRowDataBound(Object sender, RepeaterItemEventArgs e)
    {
        // Header, footer and separator items carry no ItemSummary and are skipped.
        if (e.Item.ItemType != ListItemType.Item && e.Item.ItemType != ListItemType.AlternatingItem)
            return;

        Repeater rpt = (Repeater)sender;
        HtmlTableRow rowSpacer = (HtmlTableRow)e.Item.FindControl("rowDateHeaderSpacer");
        HtmlTableRow rowHeader = (HtmlTableRow)e.Item.FindControl("rowDateHeader");

        if (this.BrowseLevel == BrowseEventArgs.BrowseLevel.BrowseBundles)
        {
            rowSpacer.Visible = false;
            rowHeader.Visible = false;
        }
        else
        {
            int idx = e.Item.ItemIndex;
            ItemSummary summary = (ItemSummary)e.Item.DataItem;
            // A missing RecordedDateTime becomes DateTime.MinValue, which then counts as the
            // oldest value.
            DateTime dt = summary.RecordedDateTime.GetValueOrDefault();

            if (!_oldestRecordedDateTime.HasValue || dt < _oldestRecordedDateTime)
                _oldestRecordedDateTime = dt;

            if (idx <= 0)
                return;

            // The previous item is already bound and held in Items, so only the first row of each
            // calendar date keeps its date header. Example: rows dated A, A, B show headers on the
            // first and third only.
            HiddenField hdnCashLetterDate = (HiddenField)rpt.Items[idx - 1].FindControl("hdnCashLetterDate");
            DateTime dtPrev = Convert.ToDateTime(hdnCashLetterDate.Value);

            if (dt.Date == dtPrev.Date)
            {
                rowSpacer.Visible = false;
                rowHeader.Visible = false;
            }
        }
    }

    protected void rptActiveCashLetterSummary_OnItemDataBound(Object sender, RepeaterItemEventArgs e)
    {
        if (e.Item.ItemType == ListItemType.Item)
        {
            this._ltlOldestRecordedDateTime = (Literal)e.Item.FindControl("ltlOldestRecordedDateTime");
        }
    }

    protected void rptMainGrid_OnItemCommand(Object source, RepeaterCommandEventArgs e)
    {
        if (e.CommandName != "Select") return;

        int id = Convert.ToInt32(e.CommandArgument);
        string name = ((HiddenField)e.Item.FindControl("hdnRecordName")).Value;

        // Only the home level reacts, and OnPreRender rebinds at the new level. A Select at bundle
        // level changes nothing.
        if (this.BrowseLevel == null)
        {
            this.BrowseLevel = BrowseEventArgs.BrowseLevel.BrowseBundles;
            this.CLID = id;
            this.CashLetterName = name;
        }
    }
    #endregion

    #region rptBundles
    /// <summary>
    /// Runs for each item category inside a main-grid row. e.Item.Parent is the inner repeater, and
    /// its parent is the outer row, whose DataItem is that row's ItemSummary during binding.
    /// Exactly one control shows: the link when the count is positive and the user may see the
    /// category, otherwise the label. Example: a count of 4 without access shows label 4, and a
    /// count of 0 shows label "-".
    /// </summary>
    protected virtual void OnBindItemCategoryTotal(Object sender, RepeaterItemEventArgs e)
    {
        if (e.Item.DataItem == null)
            return;

        ItemCategory itemCategory = (ItemCategory)e.Item.DataItem;
        ItemSummary dataItem = (ItemSummary)((RepeaterItem)e.Item.Parent.Parent).DataItem;

        int total = 0;
        if (dataItem.TotalItemCategories != null)
        {
            // SingleOrDefault throws if the summary holds two totals with the same category ID. No
            // match leaves the total at 0.
            ItemCategorySummary categoryTotal = dataItem.TotalItemCategories.SingleOrDefault(c => (c.ItemCategoryID == itemCategory.ItemCategoryID));
            if (categoryTotal != null)
                total = categoryTotal.TotalCount.GetValueOrDefault();
        }

        bool canSeeItemCategory = Globals.CurrentUserRole.IsSuperUser
            || Globals.CurrentUserRole.IsReadOnlyUser
            || Globals.CurrentUserRole.IsBusinessUnitUser(itemCategory.ItemCategoryID)
            || Globals.CurrentUserRole.IsBusinessUnitSuperUser(itemCategory.ItemCategoryID);

        LinkButton hylItemCategory = (LinkButton)e.Item.FindControl("hylItemCategory");
        hylItemCategory.Text = total.ToString();
        hylItemCategory.Visible = total > 0 ? canSeeItemCategory : false;

        Label lblItemCategory = (Label)e.Item.FindControl("lblItemCategory");
        lblItemCategory.Text = total > 0 ? total.ToString() : "-";
        lblItemCategory.Visible = total == 0 ? true : !canSeeItemCategory;
    }

    protected void OnItemCategoryCommand(Object source, RepeaterCommandEventArgs e)
    {
        if (e.CommandName != "ShowItemCategory")
            return;

        int? recordId = null;
        string recordName = null;
        if (e.Item.FindControl("hdnRecordId") != null && e.Item.FindControl("hdnRecordName") != null)
        {
            recordId = int.Parse(((HiddenField)e.Item.FindControl("hdnRecordId")).Value);
            recordName = ((HiddenField)e.Item.FindControl("hdnRecordName")).Value;
        }

        int itemCategoryId = int.Parse(e.CommandArgument.ToString());

        string destination;
        // Without the hidden record fields, the link filters by category alone. At home level it
        // points at the cash letter's bundles, and at bundle level it points at the bundle's
        // items, carrying the current cash letter along.
        if (!recordId.HasValue || recordName == null)
            destination = string.Format("~/AMP/X9BusinessQueue.aspx?&ItemCategoryId={0}", itemCategoryId);
        else if (this.BrowseLevel == null)
            destination = string.Format("~/AMP/X9BusinessQueue.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&ItemCategoryId={3}",
                BrowseEventArgs.BrowseLevel.BrowseBundles, recordId, Server.UrlEncode(recordName), itemCategoryId);
        else
            destination = string.Format("~/AMP/X9BusinessQueue.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&BundleId={3}&BundleName={4}&ItemCategoryId={5}",
                BrowseEventArgs.BrowseLevel.BrowseItems, this.CLID, Server.UrlEncode(this.CashLetterName), recordId, Server.UrlEncode(recordName), itemCategoryId);

        // No thread abort (endResponse false): under Mono the abort swallowed here was raised again
        // in a later request of the same worker thread, which then failed with HTTP 500.
        try
        {
            // With endResponse false, the rest of this request's lifecycle, including OnPreRender,
            // still runs.
            Response.Redirect(destination, false);
        }
        catch (System.Threading.ThreadAbortException)
        {
        }
    }
    #endregion

    #region PageDataSource's and events
    protected void odsActiveCashLetters_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        e.InputParameters["o"] = new QueryOptions();
        e.InputParameters["FileId"] = null;
        e.InputParameters["activeOnly"] = true;
        // Page numbers are zero-based, and with nothing stored in session the first page is
        // requested.
        e.InputParameters["pageNumber"] = this.CurrentPageNumber ?? 0;
    }

    protected void odsActiveCashLetters_OnSelected(object sender, ObjectDataSourceStatusEventArgs e)
    {
        // The data source reports the total page count as an output parameter. It is kept for
        // lnkPage_Click's range check and used to rebuild the pager.
        this.PageCount = (int)e.OutputParameters["pageCount"];

        RefreshPager();
    }

    protected void odsBundles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        e.InputParameters["o"] = new QueryOptions() { QueryRows = EQueryRows.All };
        // Bundles are fetched in full, not paged, for the cash letter chosen at home level.
        e.InputParameters["CLID"] = this.CLID;
    }

    protected void btnReturnToHome_OnClick(object sender, EventArgs e)
    {
        // CurrentPageNumber is kept, so the home listing reopens at the page it was on.
        this.BrowseLevel = null;
        this.CLID = null;
        this.CashLetterName = null;
    }

    protected void lnkPage_Click(object sender, EventArgs e)
    {
        int pageNumber = Convert.ToInt32(((LinkButton)sender).CommandArgument);

        // Only 0 up to PageCount minus one is accepted. Example: with 3 pages, arguments 0 to 2
        // are taken, and 3 is ignored, leaving the current page unchanged.
        if (pageNumber < 0 || pageNumber >= (this.PageCount ?? 0))
            return;

        this.CurrentPageNumber = pageNumber;
    }
    #endregion // PageDataSource's and events
    #endregion

    /// <summary>
    /// Shows the pager only for two or more pages and binds it to the zero-based page numbers.
    /// Example: a page count of 3 binds 0, 1 and 2.
    /// </summary>
    private void RefreshPager()
    {
        int pageCount = this.PageCount ?? 0;
        if (pageCount <= 1)
            rowPager.Visible = false;
        else
            rowPager.Visible = true;

        List<int> pageList = new List<int>();
        for (int i = 0; i < pageCount; i++)
            pageList.Add(i);

        rptPager.DataSource = pageList;
        rptPager.DataBind();
    }
}
