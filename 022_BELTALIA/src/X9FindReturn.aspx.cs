/*
 * Runs a returns research page. The user fills search boxes, and each search button checks that
 * its fields hold something, turns them into a list of ItemDetailCriteria and hands that list to a
 * browse control, which lists the matching items. Three panels (search, matches and selected item)
 * are swapped by their Visible flags as the user moves from the search form to the results, into
 * one item's detail and back. SetupPage fills the dropdowns once, on the first request, and
 * configuration settings decide which search rows and buttons appear. Page_Load caches the master
 * page in myMP before any click handler runs, and those handlers post their messages through it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.Internal.Extensions;
using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using UtilityWeb;
using BrowseEventArgs = GaltaVia.BrowseEventArgs;

public partial class X9FindReturn : AuthorizedPageBase
{
    #region "Page Items"
    /// <summary>
    /// Typed view of the page's master page. The cast throws if the page is given a master of any
    /// other type, so every master page access in this class assumes X9MasterPage.
    /// </summary>
    public new X9MasterPage Master { get { return (X9MasterPage)base.Master; } }

    /// <summary>
    /// Cached master page. Page_Load sets it on every request before postback event handlers run.
    /// AllSearchFieldsValid and LoadDDLFindFile call it directly, without the null check that
    /// PostMessage makes.
    /// </summary>
    private X9MasterPage myMP;
    #endregion
    #region "Page Events"

    /// <summary>
    /// Sets the title and page name on every request. It builds the panels and dropdowns only on
    /// the first request and attaches the child control events on every request.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            //show master page and sidebar
            myMP = Master;
            myMP.PageTitle = "Returns Research";
            myMP.PageName = "X9FindReturn";
            // SetupPage adds items to ddlFindUser, ddlFindReturnCode and ddlFindStatusType without
            // clearing them first, so running it on a postback would add those items a second
            // time.
            if (!Page.IsPostBack)
            {
                SetupPage();
            }



            //register page-level events
            ucBrowseItems1.NotifyParentHandler += BrowseActionHandler;
            // Event subscriptions made in code do not carry over between requests. For that reason
            // both handlers are attached on every request, postbacks included, before the child
            // controls raise the events they listen for.
            businessQueueItemControl.ControlErrorHandler += ControlErrorHandler;

        }
        catch (Exception ex)
        {
            // Any failure during load is rethrown with a page-specific message, and the original
            // exception is kept as the inner exception.
            throw new Exception("Error loading page for finding return items", ex);
        }

    }

    /// <summary>
    /// Receives error messages raised by the business queue item control and shows them in the
    /// master page's message area.
    /// </summary>
    private void ControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    /// <summary>
    /// Does the same forwarding as ControlErrorHandler, but is declared protected rather than
    /// private.
    /// </summary>
    protected void OnControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    /// <summary>
    /// Fills myMP on demand so that a message can still be posted if this runs before Page_Load has
    /// cached the master. Nothing is posted when there is no master page.
    /// </summary>
    protected void PostMessage(string Msg)
    {
        //show master page and sidebar
        if (myMP == null)
            myMP = Master;

        if (myMP != null)
            myMP.PostMessage(Msg);
    }

    #region "Search Items"
    /// <summary>
    /// Searches on every field at once. AllSearchFieldsValid stops with a message when no field is
    /// filled, MatchesFound builds criteria from each filled field, and ShowMatches switches to the
    /// result list.
    /// </summary>
    protected void btnSearch_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.All))
            return;

        ShowMatches(MatchesFound(SearchOnField.All));
    }

    /// <summary>
    /// This and the other single-field buttons follow the btnSearch_Click pattern, but validation
    /// and criteria building look only at the field group named by the SearchOnField value passed
    /// in.
    /// </summary>
    protected void btnFindDate_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Date))
            return;

        ShowMatches(MatchesFound(SearchOnField.Date));
    }

    protected void btnFindRoutingNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.RoutingNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.RoutingNum));
    }

    protected void btnFindSeqNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.SequenceNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.SequenceNum));
    }

    protected void btnFindPayorEndorseDate_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.PayorBankEndorseDate))
            return;

        ShowMatches(MatchesFound(SearchOnField.PayorBankEndorseDate));
    }

    protected void btnFindPayorSeqNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.PayorBankSequenceNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.PayorBankSequenceNum));
    }

    protected void btnFindDepositAccountNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.DepositAccountNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.DepositAccountNum));
    }

    protected void btnFindAccountNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.AccountNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.AccountNum));
    }

    protected void btnFindCheckNum_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.CheckNum))
            return;

        ShowMatches(MatchesFound(SearchOnField.CheckNum));
    }

    protected void btnFindAmount_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Amount))
            return;

        ShowMatches(MatchesFound(SearchOnField.Amount));
    }

    protected void btnFindFRBDIN_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.FRBDIN))
            return;

        ShowMatches(MatchesFound(SearchOnField.FRBDIN));
    }

    protected void btnFindFRBDINDate_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.FRBDINDate))
            return;

        ShowMatches(MatchesFound(SearchOnField.FRBDINDate));
    }

    /// <summary>
    /// Resets every search input to its default. The visible panel does not change.
    /// </summary>
    protected void btnClearSearch_Click(object sender, EventArgs e)
    {
        SearchClearFields();
    }

    protected void btnSearchMatchesBack_Click(object sender, EventArgs e)
    {
        // The search controls were only hidden, not cleared, so the values the user entered are
        // still in place when the search panel reappears.
        pnlMatches.Visible = false;
        pnlSearch.Visible = true;
    }

    protected void ButtonReturnToList_Click(object sender, EventArgs e)
    {
        NavBackFromDetail();
    }

    /// <summary>
    /// Leaves the single-item view. If the business queue control is the one showing, its held item
    /// is released first. Then the result list is shown again and its data is reloaded.
    /// </summary>
    private void NavBackFromDetail()
    {
        // Release the item if we are leaving this page
        if (businessQueueItemControl != null && businessQueueItemControl.Visible)
            businessQueueItemControl.ReleaseItem();

        pnlSelectedItem.Visible = false;
        pnlMatches.Visible = true;
        ucBrowseItems1.RefreshData();
    }

    protected void btnAccept_Click(object sender, EventArgs e)
    {
        // Changes made in the item detail control are accepted before leaving, so the list reload
        // in NavBackFromDetail runs after they have been applied.
        itemDetailControl.AcceptChanges();
        NavBackFromDetail();
    }

    protected void btnFindUser_Click(object sender, EventArgs e)
    {
        // A user search passes validation only when both a user type and a user are chosen, that
        // is, neither dropdown is on its first, blank item.
        if (!AllSearchFieldsValid(SearchOnField.User))
            return;

        ShowMatches(MatchesFound(SearchOnField.User));
    }

    protected void btnFindReservedItems_Click(object sender, EventArgs e)
    {
        // Reserved and split searches need only their checkbox ticked. No value is typed for them.
        if (!AllSearchFieldsValid(SearchOnField.ReservedItems))
            return;

        ShowMatches(MatchesFound(SearchOnField.ReservedItems));
    }

    protected void btnFindSplitItems_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.SplitItems))
            return;

        ShowMatches(MatchesFound(SearchOnField.SplitItems));
    }

    protected void btnFindReturnReferenceNumber_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.ReturnReferenceNumber))
            return;

        ShowMatches(MatchesFound(SearchOnField.ReturnReferenceNumber));
    }

    protected void btnFindReturnCode_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.ReturnCode))
            return;

        ShowMatches(MatchesFound(SearchOnField.ReturnCode));
    }

    protected void btnFindDepositChannel_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.DepositChannel))
            return;

        ShowMatches(MatchesFound(SearchOnField.DepositChannel));
    }

    protected void btnFindStatus_Click(object sender, EventArgs e)
    {
        // Passes only when ddlFindStatus has a non-blank value, and that list holds real values
        // only after a status type has been chosen.
        if (!AllSearchFieldsValid(SearchOnField.Status))
            return;

        ShowMatches(MatchesFound(SearchOnField.Status));
    }

    protected void btnFindId_Click(object sender, EventArgs e)
    {
        // Passes when an id type is chosen and at least one of the id boxes is non-blank.
        if (!AllSearchFieldsValid(SearchOnField.Id))
            return;

        ShowMatches(MatchesFound(SearchOnField.Id));
    }

    protected void ddlFindStatusType_OnSelectedIndexChanged(object sender, EventArgs e)
    {
        // Refills the status value list for the status type just chosen, replacing whatever values
        // were listed before.
        LoadDDLStatusValues();
    }
    #endregion //Search Items

    #endregion //Page Event Handlers

    #region "Internal Page Routines"

    /// <summary>
    /// Selects which field groups AllSearchFieldsValid counts and which criteria blocks
    /// MatchesFound builds. All takes in every group.
    /// </summary>
    private enum SearchOnField
    {
        All,
        Date,
        SequenceNum,
        RoutingNum,
        PayorBankEndorseDate,
        PayorBankSequenceNum,
        Amount,
        FRBDIN,
        FRBDINDate,
        DepositAccountNum,
        AccountNum,
        CheckNum,
        User,
        ReturnReferenceNumber,
        ReturnCode,
        DepositChannel,
        ReservedItems,
        SplitItems,
        Status,
        Id,
    }

    /// <summary>
    /// Runs only on the first request. It shows the search panel alone, fills every dropdown, and
    /// then shows, hides and relabels search rows according to the settings.
    /// </summary>
    private void SetupPage()
    {
        pnlSearch.Visible = true;
        pnlMatches.Visible = false;
        pnlSelectedItem.Visible = false;
        LoadDepositChannels();
        LoadDDLFindFile();
        Globals.LoadDDLStatus(rblStatus);
        LoadDDLStatusTypes();
        LoadDDLStatusValues();
        // When X9Returns_InForwards_OutReturns is off, Globals.HideControl is called for the
        // control with the id "statusFilter" inside the search panel.
        if (!X9Settings.X9Returns_InForwards_OutReturns)
            Globals.HideControl(pnlSearch, "statusFilter");
        List<UserInfo> Users = new X9User(Globals.ConnectionString).GetUsers;
        // The blank first item means that index 0 stands for "no user chosen".
        // AllSearchFieldsValid and MatchesFound both test for that index.
        ddlFindUser.Items.Add(new ListItem(string.Empty, string.Empty));
        foreach (UserInfo u in Users)
        {
            ddlFindUser.Items.Add(new ListItem(u.UserName, u.UserID.ToString()));
        }
        // Return codes also start with a blank item at index 0. Each item's value is the return
        // code and its text is the return description.
        ddlFindReturnCode.Items.Add(new ListItem(string.Empty, string.Empty));
        foreach(ReturnReasonItem reason in Globals.ReturnReasons)
        {
            ddlFindReturnCode.Items.Add(new ListItem(reason.ReturnText, reason.ReturnCode));
        }
        // The search-by-id row appears only when the TraceSQL setting is on.
        rowFindById.Visible = X9Settings.TraceSQL;
        // These five rows share one setting. The FRBDIN rows below are shown whatever the settings
        // are.
        rowByReturnReferenceNumber.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
        rowByDepositAccountNumber.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
        rowBySplitItems.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
        rowByStatus.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
        rowByDepositChannel.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
        rowByFRBDIN.Visible = true;
        rowByFRBDINDate.Visible = true;
        if (X9Settings.X9Returns_InForwards_OutReturns)
        {
            // With X9Returns_InForwards_OutReturns on, this cell's label text is replaced with "By
            // Account Number:".
            tdCheckAccountNumber.InnerText = "By Account Number:";
        }
        // The payor sequence label includes a configurable label, Globals.PayorSequenceNumLabel.
        // For example, a label of "ABC" gives "By ABC (Payor Bank Sequence)".
        tdPayorSequenceNum.InnerText = string.Format("By {0} (Payor Bank Sequence)", Globals.PayorSequenceNumLabel);

    }

    /// <summary>
    /// Rebuilds the channel list from the configured channels, using each channel's id as the item
    /// value. The blank first item is selected, so an empty SelectedValue means no channel filter.
    /// </summary>
    private void LoadDepositChannels()
    {
        ddlFindDepositChannel.Items.Clear();
        ddlFindDepositChannel.Items.Add(new ListItem(string.Empty, string.Empty));
        foreach (Channel channel in X9Settings.GetChannels())
        {
            ddlFindDepositChannel.Items.Add(new ListItem(channel.ShortName, channel.ChannelID.ToString()));
        }
        ddlFindDepositChannel.SelectedIndex = 0;
    }

    /// <summary>
    /// Fills the file list with outgoing forward-item files, using a default QueryOptions. "[All
    /// Files]" with the value -1 is appended after the bound files, whether or not loading
    /// succeeded, and it is selected.
    /// </summary>
    private void LoadDDLFindFile()
    {
        X9Query x9q = Globals.NewX9Query();
        QueryOptions vqo = new QueryOptions();
        List<FileDetail> fdl = new List<FileDetail>();
        try
        {
            fdl = x9q.GetFiles(vqo, EFileDirection.Outgoing, EItemType.ForwardItem, false);
            ddlFindFile.DataSource = fdl;
            ddlFindFile.DataValueField = "FileID";
            ddlFindFile.DataTextField = "Filename";
            ddlFindFile.DataBind();
        }
        catch (Exception ex)
        {
            // On failure the error is logged and posted to the master page, and the list ends up
            // holding only "[All Files]".
            new DBLogger("Find Returns").LogErrorMessage( ex, "Error loading file lists.");
            myMP.PostMessage(ex.Message);
        }

        // The value -1 makes MatchesFound skip the file filter. Because this is the last item,
        // SearchClearFields reselects it by index.
        ddlFindFile.Items.Add(new ListItem("[All Files]", "-1"));
        ddlFindFile.SelectedValue = "-1";
    }

    /// <summary>
    /// Each item's value is an enum's full type name. LoadDDLStatusValues loads that type by
    /// reflection, and MatchesFound maps it to a search field by substring.
    /// </summary>
    private void LoadDDLStatusTypes()
    {
        ddlFindStatusType.Items.Add(new ListItem(string.Empty, string.Empty));
        ddlFindStatusType.Items.Add(new ListItem("Close Status", typeof(ECloseStatus).ToString()));
        // "Item Status" is offered only when ReturnDeposits_Routing_InReturns_OutForwards is off.
        if(!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
            ddlFindStatusType.Items.Add(new ListItem("Item Status", typeof(EItemStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Letter Status", typeof(ELetterStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Letter Type", typeof(ELetterType).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Overdrawn Status", typeof(EOverdrawnStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Rule", typeof(ERoutingRule).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Status", typeof(ERoutingStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Match Type", typeof(EMatchType).ToString()));
        // "Sub Queue" carries the EItemStatus type name, the same value as "Item Status". It
        // therefore lists item status values and filters on the ItemStatus field.
        if (X9Settings.BusinessQueuesAndRouting)
            ddlFindStatusType.Items.Add(new ListItem("Sub Queue", typeof(EItemStatus).ToString()));

    }

    /// <summary>
    /// Rebuilds the value list for the chosen status type. The list always starts with a blank
    /// item, so an empty selection means no status filter.
    /// </summary>
    private void LoadDDLStatusValues()
    {
        ddlFindStatus.Items.Clear();
        ddlFindStatus.Items.Add(new ListItem(string.Empty, string.Empty));

        string SelectedEnumType = ddlFindStatusType.SelectedValue;
        // A blank type, or a value without the "MelsaRia.X9SQL.E" prefix, leaves only the blank
        // item. This also limits the reflection lookup below to names with that prefix.
        if (string.IsNullOrWhiteSpace(SelectedEnumType) || !SelectedEnumType.StartsWith("MelsaRia.X9SQL.E"))
            return;

        //get the selected enum values from the assembly
        Type EnumType = typeof(ECloseStatus).Assembly.GetType(ddlFindStatusType.SelectedValue);
        // The type is looked up in the assembly that defines ECloseStatus, so every status enum
        // offered must live in that assembly. If the name is not found there, GetType returns null
        // and Enum.GetValues throws.
        Array enumValues = Enum.GetValues(EnumType);

        //exceptions: only certain EItemStatus values are displayed:
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && EnumType == typeof(EItemStatus))
        {
            // With ReturnDeposits_Routing_InReturns_OutForwards on, item status choices come from
            // this fixed set rather than from every EItemStatus value.
            enumValues = new[]
                            {
                                EItemStatus.Completed,
                                EItemStatus.Hold,
                                EItemStatus.InvalidForReturn,
                                EItemStatus.MarkedForReturn,
                                EItemStatus.OutForwardsCompleted,
                                EItemStatus.Hold
                            };

        }

        foreach(object NextValue in enumValues)
        {
            // Each item's value is the enum member's integer value as text, so a member with the
            // value 3 becomes the item value "3". MatchesFound passes that string on as the field
            // value.
            ddlFindStatus.Items.Add(new ListItem(NextValue.ToDisplayString(), ((int) NextValue).ToString()));
        }
    }

    /// <summary>
    /// Only checks that at least one relevant field is non-blank; text boxes are trimmed first.
    /// Formats and the order of low and high values are not checked here. For example, an Amount
    /// search with low "10.00" and high "" counts 1 and passes, while both blank counts 0 and posts
    /// a message.
    /// </summary>
    private bool AllSearchFieldsValid(SearchOnField sof)
    {
        int count = 0;
        switch (sof)
        {
            // For All, a status radio choice other than "All" (case ignored) counts as a filled
            // field, but the chosen file does not. A search with only a file chosen therefore
            // fails validation.
            case SearchOnField.All:
                if (txtFindDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindDateHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindRoutingNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindRoutingNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindSeqNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindSeqNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorEndorseDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorEndorseDateHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorSeqNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorSeqNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindDepositAccountNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindDepositAccountNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindAccountNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindAccountNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindCheckNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindCheckNumHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindAmountLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindAmountHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINHigh.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0)
                    count++;
                if (rblStatus.SelectedItem.Text.ToUpper() != "ALL")
                    count++;
                if (txtReturnReferenceNumberLow.Text.Trim().Length > 0)
                    count++;
                if (txtReturnReferenceNumberHigh.Text.Trim().Length > 0)
                    count++;
                // Index 0 is the blank item that SetupPage adds to the return code list.
                if (ddlFindReturnCode.SelectedIndex != 0)
                    count++;
                if (!string.IsNullOrWhiteSpace(ddlFindDepositChannel.SelectedValue))
                    count++;
                // A user counts only when both the user type and the user dropdowns are off their
                // first item.
                if (ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0)
                    count++;
                if (cbxFindReservedItems.Checked)
                    count++;
                if (cbxFindSplitItems.Checked)
                    count++;
                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue))
                    count++;
                // Each id box counts only when an id type is also chosen, so an id typed without a
                // type does not count.
                if(!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text))
                    count++;
                if(!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
                    count++;
                break;
            case SearchOnField.Date:
                if (txtFindDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindDateHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.RoutingNum:
                if (txtFindRoutingNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindRoutingNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.SequenceNum:
                if (txtFindSeqNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindSeqNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.PayorBankEndorseDate:
                if (txtFindPayorEndorseDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorEndorseDateHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.PayorBankSequenceNum:
                if (txtFindPayorSeqNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindPayorSeqNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.DepositAccountNum:
                if (txtFindDepositAccountNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindDepositAccountNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.AccountNum:
                if (txtFindAccountNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindAccountNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.CheckNum:
                if (txtFindCheckNumLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindCheckNumHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.Amount:
                if (txtFindAmountLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindAmountHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.FRBDIN:
                if (txtFindFRBDINLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.FRBDINDate:
                if (txtFindFRBDINDateLow.Text.Trim().Length > 0)
                    count++;
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.User:
                if (ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0)
                    count++;
                break;
            case SearchOnField.ReturnReferenceNumber:
                if(txtReturnReferenceNumberLow.Text.Trim().Length > 0)
                    count++;
                if (txtReturnReferenceNumberHigh.Text.Trim().Length > 0)
                    count++;
                break;
            case SearchOnField.ReturnCode:
                if (ddlFindReturnCode.SelectedIndex != 0)
                    count++;
                break;
            case SearchOnField.DepositChannel:
                if (!string.IsNullOrWhiteSpace(ddlFindDepositChannel.SelectedValue))
                    count++;
                break;
            case SearchOnField.ReservedItems:
                if (cbxFindReservedItems.Checked)
                    count++;
                break;
            case SearchOnField.SplitItems:
                if (cbxFindSplitItems.Checked)
                    count++;
                break;
            case SearchOnField.Status:
                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue))
                    count++;
                break;
            case SearchOnField.Id:
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text))
                    count++;
                if(!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
                    count++;
                break;

        }

        // The message is posted through myMP directly. This works because Page_Load sets myMP
        // before any button handler runs.
        if (count == 0)
        {
            myMP.PostMessage("At least one search field is required");
            return false;
        }
        return true;
    }

    /// <summary>
    /// Builds the criteria list for the chosen field group, starting with the file, status and
    /// ReturnItemID criteria that every search carries. It returns null after posting a message
    /// when a non-blank recorded date will not parse, and ShowMatches treats that null as "show
    /// nothing".
    /// </summary>
    private List<ItemDetailCriteria> MatchesFound(SearchOnField sof)
    {
        List<ItemDetailCriteria> CriteriaList = new List<ItemDetailCriteria>();

        // The value "-1" ("[All Files]") adds no file filter. Any positive file id adds an exact
        // match on FileID without sorting.
        int fileid = int.Parse(ddlFindFile.SelectedItem.Value);
        if (fileid > 0)
        {
            CriteriaList.Add(NewCriteria(EItemDetailField.FileID, fileid.ToString(), "", EFieldCompareMethod.Full, false));
        }

        if (rblStatus.SelectedItem.Text.ToUpper() != "ALL")
        {
            // Any status choice other than "All" adds an ItemStatus criterion carrying the radio
            // button's selected value.
            CriteriaList.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, rblStatus.SelectedValue));
        }

        // If there are more than one criteria, then they need the '......And[1]'
        CriteriaList.Add(new ItemDetailCriteria(EItemDetailField.ReturnItemID, EFieldCompareMethod.IsNotNull, EFieldOrder.NoOrder));

        // These variables are shared by every block below. Each block assigns the values it passes
        // before using them.
        string lowValue = "";
        string highValue = "";
        EItemDetailField detailField;

        if (sof == SearchOnField.All || sof == SearchOnField.Date)
        {
            detailField = EItemDetailField.RecordedDateTime;
            // An unparsable date is reported and no search runs. Parsed dates are normalised to
            // the short date string of the server culture.
            try
            {
                DateTime dt = DateTime.Parse(txtFindDateLow.Text.Trim());
                lowValue = dt.ToShortDateString();
            }
            catch { lowValue = ""; if (txtFindDateLow.Text.Trim().Length > 0) { PostMessage("The low date is not a valid date"); return null; } }
            try
            {
                DateTime dt = DateTime.Parse(txtFindDateHigh.Text.Trim());
                highValue = dt.ToShortDateString();
            }
            catch { highValue = ""; if (txtFindDateHigh.Text.Trim().Length > 0) { PostMessage("The high date is not a valid date"); return null; } }
            // If both dates are blank, nothing is added. One date gives a single-value Date
            // comparison, and two dates give a range through NewCriteria.
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Date, cbxFindDateSortBy.Checked));
            }
        }
        // The routing number is compared with Full when only one bound is given. When both are
        // given, NewCriteria builds a range.
        if (sof == SearchOnField.All || sof == SearchOnField.RoutingNum)
        {
            detailField = EItemDetailField.RoutingNum;
            lowValue = txtFindRoutingNumLow.Text.Trim();
            highValue = txtFindRoutingNumHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Full, cbxFindRoutingNumSortBy.Checked));
            }
        }
        // Sequence numbers are compared as numbers.
        if (sof == SearchOnField.All || sof == SearchOnField.SequenceNum)
        {
            detailField = EItemDetailField.SequenceNum;
            lowValue = txtFindSeqNumLow.Text.Trim();
            highValue = txtFindSeqNumHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Numeric, cbxFindSeqNumSortBy.Checked));
            }
        }
        // Payor bank dates are passed as typed, with no parsing or normalising, and compared with
        // Date.
        if (sof == SearchOnField.All || sof == SearchOnField.PayorBankEndorseDate)
        {
            detailField = EItemDetailField.PayorBusinessDate;
            lowValue = txtFindPayorEndorseDateLow.Text.Trim();
            highValue = txtFindPayorEndorseDateHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Date, cbxFindPayorEndorseDateSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.PayorBankSequenceNum)
        {
            detailField = EItemDetailField.PayorSequenceNum;
            lowValue = txtFindPayorSeqNumLow.Text.Trim();
            highValue = txtFindPayorSeqNumHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Numeric, cbxFindPayorSeqNumSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.DepositAccountNum)
        {
            detailField = EItemDetailField.BOFDDepositAccount;
            lowValue = txtFindDepositAccountNumLow.Text.Trim();
            highValue = txtFindDepositAccountNumHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Full, cbxFindDepositAccountNumSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.AccountNum)
        {
            detailField = EItemDetailField.AccountNum;
            lowValue = txtFindAccountNumLow.Text.Trim();
            highValue = txtFindAccountNumHigh.Text.Trim();
            // With only the low box filled, the account number is matched as a suffix. For
            // example, low "1234" and high "" finds accounts ending in 1234. With only the high
            // box filled, highValue is not blank, so the Equals branch runs and NewCriteria matches
            // exactly on the high value.
            if (SearchValuesPresent(lowValue, highValue))
            {
                if (string.IsNullOrWhiteSpace(highValue))
                    CriteriaList.Add(NewCriteria(detailField, lowValue, EFieldCompareMethod.Right, cbxFindAccountNumSortBy.Checked));
                else
                    CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Full, cbxFindAccountNumSortBy.Checked));

            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.CheckNum)
        {
            detailField = EItemDetailField.CheckNum;
            lowValue = txtFindCheckNumLow.Text.Trim();
            highValue = txtFindCheckNumHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Numeric, cbxFindCheckNumSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.Amount)
        {
            detailField = EItemDetailField.ItemAmount;
            lowValue = txtFindAmountLow.Text.Trim();
            highValue = txtFindAmountHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Full, cbxFindAmountSortBy.Checked));
            }
        }
        // The FRBDIN value is searched in the FRBSequenceNum field and compared as a number.
        if (sof == SearchOnField.All || sof == SearchOnField.FRBDIN)
        {
            detailField = EItemDetailField.FRBSequenceNum;
            lowValue = txtFindFRBDINLow.Text.Trim();
            highValue = txtFindFRBDINHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Numeric, cbxFRBDINSortBy.Checked));
            }
        }
        // Unlike the recorded date, an unparsable FRBDIN date becomes blank without any message.
        // That bound is dropped and the search still runs.
        if (sof == SearchOnField.All || sof == SearchOnField.FRBDINDate)
        {
            detailField = EItemDetailField.FRBBusinessDate;
            try
            {
                DateTime dt = DateTime.Parse(txtFindFRBDINDateLow.Text.Trim());
                lowValue = dt.ToShortDateString();
            }
            catch { lowValue = ""; }
            try
            {
                DateTime dt = DateTime.Parse(txtFindFRBDINDateHigh.Text.Trim());
                highValue = dt.ToShortDateString();
            }
            catch { highValue = ""; }

            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Date, cbxFRBDINDateSortBy.Checked));
            }
        }
        // The user type picks UserID or AuditUserID, and any other type falls back to UserID. In
        // an All search the user criterion is added whenever a user is chosen, even when the user
        // type is still blank.
        if (sof == SearchOnField.All || sof == SearchOnField.User)
        {
            if (ddlFindStatusType != null)
            {
                switch (ddlFindUserType.SelectedValue)
                {
                    case "User":
                        detailField = EItemDetailField.UserID;
                        break;
                    case "AuditUser":
                        detailField = EItemDetailField.AuditUserID;
                        break;
                    default:
                        detailField = EItemDetailField.UserID;
                        break;
                }
                if (ddlFindUser.SelectedIndex != 0)
                {
                    lowValue = ddlFindUser.SelectedValue;
                    // The chosen user's id is compared with Like, and the single-value overload is
                    // used because there is no range.
                    CriteriaList.Add(NewCriteria(detailField, lowValue, EFieldCompareMethod.Like, cbxUserSortBy.Checked));
                }
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.ReturnReferenceNumber)
        {
            // Return reference numbers are compared with Like, whether one bound or two is given.
            detailField = EItemDetailField.ReturnRef;
            lowValue = txtReturnReferenceNumberLow.Text.Trim();
            highValue = txtReturnReferenceNumberHigh.Text.Trim();
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Like, cbxReturnReferenceNumberSortBy.Checked));
            }
        }

        if (sof == SearchOnField.All || sof == SearchOnField.ReturnCode)
        {
            detailField = EItemDetailField.ReturnReason;
            // Index 0 is the blank item. Any other choice adds an exact match on the return reason
            // code.
            if (ddlFindReturnCode.SelectedIndex > 0)
            {
                lowValue = ddlFindReturnCode.SelectedValue;
                CriteriaList.Add(NewCriteria(detailField, lowValue, EFieldCompareMethod.Full, cbxReturnCodeSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.DepositChannel)
        {
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                detailField = EItemDetailField.ChannelID;
            else
                detailField = EItemDetailField.ChannelID;
            // The channel id comes from the dropdown and highValue is empty, so
            // SearchValuesPresent depends on the channel alone. The blank item adds nothing.
            lowValue = ddlFindDepositChannel.SelectedValue;
            highValue = string.Empty;
            if (SearchValuesPresent(lowValue, highValue))
            {
                CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Full, cbxDepositChannelSortBy.Checked));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.ReservedItems)
        {
            // A ticked box adds an exact match on the value "1". An unticked box adds no criterion
            // at all, rather than a "0" filter.
            detailField = EItemDetailField.IsReserved;
            if (cbxFindReservedItems.Checked)
            {
                CriteriaList.Add(NewCriteria(detailField, "1", string.Empty, EFieldCompareMethod.Full, false));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.SplitItems)
        {
            detailField = EItemDetailField.IsSplit;
            if (cbxFindSplitItems.Checked)
            {
                CriteriaList.Add(NewCriteria(detailField, "1", string.Empty, EFieldCompareMethod.Full, false));
            }
        }
        if (sof == SearchOnField.All || sof == SearchOnField.Status)
        {
            // Both a type and a value must be chosen. The type name is mapped to a field by
            // substring, and an unknown name throws NotImplementedException.
            string TypeValue = ddlFindStatusType.SelectedValue;
            string FieldValue = ddlFindStatus.SelectedValue;

            if (!string.IsNullOrWhiteSpace(TypeValue) && !string.IsNullOrWhiteSpace(FieldValue))
            {
                if (TypeValue.Contains("EOverdrawnStatus"))
                    detailField = EItemDetailField.OverdrawnStatus;
                else if (TypeValue.Contains("ERoutingStatus"))
                    detailField = EItemDetailField.RoutingStatus;
                else if (TypeValue.Contains("ELetterType"))
                    detailField = EItemDetailField.LetterType;
                else if (TypeValue.Contains("ELetterStatus"))
                    detailField = EItemDetailField.LetterStatus;
                else if (TypeValue.Contains("ERoutingRule"))
                    detailField = EItemDetailField.RoutingRule;
                else if (TypeValue.Contains("EItemStatus"))
                    detailField = EItemDetailField.ItemStatus;
                else if (TypeValue.Contains("EMatchType"))
                    detailField = EItemDetailField.MatchType;
                else if (TypeValue.Contains("ECloseStatus"))
                    detailField = EItemDetailField.CloseStatus;
                else
                    throw new NotImplementedException("Unknown status type: " + TypeValue);

                CriteriaList.Add(NewCriteria(detailField, FieldValue, string.Empty, EFieldCompareMethod.Full, cbxStatusSortBy.Checked));
            }
        }
        // This block runs for every search type, not only Id and All. Filled id boxes with a
        // chosen id type therefore narrow any search. An id type outside the four listed names
        // throws InvalidOperationException.
        if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue))
        {
            if (!string.IsNullOrWhiteSpace(txtFindIdLow.Text) || !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
            {
                if (ddlFindIdType.SelectedValue == "FileID")
                    detailField = EItemDetailField.FileID;
                else if (ddlFindIdType.SelectedValue == "FileReference")
                    detailField = EItemDetailField.FileRef;
                else if (ddlFindIdType.SelectedValue == "ItemID")
                    detailField = EItemDetailField.ItemID;
                else if (ddlFindIdType.SelectedValue == "ReturnItemID")
                    detailField = EItemDetailField.ReturnItemID;
                else
                    throw new InvalidOperationException("Invalid n type specified: " + ddlFindIdType.SelectedValue);

                lowValue = txtFindIdLow.Text.Trim();
                highValue = txtFindIdHigh.Text.Trim();
                if (SearchValuesPresent(lowValue, highValue))
                {
                    // Ids are compared with Like, so a single id is matched through the same
                    // comparison used for the reference numbers.
                    CriteriaList.Add(NewCriteria(detailField, lowValue, highValue, EFieldCompareMethod.Like, cbxIdSortBy.Checked));
                }
            }
        }

        return CriteriaList;
    }

    /// <summary>
    /// Only the combined length matters. For example, "" and "5" give 1, which is greater than 0,
    /// so the result is true. Callers trim the text box values before calling this.
    /// </summary>
    private bool SearchValuesPresent(string lowValue, string highValue)
    {
        return lowValue.Length + highValue.Length > 0;
    }

    /// <summary>
    /// With both bounds it builds a range criterion and always passes Like, whatever compareMethod
    /// was given. With one bound it concatenates the two values, which yields the non-blank one,
    /// and uses compareMethod. With neither it returns null. For example, low "100" and high "200"
    /// give a Like range, and low "" with high "200" gives "200" compared with compareMethod.
    /// </summary>
    private ItemDetailCriteria NewCriteria(EItemDetailField searchField, string lowValue, string highValue, EFieldCompareMethod compareMethod, bool SortBy)
    {
        string fieldValue = "";
        ItemDetailCriteria itemCriteria = null;

        if (lowValue.Length > 0 && highValue.Length > 0)
        {
            itemCriteria = new ItemDetailCriteria(searchField, lowValue, highValue, EFieldCompareMethod.Like, EFieldOrder.NoOrder);
        }
        else
        {
            fieldValue = lowValue + highValue;
            if (fieldValue.Length > 0)
            {
                itemCriteria = new ItemDetailCriteria(searchField, fieldValue, compareMethod, EFieldOrder.NoOrder);
            }
        }

        // For sorting with row number
        if (itemCriteria != null)
            if (SortBy)
                itemCriteria.FieldOrder = EFieldOrder.Ascending;

        // The null case never reaches the criteria list, because every caller checks
        // SearchValuesPresent first.
        return itemCriteria;
    }

    /// <summary>
    /// Single-value overload with no range handling. It always returns a criterion, even for an
    /// empty value, so callers check that a selection exists first.
    /// </summary>
    private ItemDetailCriteria NewCriteria(EItemDetailField searchField, string value, 
                        EFieldCompareMethod compareMethod, bool SortBy)
    {
        string fieldValue = "";
        ItemDetailCriteria itemCriteria = null;

        fieldValue = value;
        itemCriteria = new ItemDetailCriteria(searchField, fieldValue, compareMethod, EFieldOrder.NoOrder);

        // For sorting with row number
        if (itemCriteria != null)
            if (SortBy)
                itemCriteria.FieldOrder = EFieldOrder.Ascending;

        return itemCriteria;
    }

    /// <summary>
    /// A null list means MatchesFound has already posted an error, so the search panel stays
    /// visible. Otherwise it switches to the result panel and gives the same criteria and
    /// file-close limit to the browse control and the summary.
    /// </summary>
    private void ShowMatches(List<ItemDetailCriteria> criteriaList)
    {
        if (criteriaList == null) return;

        pnlSearch.Visible = false;
        pnlMatches.Visible = true;

        // The status radio button's value is converted to BrowseStatus, and that value is used
        // only by the summary display.
        BrowseEventArgs.BrowseStatus bStatus = (BrowseEventArgs.BrowseStatus)rblStatus.SelectedValue.ToInteger();
        int fileCloseStatus = int.Parse(ddlLimitSearch.SelectedValue);
        ucBrowseItems1.DisplayItems(criteriaList, fileCloseStatus);
        criteriaSummary.ShowSummary(criteriaList, fileCloseStatus, bStatus);

        // When X9Returns_InForwards_OutReturns is off, the Accept button is hidden and the back
        // button is relabelled. When it is on, Accept is enabled only for users with edit rights.
        if (!X9Settings.X9Returns_InForwards_OutReturns)
        {
            btnAccept.Visible = false;
            ButtonReturnToList.Text = "Return to List";
        }
        else
        {
            btnAccept.Enabled = Globals.IsEditUser();
        }
    }

    /// <summary>
    /// Restores the default search state. The file list goes to its last item, "[All Files]", the
    /// status radio to All, text boxes to empty, dropdowns to their blank first items, and
    /// checkboxes to unticked.
    /// </summary>
    private void SearchClearFields()
    {
        ddlFindFile.SelectedIndex = ddlFindFile.Items.Count - 1;
        rblStatus.SelectedValue = ((int) BrowseEventArgs.BrowseStatus.All).ToString();
        txtFindDateLow.Text = string.Empty;
        txtFindDateHigh.Text = string.Empty;
        txtFindRoutingNumHigh.Text = string.Empty;
        txtFindRoutingNumLow.Text = string.Empty;
        txtFindSeqNumLow.Text = string.Empty;
        txtFindSeqNumHigh.Text = string.Empty;
        txtFindPayorEndorseDateLow.Text = string.Empty;
        txtFindPayorEndorseDateHigh.Text = string.Empty;
        txtFindPayorSeqNumLow.Text = string.Empty;
        txtFindPayorSeqNumHigh.Text = string.Empty;
        txtFindDepositAccountNumLow.Text = string.Empty;
        txtFindDepositAccountNumHigh.Text = string.Empty;
        txtFindAccountNumLow.Text = string.Empty;
        txtFindAccountNumHigh.Text = string.Empty;
        txtFindCheckNumLow.Text = string.Empty;
        txtFindCheckNumHigh.Text = string.Empty;
        txtFindAmountLow.Text = string.Empty;
        txtFindAmountHigh.Text = string.Empty;
        txtFindFRBDINLow.Text = string.Empty;
        txtFindFRBDINHigh.Text = string.Empty;
        txtFindFRBDINDateLow.Text = string.Empty;
        txtFindFRBDINDateHigh.Text = string.Empty;
        txtReturnReferenceNumberLow.Text = string.Empty;
        txtReturnReferenceNumberHigh.Text = string.Empty;
        ddlFindDepositChannel.SelectedIndex = 0;
        ddlFindUserType.SelectedIndex = 0;
        ddlFindUser.SelectedIndex = 0;
        ddlFindReturnCode.SelectedIndex = 0;
        cbxFindReservedItems.Checked = false;
        cbxFindSplitItems.Checked = false;
        ddlFindStatusType.SelectedIndex = 0;
        ddlFindIdType.SelectedIndex = 0;
        txtFindIdLow.Text = string.Empty;
        txtFindIdHigh.Text = string.Empty;
        // ddlFindStatusType was just reset to its blank item, so reloading leaves the status value
        // list holding only its blank item.
        LoadDDLStatusValues();
    }

    /// <summary>
    /// Both the selection-made and item-selected actions open the chosen item. Every other browse
    /// action is ignored.
    /// </summary>
    protected void BrowseActionHandler(Object sender, BrowseEventArgs BEA)
    {
        switch (BEA.Action)
        {
            case BrowseEventArgs.BrowseAction.SelectionMade:
            case BrowseEventArgs.BrowseAction.ItemSelectedAction:
                ShowData(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID);
                break;
            default:
                break;
        }
    }

    /// <summary>
    /// Hides the result list and shows the selected-item panel. A setting decides which control
    /// displays the item: the business queue control with the Return to List button hidden, or the
    /// item detail control with that button shown.
    /// </summary>
    private void ShowData(long ID, long ReturnItemID, long CreditItemID)
    {
        pnlMatches.Visible = false;
        pnlSelectedItem.Visible = true;
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            // Call the work in process item control instead
            ButtonReturnToList.Visible = false;
            itemDetailControl.Visible = false;
            businessQueueItemControl.Visible = true;
            businessQueueItemControl.DisplayItem(ID, ReturnItemID, CreditItemID, null, null, null);
        }
        else
        {
            ButtonReturnToList.Visible = true;
            itemDetailControl.Visible = true;
            businessQueueItemControl.Visible = false;
            // The three ids are wrapped in one ItemIdentifier for the item detail control, while
            // the business queue control above takes them as separate arguments.
            itemDetailControl.DisplayItem(new ItemIdentifier(ID, ReturnItemID, CreditItemID), null);
        }
    }

    #endregion //Internal Page Routines

}
