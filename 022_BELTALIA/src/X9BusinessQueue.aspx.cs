/*
 * Lists the items of one item category as a paged, sortable grid, split into sub-queues by item
 * status, with options to switch sub-queue, release an item or open its details. On the first
 * request OnLoad copies the navigation context from the query string into ViewState and picks a
 * default sub-queue. OnPreRender then calls SetupSubQueue to load the per-sub-queue counts, fills
 * the breadcrumb and labels, and binds the grid. BindGrid fetches only the current page and takes
 * the grid's total from ItemCount, so SetupSubQueue has to refresh ItemCount before a bind that
 * needs current totals. Postback handlers change page, sort, page size or sub-queue and rebind.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;
using UtilityWeb;

public partial class X9BusinessQueue : AuthorizedPageBase
{
  protected LinkButton btnReturnToCashLetter;
  protected Literal ltlCashLetterName;
  protected HtmlTableRow rowBreadCrumbCashLetter;
  protected Literal ltlBundleName;
  protected HtmlTableRow rowBreadCrumbBundle;
  protected Label ltlQueueName;
  protected Label lblType;
  protected Label lblItemCount;
  protected Label ltlTotalAmount;
  protected Repeater rptSubQueues;
  protected DropDownList ddlPageSize;
  protected PagingGridView grdBusinessQueue;

  #region ViewState
  /// <summary>
  /// These properties are backed by ViewState because the query string is read only on the first
  /// request, so the navigation context has to survive postbacks this way.
  /// </summary>
  protected GaltaVia.BrowseEventArgs.BrowseLevel? BrowseLevel
  {
    get { return (GaltaVia.BrowseEventArgs.BrowseLevel?) ViewState["BrowseLevel"]; }
    set { ViewState["BrowseLevel"] = value; }
  }

  protected int? CLID
  {
    get { return (int?) ViewState["CLID"]; }
    set { ViewState["CLID"] = value; }
  }

  protected string CashLetterName
  {
    get { return (string) ViewState["CashLetterName"]; }
    set { ViewState["CashLetterName"] = value; }
  }

  protected int? BundleId
  {
    get { return (int?) ViewState["BundleId"]; }
    set { ViewState["BundleId"] = value; }
  }

  protected string BundleName
  {
    get { return (string) ViewState["BundleName"]; }
    set { ViewState["BundleName"] = value; }
  }

  /// <summary>
  /// The getter casts to a non-nullable int. It relies on OnLoad having stored a value on the first
  /// request.
  /// </summary>
  protected int ItemCategoryId
  {
    get { return (int) ViewState["ItemCategoryId"]; }
    set { ViewState["ItemCategoryId"] = value; }
  }

  /// <summary>
  /// ItemCount is set by SetupSubQueue, or to zero in OnPreRender when there is no sub-queue.
  /// BindGrid also uses it as the grid's virtual row count.
  /// </summary>
  protected int ItemCount
  {
    get { return (int) ViewState["ItemCount"]; }
    set { ViewState["ItemCount"] = value; }
  }

  protected decimal TotalItemAmount
  {
    get { return (decimal) ViewState["TotalItemAmount"]; }
    set { ViewState["TotalItemAmount"] = value; }
  }

  protected int? SubQueueId
  {
    get { return (int?) ViewState["SubQueueId"]; }
    set { ViewState["SubQueueId"] = value; }
  }

  protected string SortExpression
  {
    get { return (string) ViewState["SortExpression"]; }
    set { ViewState["SortExpression"] = value; }
  }
  protected SortDirection SortDirection
  {
    get
    {
      // When no sort has been chosen yet, the direction reads as Ascending.
      return this.ViewState["SortDirection"] == null
            ? SortDirection.Ascending
            : (SortDirection)this.ViewState["SortDirection"];
    }
    set { this.ViewState["SortDirection"] = value; }
  }
  #endregion

  protected override void OnLoad(EventArgs e)
  {
    base.OnLoad(e);
    if (IsPostBack == false)
    {
      // An empty BrowseLevel leaves the level null, and the breadcrumb rows stay hidden. A value
      // that is not a member name makes Enum.Parse throw.
      this.BrowseLevel = String.IsNullOrWhiteSpace(Request.QueryString["BrowseLevel"]) ? (GaltaVia.BrowseEventArgs.BrowseLevel?) null : (GaltaVia.BrowseEventArgs.BrowseLevel?) Enum.Parse (typeof (GaltaVia.BrowseEventArgs.BrowseLevel), Request.QueryString["BrowseLevel"]);
      this.CLID = String.IsNullOrWhiteSpace(Request.QueryString["CLID"]) ? (int?) null : Convert.ToInt32(Request.QueryString["CLID"]);
      this.CashLetterName = Request.QueryString["CashLetterName"];
      this.BundleId = String.IsNullOrWhiteSpace(Request.QueryString["BundleId"]) ? (int?) null : Convert.ToInt32(Request.QueryString["BundleId"]);
      this.BundleName = Request.QueryString["BundleName"];
      // Convert.ToInt32 returns 0 for a missing parameter, so a missing category id becomes
      // category 0 rather than an error.
      this.ItemCategoryId = Convert.ToInt32(Request.QueryString["ItemCategoryId"]);

      // A sub-queue given in the query string wins. Otherwise the default depends on the category.
      if (!String.IsNullOrWhiteSpace (Request.QueryString["SubQueueId"]))
        this.SubQueueId = Convert.ToInt32(Request.QueryString["SubQueueId"]);
      else
      {
        // The complete category always opens on Completed. The redeposit-or-return category opens
        // on Redeposits or Returned, depending on the routing setting.
        if (X9Settings.RoutingRules != null && this.ItemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID)
          this.SubQueueId = (int)EItemStatus.Completed;
        else if (X9Settings.RoutingRules != null && this.ItemCategoryId == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
          this.SubQueueId = (int)(X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? EItemStatus.Redeposits : EItemStatus.Returned);
        else
        {
          // For other categories, Hold is preferred when the category has it, and otherwise the
          // first configured sub-queue is used. A category with no sub-queues gets null, which
          // OnPreRender shows as N/A.
          var subQueues = X9Settings.GetSubQueuesForCategory (this.ItemCategoryId);
          if (subQueues.Any() == false)
            this.SubQueueId = null;
          else if (subQueues.Any(s => s.id == (int)EItemStatus.Hold))
            this.SubQueueId = (int)EItemStatus.Hold;
          else if (subQueues.Any(s => s.id == (int)EItemStatus.Hold))
            this.SubQueueId = (int)EItemStatus.Hold;
          else
            this.SubQueueId = subQueues.First().id;
        }
      }
    }

    // This runs on every request, so the title is set on postbacks too.
    var x9MasterPage = (X9MasterPage)Master;
    if (x9MasterPage != null)
      x9MasterPage.PageTitle = X9Settings.GetItemCategoryFullName (this.ItemCategoryId);
  }

  #region Events
  //--------------------------------------------------------------------------------

  protected override void OnPreRender(EventArgs e)
  {
    base.OnPreRender(e);
    // This runs after the postback event handlers. The counts are reloaded here so the labels
    // reflect any release or sub-queue switch made in the same request.
    if (this.SubQueueId != null)
    {
      this.SetupSubQueue();

      // hide sub-queue section for these categories (we only have a single sub-queue for them)
      if (X9Settings.RoutingRules != null &&
          (ItemCategoryId == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID ||
          ItemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID))
        rptSubQueues.Visible = false;
    }
    else
    {
      // These zero values give the labels, and later reads of these ViewState properties,
      // something to show.
      this.ItemCount = 0;
      this.TotalItemAmount = 0;
      rptSubQueues.Visible = false;
      lblType.Text = "N/A";
    }

    // Breadcrumb rules: the cash-letter row shows at any browse level. At Bundles the cash-letter
    // name is a link back, and at Categories it is plain text. The bundle row shows only at
    // Bundles.
    this.rowBreadCrumbCashLetter.Visible = this.BrowseLevel != null;
    this.btnReturnToCashLetter.Visible = this.BrowseLevel != null && this.BrowseLevel.Value == GaltaVia.BrowseEventArgs.BrowseLevel.Bundles;
    this.btnReturnToCashLetter.Text = Server.HtmlEncode(this.CashLetterName);
    this.ltlCashLetterName.Visible = this.BrowseLevel != null && this.BrowseLevel.Value == GaltaVia.BrowseEventArgs.BrowseLevel.Categories;
    this.ltlCashLetterName.Text = Server.HtmlEncode(this.CashLetterName);
    this.rowBreadCrumbBundle.Visible = this.BrowseLevel != null && this.BrowseLevel.Value == GaltaVia.BrowseEventArgs.BrowseLevel.Bundles;
    this.ltlBundleName.Text = Server.HtmlEncode(this.BundleName);
    this.ltlQueueName.Text = X9Settings.GetItemCategoryFullName (this.ItemCategoryId);
    this.lblItemCount.Text = this.ItemCount.ToString();
    this.ltlTotalAmount.Text = this.TotalItemAmount.ToString("C");

    // The last grid column is visible only to super users.
    grdBusinessQueue.Columns[grdBusinessQueue.Columns.Count - 1].Visible = Globals.IsSuperUser();

    if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
    {
      // With this routing setting on, the DIN, ECE Sequence and Account # columns are hidden.
      Globals.HideColumn (grdBusinessQueue, "DIN");
      Globals.HideColumn (grdBusinessQueue, "ECE Sequence");
      Globals.HideColumn (grdBusinessQueue, "Account #");
    }

    // On postbacks the grid is bound only by the event handlers that change its contents.
    // Otherwise it is restored from its own state.
    if (IsPostBack == false)
      this.BindGrid();
  }

  protected void grdBusinessQueue_OnPageIndexChanging(object sender, GridViewPageEventArgs e)
  {
    this.grdBusinessQueue.PageIndex = e.NewPageIndex;
    this.BindGrid();
  }

  protected void grdBusinessQueue_OnSelectedIndexChanged(object sender, EventArgs e)
  {
    // The data keys are read in the order item id, return item id, credit item id, the same order
    // the Release command uses.
    var itemId = Convert.ToInt32(this.grdBusinessQueue.SelectedDataKey[0]);
    var returnItemId = Convert.ToInt32(this.grdBusinessQueue.SelectedDataKey[1]);
    var creditItemId = Convert.ToInt32(this.grdBusinessQueue.SelectedDataKey[2]);
    
    // The return URL carries the full navigation context, so the detail page can bring the user
    // back to the same sub-queue. The names are URL-encoded here, and the whole URL is encoded
    // again as one parameter. A null BrowseLevel, CLID or BundleId formats as an empty value.
    var returnUrl = String.Format("~/AMP/X9BusinessQueue.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&BundleId={3}&BundleName={4}&itemCategoryId={5}&subQueueId={6}",
                        this.BrowseLevel, this.CLID, Server.UrlEncode (this.CashLetterName), this.BundleId, Server.UrlEncode (this.BundleName), this.ItemCategoryId, this.SubQueueId);
    var detailsUrl = String.Format("~/AMP/X9BusinessQueueItem.aspx?itemId={0}&returnItemId={1}&creditItemId={2}&CLID={3}&BundleId={4}&ReturnUrl={5}&itemCategoryId={6}&subQueueId={7}",
                        itemId, returnItemId, creditItemId, this.CLID, this.BundleId, Server.UrlEncode (returnUrl), this.ItemCategoryId, this.SubQueueId);
    try
    {
      Response.Redirect(detailsUrl, false); // no thread abort: see X9ReturnDeposits.OnItemCategoryCommand
    }
    catch (System.Threading.ThreadAbortException)
    {
    }

  }
  protected void grdBusinessQueue_OnSorting(object sender, GridViewSortEventArgs e)
  {
    // Sorting the same column again flips the direction, and a new column starts ascending. For
    // example, two clicks on one header give ascending and then descending.
    if (this.SortExpression == e.SortExpression)
      this.SortDirection = this.SortDirection == SortDirection.Ascending ? SortDirection.Descending : SortDirection.Ascending;
    else
      this.SortDirection = SortDirection.Ascending;
    this.SortExpression = e.SortExpression;
    this.BindGrid();
  }

  protected void ddlPageSize_OnSelectedIndexChanged(object sender, EventArgs e)
  {
    // Going back to the first page keeps the page index within range for the new page size.
    this.grdBusinessQueue.PageIndex = 0;
    this.BindGrid();
  }

  protected void grdBusinessQueue_OnRowCommand(object sender, GridViewCommandEventArgs e)
  {
    if (e.CommandName == "Release")
    {
      // The command argument is the row's index within the current page, which matches the
      // indexing of DataKeys.
      var rowIndex = Convert.ToInt32(e.CommandArgument);
      var itemId = Convert.ToInt32(this.grdBusinessQueue.DataKeys[rowIndex][0]);
      var returnItemId = Convert.ToInt32(this.grdBusinessQueue.DataKeys[rowIndex][1]);
      var creditItemId = Convert.ToInt32(this.grdBusinessQueue.DataKeys[rowIndex][2]);
      ManuallyReleaseItem(itemId, returnItemId, creditItemId);
      // The grid is rebound so the list reflects the release.
      this.BindGrid();
    }
  }

  protected void grdBusinessQueue_OnRowDataBound(object sender, GridViewRowEventArgs e)
  {
    // Only the header row is changed: an arrow image is appended to the cell of the column whose
    // SortExpression matches the current sort.
    if (e.Row.RowType == DataControlRowType.Header)
    {
      for (var i = 0; i < grdBusinessQueue.Columns.Count; i++)
      {
        var sortExpression = grdBusinessQueue.Columns[i].SortExpression;
        if (!String.IsNullOrWhiteSpace(this.SortExpression) && this.SortExpression == sortExpression)
        {
          var img = new Image
          {
            ImageUrl = this.SortDirection == SortDirection.Ascending ? "~/Images/sort_up.gif" : "~/Images/sort_down.gif"
          };
          img.Style.Add("margin-left", "3px");
          e.Row.Cells[i].Controls.Add(img);
        }
      }
    }
  }

  protected void rptSubQueues_OnItemCommand(object source, RepeaterCommandEventArgs e)
  {
    if (e.CommandName == "SelectSubQueue")
    {
      // SetupSubQueue runs first so that ItemCount, the grid's virtual count, matches the newly
      // selected sub-queue before BindGrid.
      this.SubQueueId = Convert.ToInt32(e.CommandArgument.ToString());
      this.SetupSubQueue();
      this.BindGrid();
    }
  }

  protected void btnReturnToHome_OnClick(object sender, EventArgs e)
  {
    try
    {
      Response.Redirect("~/AMP/X9ReturnDeposits.aspx?NavigatingBack=True", false);
    }
    catch (System.Threading.ThreadAbortException)
    {
    }
  }

  protected void btnReturnToCashLetter_OnClick(object sender, EventArgs e)
  {
    try
    {
      // This returns to the Categories level of the same cash letter, keeping the current category
      // in the URL.
      string url = String.Format("~/AMP/X9ReturnDeposits.aspx?BrowseLevel={0}&CLID={1}&CashLetterName={2}&ItemCategoryId={3}", 
                          GaltaVia.BrowseEventArgs.BrowseLevel.Categories, this.CLID, Server.UrlEncode (this.CashLetterName), this.ItemCategoryId);
      Response.Redirect(url, false);
    }
    catch (System.Threading.ThreadAbortException)
    {
    }
  }
  //--------------------------------------------------------------------------------
  #endregion

  #region Private Methods
  //--------------------------------------------------------------------------------
  private void SetupSubQueue()
  {
    if (this.SubQueueId != null)
    {
      // Counts are loaded for the current scope: the browse level, cash letter and bundle. An
      // empty result sends the user back to the home page.
      var subCounts = new X9Wrapper().GetSubQueueCounts (this.BrowseLevel, this.CLID, this.BundleId, this.ItemCategoryId);
      if (subCounts.Count == 0)
      {
        Response.Redirect ("~/AMP/X9ReturnDeposits.aspx?NavigatingBack=True");
      }

      SubCount subCount;
      try
      {
        // First throws when no entry matches the selected status. The catch logs that case and
        // substitutes a zero count, so the page still renders.
        subCount = subCounts.First (sqc => sqc.ItemStatus.id == this.SubQueueId);
      }
      catch (Exception ex)
      {
        var logger = new DBLogger ("Business Queue", Globals.CurrentUser.UserID);
        logger.LogErrorMessage (ex, String.Format ("Sub Queue, {0}, does not exist in the queue counts. BusinessUnits.xml probably doesn't match the sub categories in _DBVersion.", 
          (EItemStatus)SubQueueId.Value));
        subCount = new SubCount (new DynItemStatus (SubQueueId ?? 0), 0, 0);

      }
      // The repeater lists only the other sub-queues, so the selected one is not offered again.
      var otherSubQueues = subCounts.Where (sqc => sqc.ItemStatus.id != this.SubQueueId);
      this.ItemCount = subCount.Count;
      this.TotalItemAmount = subCount.Amount;
      this.rptSubQueues.Visible = true;
      this.rptSubQueues.DataSource = otherSubQueues;
      this.rptSubQueues.DataBind();

      // The status name is passed through InsertSpacesBeforeCaps before it is shown as the type.
      this.lblType.Text = subCount.ItemStatus.name.InsertSpacesBeforeCaps();
    }
    //--------------------------------------------------------------------------------
  }

  private void BindGrid()
  {
    this.grdBusinessQueue.PageSize = Convert.ToInt32(this.ddlPageSize.SelectedValue);
    // startRow is 1-based. With a page size of 25 on page index 2, startRow is 51 and 25 rows are
    // fetched.
    var startRow = this.grdBusinessQueue.PageSize * this.grdBusinessQueue.PageIndex + 1;
    var fetchRows = this.grdBusinessQueue.PageSize;
    ItemDetailCriteria criteria = null;
    // With no sort chosen, criteria stays null. A sort expression must be an EItemDetailField
    // member name, or Enum.Parse throws.
    if (!String.IsNullOrWhiteSpace(this.SortExpression))
    {
      criteria = new ItemDetailCriteria
      {
        FieldTag = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), this.SortExpression),
        FieldOrder = (this.SortDirection == SortDirection.Descending ? EFieldOrder.Descending : EFieldOrder.Ascending),
        SortFieldOnly = true
      };
    }
    // At the Categories level the scope id is CLID. At any other level, including none, it is
    // BundleId, and missing values become 0.
    var itemDetails = new X9Wrapper().GetItemCategoryDetails ( this.BrowseLevel, this.BrowseLevel == GaltaVia.BrowseEventArgs.BrowseLevel.Categories ? this.CLID.GetValueOrDefault() : this.BundleId.GetValueOrDefault(), 
      this.ItemCategoryId, this.SubQueueId, startRow, fetchRows, criteria);

    // The virtual count lets the pager offer every page of the sub-queue even though only one page
    // of rows is bound.
    this.grdBusinessQueue.VirtualItemCount = this.ItemCount;
    this.grdBusinessQueue.DataSource = itemDetails;
    this.grdBusinessQueue.DataBind();

  }

  private void ManuallyReleaseItem (long itemId, long returnItemId, long creditItemId)
  {
    var itemIdentifier = new ItemIdentifier
    {
      ForwardItemID = itemId,
      ReturnItemID = returnItemId,
      CreditItemID = creditItemId
    };
    try
    {
      // An X9Exception is shown through the master page and logged, while any other exception
      // propagates. The caller rebinds either way.
      X9Reserve.ManuallyReleaseItem (new ConnectionInfo (Globals.ConnectionString), itemIdentifier);
    }
    catch (X9Exception x9Ex)
    {
      this.ShowError ("Error releasing item: " + x9Ex.Result);
      var logger = new DBLogger ("Business Queue", Globals.CurrentUser.UserID);
      logger.LogErrorMessage (x9Ex, "Error releasing item (supervisor).");
      
    }
  }

  private void ShowError (string message)
  {
    // When the page has no master, the message is not shown.
    var x9MasterPage = (X9MasterPage)Master;
    if (x9MasterPage != null)
      x9MasterPage.PostMessage (message);
  }
  //--------------------------------------------------------------------------------
  #endregion
  #region From ASPX

  protected new System.Web.Profile.DefaultProfile Profile
  {
    // Typed access to the request's profile.
    get
    {
      return ((System.Web.Profile.DefaultProfile)(this.Context.Profile));
    }
  }

  protected new global::X9Web.global_asax ApplicationInstance
  {
    // Typed access to the application instance.
    get
    {
      return ((global::X9Web.global_asax)(this.Context.ApplicationInstance));
    }
  }


  #endregion
}
