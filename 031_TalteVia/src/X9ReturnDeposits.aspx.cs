using System;
using System.Linq;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using MelsaRia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;

using GaltaVia;

public partial class X9ReturnDeposits : AuthorizedPageBase
{
    /// <summary>
    /// Which level to browse.
    /// This property is written in OnLoad() as long as we're not in PostBack mode.
    /// This property is read in OnPreRender() to know which level to browse.
    ///
    /// BrowseLevel == CASHLETTER -> Page Title: View Bundles
    /// BrowseLevel == null -> Page Title: Home Page (there is no CLID passed in)
    /// </summary>
    protected BrowseEventArgs.BrowseLevel? BrowseLevel
    {
        get
        {
            return (BrowseEventArgs.BrowseLevel?)ViewState["BrowseLevel"];
        }
        set
        {
            ViewState["BrowseLevel"] = value;
        }
    }

    /// <summary>
    /// Cash letter id. This is set by OnLoad(), which loads it as a querystring parameter
    /// from the incoming request.
    /// This property is then used in OnPreRender() to help determine which queryType to execute.
    /// </summary>
    protected int? CLID
    {
        get
        {
            return (int?)ViewState["CLID"];
        }
        set
        {
            ViewState["CLID"] = value;
        }
    }

    /// <summary>
    /// Cash Letter Name. This is set by OnLoad(), which load it as a querystring parameter
    /// from the incoming request.
    /// This property is then used to update litCashLetterName control's Text property.
    /// </summary>
    protected string CashLetterName
    {
        get
        {
            return (string)ViewState["CashLetterName"];
        }
        set
        {
            ViewState["CashLetterName"] = value;
        }
    }

    /// <summary>
    /// gets or sets Session[this.ClientID + "_CurrentPageNumber"].
    /// </summary>
    protected int? CurrentPageNumber
    {
        get
        {
            object val = Session[this.ClientID + "_CurrentPageNumber"];

            return (int?)val;
        }
        set
        {
            Session[this.ClientID + "_CurrentPageNumber"] = value;
        }
    }

    protected int? PageCount
    {
        get
        {
            int? pageCount = (int?)ViewState["PageCount"];

            return pageCount;
        }
        set
        {
            ViewState["PageCount"] = value;
        }
    }

    private Literal _ltlOldestRecordedDateTime;
    private DateTime? _oldestRecordedDateTime;


    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        if (!Page.IsPostBack)
        {
            // Populate the BrowseLevel if one was provided.
            if (!String.IsNullOrWhiteSpace(Request.QueryString["BrowseLevel"]))
            {
                // BrowseLevel was explicitly specified in the querystring, so use it.
                BrowseLevel = (BrowseEventArgs.BrowseLevel)Enum.Parse(typeof(BrowseEventArgs.BrowseLevel), Request.QueryString["BrowseLevel"]);
            }
            else
            {
                BrowseLevel = null;
            }

            // Populate the CLID (Cash Letter ID) if one was provided
            if (!String.IsNullOrWhiteSpace(Request.QueryString["CLID"]))
            {
                CLID = Convert.ToInt32(Request.QueryString["CLID"]);
            }
            else
            {
                CLID = null;
            }

            // Populate the CashLetterName if one was provided.
            // This is only relevant when BrowseLevel == BrowseEventArgs.BrowseLevel.CashLetter
            CashLetterName = Request.QueryString["CashLetterName"];

            // If we are NOT navigating back, then blank out the CurrentPageNumber in session.
            if (String.IsNullOrWhiteSpace(Request.QueryString["NavigatingBack"]))
            {
                CurrentPageNumber = null;
            }

            // If there's a message for us from the previous page, then display it now.
            string postMessageValue = Session["HomePageMessage"] as string;
            if (!String.IsNullOrWhiteSpace(postMessageValue))
            {
                X9MasterPage parent = this.Master as X9MasterPage;
                if (parent != null)
                {
                    parent.PostMessage(postMessageValue);
                }

                Session["HomePageMessage"] = null;
            }
        }
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        rowPager.Visible = false;

