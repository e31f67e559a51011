/*
 * Lists forward items marked for return or already returned, lets the user open one, and queues
 * generation of a return ICL file. Page_Load subscribes to the browse control's event on every
 * request and builds the list on the first request only. btnTest fetches the marked items and
 * shows those with a blank return reason or a routing number that is not nine characters. If none
 * need attention, Generate queues the export and switches to the activity log. Three panels, for
 * the list, the detail and the log, take turns being visible.
 */
using MelsaRia.X9SQL.Export;
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class X9GenReturnICL : AuthorizedPageBase
{
    /// <summary>
    /// Cached master page; PostMessage fills it lazily in case a message is posted before Page_Load
    /// sets it.
    /// </summary>
    private X9MasterPage myMP;
    /// <summary>
    /// Hides the base Master; the direct cast throws if the master page is of another type.
    /// </summary>
    public new X9MasterPage Master { get { return (X9MasterPage)this.Page.Master; } }

    #region Private Properties

    protected System.Web.Profile.DefaultProfile Profile
    {
        get { return ((System.Web.Profile.DefaultProfile)(this.Context.Profile)); }
    }

    protected X9Web.global_asax ApplicationInstance
    {
        get { return ((X9Web.global_asax)(this.Context.ApplicationInstance)); }
    }
    #endregion

    #region Event Handlers

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                // ShowList stays hidden until Test has run.
                btnShowList.Visible = false; // Hide ShowList button
            }

            myMP = Master;
            if (myMP != null)
            {
                // The title depends on whether return files are built on the website.
                myMP.PageTitle = Globals.BuildReturnICLFileOnWebsite ? "Generate Return ICL File" : "Items Marked for Return";
                myMP.PageName = "X9GenReturnICL";
            }

            // register event handler for BrowseAction events
            ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(BrowseActionHandler);

            // Built on the first load only: a postback keeps the list that Test or ShowList last
            // showed, so a row selected in it opens that row's item.
            if (!Page.IsPostBack)
                DisplayItems();
        }
        catch (Exception ex)
        {
            ShowMessage("Error loading page for generating return files. ", ex);
        }

    }

    private void PostMessage(string Message)
    {
        if (myMP == null)
            myMP = Master;
        if (myMP != null)
            myMP.PostMessage(Message);
    }

    /// <summary>
    /// Event Handler for Browse events from contained control
    /// </summary>
    /// <param name="sender">calling object</param>
    /// <param name="BEA"></param>
    private void ItemEventHandler(object sender, BrowseEventArgs BEA)
    {
        // Handles only Edit, using the event's own ItemIdentifier; other actions are ignored.
        BrowseEventArgs.BrowseAction o = BEA.Action; // local int copy 
        switch (o)
        {
            case BrowseEventArgs.BrowseAction.Edit:
                pnlItemList.Visible = false;
                pnlItemDetail.Visible = true;
                // Display item controls
                ucItemDetail1.DisplayItem(BEA.ItemIdentifier, BEA.ItemStatusFromAction, BEA.DuplicatesOnlyFromAction);
                break;
        }
    }

    /// <summary>
    /// Counts forward items in either status, hands the count to the browse control, and shows Test
    /// only when that count is above zero and website generation is on.
    /// </summary>
    protected void DisplayItems()
    {
        // Contruct new query
        X9Query q = Globals.NewX9Query();

        // Build criteria list
        List<ItemDetailCriteria> qcl = new List<ItemDetailCriteria>();

        // filter for 'MarkedForReturn', 'ReturnQueued'?
        List<string> statuses = new List<string>() { ((int)EItemStatus.MarkedForReturn).ToString(), ((int)EItemStatus.Returned).ToString() };
        // The status list is passed as one criterion, matching items in either status.
        qcl.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, statuses, EFieldOrder.NoOrder));

        // Build query options
        QueryOptions qo = new QueryOptions();
        qo.QueryRows = EQueryRows.All;

        // Pass everything to the query
        long queryCount = 0;


        try
        {
            // Runs in the same try as the display call, so a failed count skips the display and
            // the finally still hides Test, because the count stays 0.
            queryCount = q.CountItemDetail(qo, qcl, EItemType.ForwardItem);
            ucBrowseItems1.DisplayItems(qcl, (int)queryCount, null, null);
        }
        catch (Exception ex)
        {
            ShowMessage("Error displaying items", ex);
        }
        finally
        {
            // Show Test to ready the items for export
            btnTest.Visible = queryCount > 0 && Globals.BuildReturnICLFileOnWebsite;
        }
    }

    /// <summary>
    /// Generation runs outside this request; the page only queues it, then filters the log display
    /// and shows only the log panel.
    /// </summary>
    protected void Generate()
    {
        if (!ValidateReturns())
        {
            ShowMessage("Returns data does not validate; please check and try again.");
            return;
        }

        X9Queue xe = Globals.NewX9Export();
        xe.QueueGenerateReturnICLFile();

        ShowMessage("Return File generation has been initiated. View the activity log for status information.");

        // show the activity log to monitor progress
        ucDBLogDisplay1.Filter();
        pnlDisplayLog.Visible = true;
        pnlItemDetail.Visible = false;
        pnlItemList.Visible = false;
    }

    private bool ValidateReturns()
    {
        return true;
    }


    /// <summary>
    /// Edit and ItemSelectedAction both build an identifier from the selected, return and credit
    /// IDs, then swap the list panel for the detail panel.
    /// </summary>
    protected void BrowseActionHandler(object sender, BrowseEventArgs BEA)
    {
        BrowseEventArgs.BrowseAction o = BEA.Action; // local int copy 
        switch (o)
        {
            case BrowseEventArgs.BrowseAction.Edit:
            case BrowseEventArgs.BrowseAction.ItemSelectedAction:
                // Display item controls
                ucItemDetail1.DisplayItem(new ItemIdentifier(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID),
                    BEA.ItemStatusFromAction, BEA.DuplicatesOnlyFromAction);

                pnlItemList.Visible = false;
                pnlItemDetail.Visible = true;
                break;
        }
    }

    /// <summary>
    /// Also hides the log panel, so only the list shows.
    /// </summary>
    protected void btnBack_Click(object sender, EventArgs e)
    {
        //hide detail panel, show batch panel
        pnlItemDetail.Visible = false;
        pnlItemList.Visible = true;
        pnlDisplayLog.Visible = false;
    }

    /// <summary>
    /// A null list means the fetch failed and has already been reported. An item needs attention
    /// when ReturnReasonChar is exactly " " or the trimmed routing number is not 9 characters; for
    /// example, "12345678 " trims to 8 and is flagged.
    /// </summary>
    protected void btnTest_Click(object sender, EventArgs e)
    {

        // If selected, show screen that identifies any item that is not ready for scanning (no R/T or missing RR)
        List<MelsaRia.X9SQL.Query.ItemDetail> markedItems = GetMarkedList();
        if (markedItems == null)
            return;

        List<MelsaRia.X9SQL.Query.ItemDetail> itemsNeedingAttention = new List<MelsaRia.X9SQL.Query.ItemDetail>();

        // Validate for Return Items
        foreach (var item in markedItems)
        {
            if (item.ReturnReasonChar == " " ||
                item.ReturnRoutingNum.Trim().Length != 9)
                itemsNeedingAttention.Add(item);
        }
        if (itemsNeedingAttention.Count > 0)
        {
            btnShowList.Visible = true;
            ucBrowseItems1.DisplayItems(itemsNeedingAttention);
            ShowMessage(String.Format("There are {0} items requiring attention before a return file can be generated.", itemsNeedingAttention.Count));
        }
        else
            Generate();

        // ShowList becomes visible in both branches so the full list can be reloaded.
        btnShowList.Visible = true;
    }

    protected void btnShowList_Click(object sender, EventArgs e)
    {
        DisplayItems();
    }

    /// <summary>
    /// Matches only MarkedForReturn, unlike DisplayItems, which also includes Returned.
    /// </summary>
    protected List<MelsaRia.X9SQL.Query.ItemDetail> GetMarkedList()
    {
        QueryOptions options = new QueryOptions();
        var query = GaltaVia.Globals.NewX9Query();
        var criteria = new List<MelsaRia.X9SQL.Query.ItemDetailCriteria>();
        criteria.Add(new MelsaRia.X9SQL.Query.ItemDetailCriteria(MelsaRia.X9SQL.Query.EItemDetailField.ItemStatus, ((int)MelsaRia.X9SQL.EItemStatus.MarkedForReturn).ToString(), MelsaRia.X9SQL.Query.EFieldOrder.NoOrder));
        options.QueryRows = MelsaRia.X9SQL.Query.EQueryRows.All;
        var markedItems = new List<MelsaRia.X9SQL.Query.ItemDetail>();
        try
        {
            // The cast assumes the query returns a List; any error returns null, so btnTest_Click
            // does not call Generate.
            markedItems = (List<MelsaRia.X9SQL.Query.ItemDetail>)query.GetItemDetailP(options, criteria, null, MelsaRia.X9SQL.EItemType.ForwardItem, true);
        }
        catch (Exception ex)
        {
            ShowMessage("Error getting marked list", ex);
            markedItems = null;
        }

        return markedItems;
    }


    #endregion
    #region Private Functions

    /// <summary>
    /// Logs with the current user's ID and the Navigation audit type, then posts the message. Any
    /// failure while logging or posting is itself logged as an error and not rethrown.
    /// </summary>
    private void ShowMessage(string messageIn, Exception exIn = null, bool exceptionOnScreen = false)
    {
        DBLogger l = new DBLogger("Screen Message-Return ICL");
        l.UserID = GaltaVia.Globals.CurrentUser.UserID;
        string message = messageIn;
        try
        {
            l.AuditType = EAuditType.Navigation;

            if (exceptionOnScreen)
                message = messageIn + " " + exIn.Message;

            if (exIn != null)
                l.LogErrorMessage(exIn, message);
            else
                l.LogInformationMessage(EAuditType.Navigation, message);

            PostMessage(message);

        }
        catch (Exception ex)
        {
            l.LogErrorMessage(ex, message);
        }
    }

    /// <summary>
    /// Returns from the log view to the item list.
    /// </summary>
    protected void btnReturn_Click(object sender, EventArgs e)
    {
        pnlDisplayLog.Visible = false;
        pnlItemList.Visible = true;
        pnlItemDetail.Visible = false;
    }
    #endregion


}