        // Set up BreadCrumb visibility and titles.
        X9MasterPage parentMasterPage = (X9MasterPage)Master;

        //MelsaRia.X9SQLDBLogger is used to create a log entry from this page.
        MelsaRia.X9SQL.DBLogger logger = new MelsaRia.X9SQL.DBLogger("Home Page");

        switch (BrowseLevel)
        {
            case null:
                parentMasterPage.PageTitle = "Return Deposits: Home Page";
                pnlBreadCrumb.Visible = false;
                rptMainGrid.DataSource = odsActiveCashLetters;
                break;
            case BrowseEventArgs.BrowseLevel.CashLetter:
                parentMasterPage.PageTitle = "Return Deposits: View Bundles";
                pnlBreadCrumb.Visible = true;
                ltlCashLetterName.Text = HttpUtility.HtmlEncode(CashLetterName);
                rptMainGrid.DataSource = odsBundles;
                break;
        }

        if (X9Maintain.IsDoingMaintenance())
        {
            logger.LogInformationMessage("DALSANO is doing maintenance so the home page information is temporarily not available, so redirecting to the activity log.");
            Response.Redirect(@"~/AMP/X9ShowDBLog.aspx");
        }
        else
        {
            rptMainGrid.DataBind();

            if (_ltlOldestRecordedDateTime != null)
            {
                if (_oldestRecordedDateTime.HasValue)
                {
                    _ltlOldestRecordedDateTime.Text = _oldestRecordedDateTime.Value.ToString("MM/dd/yyyy hh:mm tt");
                }
                else
                {
                    _ltlOldestRecordedDateTime.Text = String.Empty;
                }
            }

            UserRole userRole = Globals.CurrentUserRole;
            UserInfo user = Globals.CurrentUser;

            logger.AuditType = EAuditType.VISIT_ELEMENT;
            logger.LogInformationMessage(String.Format("{0} at home page. {1}. ", user.UserName, userRole.MemberGroupTypeText));
        }
    }

    protected void rptMainGrid_OnRowDataBound(object sender, RepeaterItemEventArgs e)
    {
        if (e.Item.ItemType == ListItemType.Item ||
            e.Item.ItemType == ListItemType.AlternatingItem)
        {
            // Right off, we know our sender is a repeater.
            Repeater sendingRepeater = (Repeater)sender;

            HtmlTableRow rowDateHeaderSpacer = (HtmlTableRow)e.Item.FindControl("rowDateHeaderSpacer");
            HtmlTableRow rowDateHeader = (HtmlTableRow)e.Item.FindControl("rowDateHeader");
            
            switch (BrowseLevel)
            {
                case BrowseEventArgs.BrowseLevel.CashLetter:
                    /*
                     * When BrowseLevel == CashLetter, we aren't going to show the rowDateHeaderSpacer,
                     * any ever.
                     */
                    rowDateHeaderSpacer.Visible = false;
                    rowDateHeader.Visible = false;

                    break;
                default:
                    int itemIndex = e.Item.ItemIndex;

                    // Keep track of the oldest Item.RecordedDateTime in the row, and save it for later.
                    // Also make sure the oldest RecordedDateTime is set up.
                    ItemSummary itemSummary = (ItemSummary)e.Item.DataItem;

                    DateTime itemRecordedDateTime = itemSummary.RecordedDateTime ?? default(DateTime);

                    if (_oldestRecordedDateTime == null || (itemRecordedDateTime < _oldestRecordedDateTime))
                    {
                        _oldestRecordedDateTime = itemRecordedDateTime;
                    }

                    if (itemIndex <= 0)
                    {
                        break;
                    }
                    
                    // At this point, we know for certain that this control's
                    // parent is a repeater, so we really do not need to null check before cast.
                    HiddenField hdnCashLetterDate = (HiddenField)sendingRepeater.Items[itemIndex - 1].FindControl("hdnCashLetterDate");
                    DateTime cashLetterDate = Convert.ToDateTime(hdnCashLetterDate.Value);

                    if (itemRecordedDateTime.Date == cashLetterDate.Date)
                    {
                        // The current row's date is already showing at the top of
                        // this repeater item, so we should NOT repeat it.
                        rowDateHeaderSpacer.Visible = false;
                        rowDateHeader.Visible = false;
                    }
                    
                    break;
            }
        }
    }

    protected void rptActiveCashLetterSummary_OnItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        if (e.Item.ItemType == ListItemType.Item)
        {
            _ltlOldestRecordedDateTime = (Literal)e.Item.FindControl("ltlOldestRecordedDateTime");
        }
    }

    protected void rptMainGrid_OnItemCommand(object source, RepeaterCommandEventArgs e)
    {
        switch (e.CommandName)
        {
            case "Select":
                {
                    // Get the ID from the command argument
                    int selectedID = Convert.ToInt32(e.CommandArgument);
                    string selectedName = ((HiddenField) e.Item.FindControl("hdnRecordName")).Value;

                    // Navigate down to the next level.
                    if (this.BrowseLevel == null)
                    {
                        // Moving from Home Page -> CashLetterPage (Bundle browse)
                        this.BrowseLevel = BrowseEventArgs.BrowseLevel.CashLetter;
                        this.CLID = selectedID;
                        this.CashLetterName = selectedName;
                    }

                    break;
                }
            default:
                break;
        }
    }

    protected virtual void OnBindItemCategoryTotal(object sender, RepeaterItemEventArgs e)
    {
        if (e.Item.DataItem == null)
        {
            return;
        }

        ItemCategory itemCategory = (ItemCategory)e.Item.DataItem;
        ItemSummary itemSummary = (ItemSummary)((RepeaterItem)e.Item.Parent.Parent).DataItem;

        // Initialize the return value to zero because if there's no value,
        // we'll want to display a dash "-"
        int itemCount = 0;
        if (itemSummary.TotalItemCategories != null)
        {
            // Find the ItemCategorySummary for this itemCategory.
            // BTW: I know I could pass the ItemCategoryID down into the SP call for GetBundleInfo, but
            // that seems more fragile, so I'm ok with this implementation
            ItemCategorySummary categorySummary = itemSummary.TotalItemCategories.SingleOrDefault(c => c.ItemCategoryID == itemCategory.ItemCategoryID);
            if (categorySummary != null)
            {
                // Update the return value to equal the total count of items.
                itemCount = categorySummary.TotalCount ?? itemCount;
            }
        }

        bool isBusinessUnitSuperUser = Globals.CurrentUserRole.IsSuperUser          // a system super user (godmode)
                                       || Globals.CurrentUserRole.IsReadOnlyUser    // a system read only user (godmode read only)
                                       || Globals.CurrentUserRole.IsBusinessUnitUser(itemCategory.ItemCategoryID)   // a regular business unit user for this business unit
                                       || Globals.CurrentUserRole.IsBusinessUnitSuperUser(itemCategory.ItemCategoryID); // a business unit super user for this business unit

        ((LinkButton)e.Item.FindControl("hylItemCategory")).Text = itemCount.ToString();
        ((LinkButton)e.Item.FindControl("hylItemCategory")).Visible = itemCount > 0 && isBusinessUnitSuperUser;

        // Find the label control that will show the value and set its Text property to our return value.
        ((Label)e.Item.FindControl("lblItemCategory")).Text = itemCount > 0 ? itemCount.ToString() : "-";
        ((Label)e.Item.FindControl("lblItemCategory")).Visible = itemCount == 0 || !isBusinessUnitSuperUser;
    }

    protected void OnItemCategoryCommand(object source, RepeaterCommandEventArgs e)
    {
        switch (e.CommandName)
        {
            case "ShowItemCategory":
                int? passRecordId = null;
                string passRecordName = null;

                if (e.Item.FindControl("hdnRecordId") != null &&
                    e.Item.FindControl("hdnRecordName") != null)
                {
                    passRecordId = int.Parse(((HiddenField)e.Item.FindControl("hdnRecordId")).Value);
                    passRecordName = ((HiddenField)e.Item.FindControl("hdnRecordName")).Value;
                }

                int passItemCategoryId = int.Parse(e.CommandArgument.ToString());

                string redirectURL;
                if (!passRecordId.HasValue || passRecordName == null)
                {
                    redirectURL = string.Format("~/AMP/X9BusinessQueue.aspx?&ItemCategoryId={0}",
                                                passItemCategoryId);
                }
                else
                {
                    if (!BrowseLevel.HasValue)
                    {
                        // set up URL for going to the Cash Letter page
                        redirectURL = string.Format("~/AMP/X9BusinessQueue.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&ItemCategoryId={3}",
                                                    BrowseEventArgs.BrowseLevel.CashLetter,
                                                    passRecordId,
                                                    Server.UrlEncode(passRecordName),
                                                    passItemCategoryId);
                    }
                    else
                    {
                        // set up URL for going to the Bundle Page
                        redirectURL = string.Format("~/AMP/X9BusinessQueue.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&BundleId={3}&BundleName={4}&ItemCategoryId={5}",
                                        BrowseEventArgs.BrowseLevel.Bundle,
                                        CLID,
                                        Server.UrlEncode(CashLetterName),
                                        passRecordId,
                                        Server.UrlEncode(passRecordName),
                                        passItemCategoryId);
                    }
                }

                try
                {
                    Response.Redirect(redirectURL);
                }
                catch (System.Threading.ThreadAbortException)
                {
                    // Intentionally left blank
                }
                break;
        }
    }

    protected void odsActiveCashLetters_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        // This method is only called when CLID == null
        e.InputParameters["o"] = new QueryOptions();
        e.InputParameters["FileId"] = null;
        e.InputParameters["activeOnly"] = true;
        e.InputParameters["pageNumber"] = CurrentPageNumber ?? 0;
    }

    protected void odsActiveCashLetters_OnSelected(object sender, ObjectDataSourceStatusEventArgs e)
    {
        PageCount = (int)e.OutputParameters["pageCount"];
        RefreshPager();
    }

    protected void odsBundles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        // Input parms. Don't change the order of these. They should come into the DS in the same order declared
        // for in the actual SP.
        e.InputParameters["o"] = new QueryOptions() { QueryRows = EQueryRows.ALL_ROWS };
        e.InputParameters["CLID"] = CLID;
    }

    protected void btnReturnToHome_OnClick(object sender, EventArgs e)
    {
        this.BrowseLevel = null;
        this.CLID = null;
        this.CashLetterName = null;
    }

    protected void lnkPage_Click(object sender, EventArgs e)
    {
        int pageNumber = Convert.ToInt32(((LinkButton)sender).CommandArgument);
        if (pageNumber >= 0 && pageNumber < (PageCount ?? 0))
        {
            CurrentPageNumber = pageNumber;
        }
    }

    private void RefreshPager()
    {
        int pageCountInternal = PageCount ?? 0;

        if (pageCountInternal > 1)
        {
            // More than 1 page of data, so we need a link/button for each page.
            rowPager.Visible = true;
        }
        else
        {
            // 0 or 1 page of data, so we don't need one for each
            rowPager.Visible = false;
        }

        // Load PageNumbers, which the page will use to create page hyperlinks
        List<int> pageNumbers = new List<int>();
        for (int i = 0; i < pageCountInternal; i++)
        {
            pageNumbers.Add(i);
        }

        rptPager.DataSource = pageNumbers;
        rptPager.DataBind();
    }
}
