/*
 * Runs an item search page with three panels: search inputs, a list of matches, and the detail of
 * one chosen item. Each search button first checks the inputs with AllSearchFieldsValid for its
 * own SearchOnField value. MatchesFound then turns the filled low/high boxes, dropdowns and sort
 * check boxes into ItemDetailCriteria, for one field group or for all of them. ShowMatches hands
 * that list to the ucBrowseItems1 control and swaps the search panel for the matches panel; a row
 * chosen there comes back through BrowseActionHandler and is shown by ShowData. SetupPage fills
 * the dropdowns only on the first request, while Page_Load attaches the child control handlers on
 * every request. The validators report errors through the shared ErrorMessage field, and each
 * caller reads it right after the call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Profile;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

using GaltaVia;

public partial class AMP_X9FindDocument : AuthorizedPageBase
{
    #region Enums
    /// <summary>
    /// Chooses which inputs a search uses: All combines every field group, and the other values
    /// limit AllSearchFieldsValid and MatchesFound to one group of controls. Account, Check,
    /// CarConf and MicrConf have no case in AllSearchFieldsValid, so a search on one of them counts
    /// no filled field and stops with the required-field message.
    /// </summary>
    private enum SearchOnField
    {
        All
        , RoutingA
        , RoutingB
        , Date
        , Account
        , DepositAccount
        , Check
        , Amount
        , ItemNumber
        , FRBDIN
        , FRBDINDate
        , AccountNum
        , CheckNum
        , User
        , AuditUser
        , ReservedItems
        , Status
        , Id
        , ReturnCode
        , CarConf
        , MicrConf
    }
    #endregion


    #region Members
    #endregion


    #region Private Variables
    /// <summary>
    /// Carries the reason for a validator's failure. Each *AppearsValid method resets it to an
    /// empty string and fills it only when it returns false. A caller must read it straight after
    /// the failing call, before the next validator clears it again.
    /// </summary>
    string ErrorMessage = "";
    #endregion

    #region Protected Properties
    /// <summary>
    /// Hides the inherited Profile with the typed profile. The direct cast throws
    /// InvalidCastException if the configured profile is of some other type.
    /// </summary>
    protected DefaultProfile Profile
    {
        get { return (DefaultProfile)Context.Profile; }
    }
    /// <summary>
    /// Typed view of the running application object, cast the same way as Profile, so it throws if
    /// the application class differs.
    /// </summary>
    protected X9Web.global_asax ApplicationInstance
    {
        get { return (X9Web.global_asax)Context.ApplicationInstance; }
    }

    /// <summary>
    /// Shadows Page.Master with the typed master page so PageTitle, PageName and PostMessage can be
    /// reached. The direct cast throws if the page runs under a different master type.
    /// </summary>
    public new X9MasterPage Master
    {
        get { return (X9MasterPage)base.Master; }
    }
    #endregion


    #region ViewState Variables

    /// <summary>
    /// ViewState-backed string that reads as an empty string until it is assigned, so callers never
    /// see null. WorkingFileName and ExportFileName follow the same pattern.
    /// </summary>
    private string WorkingDirectoryName
    {
        get
        {
            if (ViewState["WorkingDirectoryName"] == null)
                return "";
            return (string)ViewState["WorkingDirectoryName"];
        }
        set { ViewState["WorkingDirectoryName"] = value; }
    }

    private string WorkingFileName
    {
        get
        {
            if (ViewState["WorkingFileName"] == null)
                return "";
            return (string)ViewState["WorkingFileName"];
        }
        set { ViewState["WorkingFileName"] = value; }
    }

    private string ExportFileName
    {
        get
        {
            if (ViewState["ExportFileName"] == null)
                return "";
            return (string)ViewState["ExportFileName"];
        }
        set { ViewState["ExportFileName"] = value; }
    }

    /// <summary>
    /// Reads false until set. The value lives in ViewState, so it survives postbacks of this page
    /// but not a fresh request.
    /// </summary>
    private bool ExportIsSetup
    {
        get
        {
            if (ViewState["ExportIsSetup"] == null)
                return false;
            return (bool)ViewState["ExportIsSetup"];
        }
        set { ViewState["ExportIsSetup"] = value; }
    }
    #endregion
    /// <summary>
    /// Cached master page, filled at the start of Page_Load. The validators and LoadDDLFindFile
    /// call it without a null check, so they depend on Page_Load having set it.
    /// </summary>
    X9MasterPage myMP;

    #region Form Events
    protected void Page_Load(Object sender, EventArgs e)
    {
        try
        {
            // myMP must be assigned before SetupPage runs, because LoadDDLFindFile posts load
            // errors through it without checking for null.
            myMP = this.Master;

            if (myMP != null)
            {
                myMP.PageTitle = "Item Research";
                myMP.PageName = "X9FindDocument";
            }

            // Panels and dropdowns are built only on the first request. On postbacks ASP.NET
            // restores their items and selections from view state, and rebuilding them here would
            // throw away the user's choices.
            if (!IsPostBack)
                SetupPage();

            // Handlers are attached on every request, postbacks included, because event
            // subscriptions are not kept between requests. The browse and business queue controls
            // raise their events during the postback itself, so they must be wired by this point.
            ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(BrowseActionHandler);

            businessQueueItemControl.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
            ucBrowseItems1.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
        }

        catch (Exception ex)
        {
            // A failure here is rethrown wrapped, so it surfaces as a page error rather than as a
            // posted message.
            throw new Exception("Error loading page for finding items", ex);
        }
    }

    /// <summary>
    /// Same body as ControlErrorHandler: it sends a child control's error text to the master page's
    /// message area.
    /// </summary>
    protected void OnControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    protected void ControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    // Posts one message to ucMessage - via Master.
    protected void PostMessage(string Msg)
    {
        // myMP is normally set in Page_Load; this fallback covers a call that arrives before that.
        // Without a typed master page the message is dropped silently.
        if (myMP == null)
            myMP = this.Master;

        if (myMP != null)
            myMP.PostMessage(Msg);
    }

    /// <summary>
    /// Every find button follows this pattern. It validates for its own SearchOnField value and
    /// stops if the validator posted errors. Otherwise it builds the criteria and shows the
    /// matches.
    /// </summary>
    protected void btnSearch_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.All))
            return;

        ShowMatches(MatchesFound(SearchOnField.All));
    }

    protected void btnFindRouting1_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.RoutingA))
            return;

        ShowMatches(MatchesFound(SearchOnField.RoutingA));
    }

    protected void btnFindRouting2_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.RoutingB))
            return;

        ShowMatches(MatchesFound(SearchOnField.RoutingB));
    }

    protected void btnFindDate_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Date))
            return;

        ShowMatches(MatchesFound(SearchOnField.Date));
    }

    protected void btnFindAccount_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Account))
            return;

        ShowMatches(MatchesFound(SearchOnField.Account));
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

    protected void btnFindDepositAccount_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.DepositAccount))
            return;

        ShowMatches(MatchesFound(SearchOnField.DepositAccount));
    }

    protected void btnFindCheck_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Check))
            return;

        ShowMatches(MatchesFound(SearchOnField.Check));
    }

    protected void btnFindAmount_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Amount))
            return;

        ShowMatches(MatchesFound(SearchOnField.Amount));
    }

    protected void btnFindItemNumber_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.ItemNumber))
            return;

        ShowMatches(MatchesFound(SearchOnField.ItemNumber));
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
    /// Only resets the inputs; the panels keep their current visibility.
    /// </summary>
    protected void btnClearSearch_Click(object sender, EventArgs e)
    {
        SearchClearFields();
    }

    /// <summary>
    /// Goes back to the search panel with the previous inputs still filled, since the controls keep
    /// their values across postbacks.
    /// </summary>
    protected void btnSearchMatchesBack_Click(object sender, EventArgs e)
    {
        pnlMatches.Visible = false;
        pnlSearch.Visible = true;
    }

    protected void btnFindStatus_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Status))
            return;

        ShowMatches(MatchesFound(SearchOnField.Status));
    }

    protected void btnFindId_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.Id))
            return;

        ShowMatches(MatchesFound(SearchOnField.Id));
    }

    /// <summary>
    /// Rebuilds ddlFindStatus for the newly chosen type, which also clears any status value picked
    /// earlier.
    /// </summary>
    protected void ddlFindStatusType_OnSelectedIndexChanged(object sender, EventArgs e)
    {
        LoadDDLStatusValues();
    }
    #endregion

    #region Page Events
    void SetupPage()
    {
        try
        {
            // Starts on the search panel, with the match list and item detail panels hidden.
            pnlSearch.Visible = true;
            pnlMatches.Visible = false;
            pnlSelectedItem.Visible = false;
            LoadDDLFindFile();

            // LoadDDLStatusTypes must run before LoadDDLStatusValues, which reads the selected
            // type. On first load that selection is the blank first entry, so the values list ends
            // up holding only its blank item.
            Globals.LoadDDLStatus(rblStatus);
            LoadDDLStatusTypes();
            LoadDDLStatusValues();

            // When this setting is off, the status filter block inside pnlSearch is hidden.
            if (!X9Settings.X9Returns_InForwards_OutReturns)
            {
                Globals.HideControl(pnlSearch, "statusFilter");
            }

            // The user dropdown starts with a blank item at index 0. AllSearchFieldsValid and
            // MatchesFound treat index 0 as no user chosen, so the blank must stay first. Each
            // item stores the user id as its value and the user name as its text.
            var usr = new MelsaRia.X9SQL.X9User(Globals.ConnectionString);
            var users = usr.GetUsers;
            ddlFindUser.Items.Add(new ListItem(string.Empty, string.Empty));
            foreach (UserInfo item in users)
            {
                ddlFindUser.Items.Add(new ListItem(item.UserName, item.UserID.ToString()));
            }

            // Same blank-first rule for return codes: index 0 means no code. The item value is the
            // return code and the text is the reason shown to the user.
            ddlFindReturnCode.Items.Add(new ListItem(string.Empty, string.Empty));
            foreach (ReturnReasonItem reason in Globals.ReturnReasons)
            {
                ddlFindReturnCode.Items.Add(new ListItem(reason.ReturnText, reason.ReturnCode));
            }

            // Both the status row and the deposit account number row are shown only when this
            // setting is on.
            rowByStatus.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
            rowByDepositAccountNumber.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;

            // Relabels the entry whose value is PayorSequenceNum. If no such entry exists,
            // FindByValue returns null and the exception lands in the catch below, which skips the
            // two HideControl calls after it.
            ddlFindItemNumber.Items.FindByValue("PayorSequenceNum").Text = string.Format("{0} (Payor Bank Sequence)", Globals.PayorSequenceNumLabel);

            // while there's partial support, these two should always remain hidden.
            Globals.HideControl(pnlSearch, "btnFindCarConf");
            Globals.HideControl(pnlSearch, "btnFindMicrConf");
        }
        catch (Exception ex)
        {
            // Errors are logged, not rethrown or posted, so the page still renders with whatever
            // dropdowns were filled before the failure.
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error populating controls in Item Search");
        }
    }

    void LoadDDLFindFile()
    {
        var query = Globals.NewX9Query();
        var qoptions = new QueryOptions();
        List<FileDetail> filelist = new List<FileDetail>();

        try
        {
            // Binds every file, for all directions and item types, with FileID as each item's
            // value and Filename as its text.
            filelist = query.GetFiles(qoptions, EFileDirection.All, EItemType.All, false);
            ddlFindFile.DataSource = filelist;
            ddlFindFile.DataValueField = "FileID";
            ddlFindFile.DataTextField = "Filename";
            ddlFindFile.DataBind();
        }
        catch (Exception ex)
        {
            // On failure the error is logged and posted. The list is left without files but still
            // gets the All Files entry below.
            DBLogger logger = new DBLogger("Find Documents", Globals.CurrentUser.UserID);
            logger.LogErrorMessage(ex, "Error loading file lists.");
            myMP.PostMessage(ex.Message);
        }

        // The -1 entry is appended after binding, so it is always the last item. SearchClearFields
        // selects it by index Count - 1, and MatchesFound adds no file criterion for a value that
        // is not above zero.
        ddlFindFile.Items.Add(new ListItem("[All Files]", "-1"));
        ddlFindFile.SelectedValue = "-1";
    }

    /// <summary>
    /// Each item's value is the full type name of a status enum. LoadDDLStatusValues resolves that
    /// name back to a Type, and MatchesFound maps it to an item detail field by substring; the text
    /// is only for display. The blank first item means no status filter.
    /// </summary>
    void LoadDDLStatusTypes()
    {
        ddlFindStatusType.Items.Add(new ListItem(string.Empty, string.Empty));

        ddlFindStatusType.Items.Add(new ListItem("Close Status", typeof(ECloseStatus).ToString()));
        // Item Status is offered only when the routing setting is off.
        if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
            ddlFindStatusType.Items.Add(new ListItem("Item Status", typeof(EItemStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Letter Type", typeof(ELetterType).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Letter Status", typeof(ELetterStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Overdrawn Status", typeof(EOverdrawnStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Rule", typeof(ERoutingRule).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Status", typeof(ERoutingStatus).ToString()));
        if (X9Settings.BusinessQueuesAndRouting)
            ddlFindStatusType.Items.Add(new ListItem("Sub Queue", typeof(EItemStatus).ToString()));
    }

    void LoadDDLStatusValues()
    {
        // The list is cleared first because this runs on every type change, in SetupPage and in
        // SearchClearFields. The blank item added next means no status chosen.
        ddlFindStatus.Items.Clear();

        ddlFindStatus.Items.Add(new ListItem(string.Empty, string.Empty));

        var typename = ddlFindStatusType.SelectedValue;
        if (string.IsNullOrWhiteSpace(typename))
            return;

        // A value without this prefix leaves the list with just its blank item.
        if (!typename.StartsWith("MelsaRia.X9SQL.E"))
            return;

        // The type is looked up in the assembly that defines ECloseStatus, so every enum offered
        // in LoadDDLStatusTypes must live there. A name not found there gives a null Type, and
        // Enum.GetValues then throws.
        Type t = typeof(ECloseStatus).Assembly.GetType(ddlFindStatusType.SelectedValue);
        Array array = Enum.GetValues(t);

        // for rd/ir/fr/or we only support a subset of the item statuses.
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && t == typeof(EItemStatus))
            array = new EItemStatus[]
            {
                EItemStatus.Research, EItemStatus.Exceptions, EItemStatus.Presented,
                EItemStatus.Presented, EItemStatus.InvalidForReturn, EItemStatus.Returned,
            };

        // Each entry shows the member's display string and stores its integer value as text, which
        // MatchesFound sends as the criterion value. The unboxing cast to int throws for an enum
        // whose underlying type is not int.
        foreach (object member in array)
        {
            ddlFindStatus.Items.Add(new ListItem(member.ToDisplayString(), ((int)member).ToString()));
        }
    }
   #endregion

    #region Populate Internal Object Collections
    /// <summary>
    /// Returns true only when at least one input for sof is filled and every format-checked box
    /// parses. The count only tells whether anything was entered; any value above zero passes. The
    /// format checks below cover all routing, date, amount and FRBDIN boxes whatever sof is, so a
    /// bad value left in another group also blocks a single-field search.
    /// </summary>
    bool AllSearchFieldsValid(SearchOnField sof)
    {
        int ActivityKeyCount = 0;

        switch (sof)
        {
            // All counts each filled box. It also counts the status, user, return code, reserved,
            // status value and id selections, and the amount sort box, so ticking that sort box
            // alone is enough to pass. AddCriteriaOrSort then turns that case into a sort-only
            // criterion.
            case SearchOnField.All:
                if (txtFindRouting1Low.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindRouting1High.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindRouting2Low.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindRouting2High.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindDateLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindDateHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindDepositAccountLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindDepositAccountHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindAccountNumLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindAccountNumHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindCheckNumLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindCheckNumHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindAmountLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindAmountHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindItemNumberLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindItemNumberHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindFRBDINLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindFRBDINHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;

                if (txtFindFRBDINDateLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
 
                // if "LoadDDLStatus()" is ever modified to show something other
                // than "All", then this will break.
                if (rblStatus.SelectedItem.Text.ToUpper() != "ALL")
                    ActivityKeyCount++;

                // A user filter counts only when both the user type and the user are past their
                // blank first item.
                if (ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0)
                    ActivityKeyCount++;

                if (ddlFindReturnCode.SelectedIndex != 0)
                    ActivityKeyCount++;

                if (cbxFindReservedItems.Checked)
                    ActivityKeyCount++;

                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue))
                    ActivityKeyCount++;            

                // An id bound counts only when an id type is also chosen.
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text))
                    ActivityKeyCount++;
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
                    ActivityKeyCount++;

                if (cbxFindAmountSortBy.Checked)
                    ActivityKeyCount++;            

                break;

            case SearchOnField.RoutingA:
                if (txtFindRouting1Low.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindRouting1High.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.RoutingB:
                if (txtFindRouting2Low.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindRouting2High.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.Date:
                if (txtFindDateLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindDateHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.DepositAccount:
                if (txtFindDepositAccountLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindDepositAccountHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.AccountNum:
                if (txtFindAccountNumLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindAccountNumHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.CheckNum:
                if (txtFindCheckNumLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindCheckNumHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.Amount:
                if (txtFindAmountLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindAmountHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.ItemNumber:
                if (txtFindItemNumberLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindItemNumberHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.FRBDIN:
                if (txtFindFRBDINLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindFRBDINHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.FRBDINDate:
                if (txtFindFRBDINDateLow.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.ReturnCode:
                if (ddlFindReturnCode.SelectedIndex != 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.User:
                if (ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0)
                    ActivityKeyCount++;
                break;
            case SearchOnField.ReservedItems:
                if (cbxFindReservedItems.Checked)
                    ActivityKeyCount++;
                break;
            case SearchOnField.Status:
                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue))
                    ActivityKeyCount++;
                break;
            case SearchOnField.Id:
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text))
                    ActivityKeyCount++;
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
                    ActivityKeyCount++;
                break;
        }

        // Do the required validation logic
        if (ActivityKeyCount == 0)
        {
            // This check comes before the format checks, so an empty form gets this single message
            // and nothing else.
            myMP.PostMessage("At least one search field is required");
            return false;
        }

        // Every check runs even after an earlier one fails, so one postback shows a message for
        // each bad box. Each failing call leaves its text in ErrorMessage, and that text is posted
        // before the next call resets it.
        bool AppearsInvalid = false;
        if (!RoutingNumberAppearsValid(txtFindRouting1Low.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting1High.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting2Low.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting2High.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!DateAppearsValid(txtFindDateLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!DateAppearsValid(txtFindDateHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!AmountAppearsValid(txtFindAmountLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!AmountAppearsValid(txtFindAmountHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        // FRBDIN bounds are checked as numbers, and their date pair below is checked as dates.
        // Account, check number, item number and id boxes get no format check here.
        if (!SequenceNumberAppearsValid(txtFindFRBDINLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!SequenceNumberAppearsValid(txtFindFRBDINHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!DateAppearsValid(txtFindFRBDINDateLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        if (!DateAppearsValid(txtFindFRBDINDateHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AppearsInvalid = true;
        }

        return !AppearsInvalid;
    }

    /// <summary>
    /// Only a required, empty account fails; any non-empty text passes, and so does empty text when
    /// Required is false.
    /// </summary>
    bool AccountAppearsValid(string Account, bool Required)
    {
        ErrorMessage = "";
        if (Required)
        {
            if (Account.Length == 0)
            {
                ErrorMessage = "Account # required - cannot be blank";
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// An empty, optional amount still reaches decimal.Parse, which throws on empty text, and the
    /// catch turns that case back into success. For example, an empty box with Required false
    /// returns true, while 12.5x returns false with a message naming it. Parsing uses the current
    /// culture, so the accepted decimal separator follows the server's settings.
    /// </summary>
    bool AmountAppearsValid(string Amount, bool Required)
    {
        ErrorMessage = "";
        if (Required)
        {
            if (Amount.Length == 0)
            {
                ErrorMessage = "Amount field cannot be blank";
                return false;
            }
        }
        decimal Dec;
        try
        {
            Dec = decimal.Parse(Amount);
        }
        catch
        {
            if (!Required && Amount.Length == 0)
                return true;
            ErrorMessage = string.Format("[{0}] is not a valid decimal number", Amount);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Unlike the other validators, this one tests for empty text first, so an optional blank date
    /// never reaches parsing. Non-empty text must pass DateTime.TryParse under the current culture.
    /// </summary>
    bool DateAppearsValid(string DateString, bool Required)
    {
        ErrorMessage = "";
        if (DateString.Length == 0)
        {
            if (!Required)
                return true;
            ErrorMessage = "Date field cannot be blank";
            return false;
        }
        DateTime Dt;
        if (!DateTime.TryParse(DateString, out Dt))
        {
            ErrorMessage = string.Format("[{0}] is not a valid date", DateString);
            return false;
        }

        return true;
    }

    /// <summary>
    /// The numeric test is decimal.Parse, so 123, 12.5 and -5 all pass. A blank optional value
    /// passes through the catch, as in AmountAppearsValid.
    /// </summary>
    bool SequenceNumberAppearsValid(string SequenceNumber, bool Required)
    {
        ErrorMessage = "";
        if (Required)
        {
            if (SequenceNumber.Length == 0)
            {
                ErrorMessage = "SequenceNumber # required - cannot be blank";
                return false;
            }
        }
        decimal Dec;

        try
        {
            Dec = decimal.Parse(SequenceNumber);
        }
        catch
        {
            if (!Required && SequenceNumber.Length == 0)
                return true;
            ErrorMessage = string.Format("[{0}] is not a valid sequence number - it must be numeric", SequenceNumber);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Uses the same decimal parse test as SequenceNumberAppearsValid, so any numeric text passes
    /// whatever its digit count; length is not checked here.
    /// </summary>
    bool RoutingNumberAppearsValid(string RoutingNumber, bool Required)
    {
        ErrorMessage = "";
        if (Required)
        {
            if (RoutingNumber.Length == 0)
            {
                ErrorMessage = "RoutingNumber # required - cannot be blank";
                return false;
            }
        }
        decimal Dec;
        try
        {
            Dec = decimal.Parse(RoutingNumber);
        }
        catch
        {
            if (!Required && RoutingNumber.Length == 0)
                return true;
            ErrorMessage = string.Format("[{0}] is not a valid Routing number - it must be numeric", RoutingNumber);
            return false;
        }
        return true;
    }

    /// <summary>
    /// With a value in either box, this adds a normal criterion and then overwrites its order with
    /// order. The result is ordered by order whether or not the sort box is ticked, replacing the
    /// Ascending that NewCriteria may have set. With both boxes empty and the sort box ticked, it
    /// adds a criterion that only sorts. Example: low 100, high empty and sort box unticked gives a
    /// single-value criterion on 100, ordered Descending for amounts.
    /// </summary>
    void AddCriteriaOrSort(ref List<ItemDetailCriteria> criteriaList, EItemDetailField searchField, TextBox txtLow, TextBox txtHigh, CheckBox cbxSortBy, EFieldOrder order)
    {
        string LowValue = txtLow.Text.Trim();
        string HighValue = txtHigh.Text.Trim();

        if (SearchValuesPresent(LowValue, HighValue))
        {
            // icrit cannot be null here, because SearchValuesPresent has just found text in at
            // least one box.
            var icrit = NewCriteria(searchField, LowValue, HighValue, 0, cbxSortBy.Checked);
            icrit.FieldOrder = order;

            criteriaList.Add(icrit);
        }
        // this can legitimately happen in routing+arch.
        else if (cbxSortBy.Checked)
        {
            // A sort-only criterion carries no value, only the field and the direction.
            ItemDetailCriteria crit = new ItemDetailCriteria();
            crit.SortFieldOnly = true;
            crit.FieldTag = searchField;
            crit.FieldOrder = order;

            criteriaList.Add(crit);
        }
    }

    /// <summary>
    /// Each block below runs for All or for its own SearchOnField and adds nothing when its inputs
    /// are empty. The file and status filters at the top and the id block at the end are added
    /// whatever sof is. The method returns the list even when it is empty.
    /// </summary>
    List<ItemDetailCriteria> MatchesFound(SearchOnField sof)
    {
        List<ItemDetailCriteria> CriteriaList = new List<ItemDetailCriteria>();

        // Always get the fileID so they can't browse files that aren't theirs.
        int FileID = int.Parse(ddlFindFile.SelectedItem.Value);
        // -1, the All Files entry, and any other value up to zero add no file criterion. int.Parse
        // throws if the selected value is not numeric.
        if (FileID > 0)
            CriteriaList.Add(NewCriteria(EItemDetailField.FileID, FileID.ToString(), "", 0, false));

        // The status filter applies for every sof, not just All. Its integer value is sent as an
        // ItemStatus criterion with no order.
        if (rblStatus.SelectedItem.Text.ToUpper() != "ALL")
        {
            var status = (EItemStatus)rblStatus.SelectedValue.ToInteger();

            CriteriaList.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((int)status).ToString(),
                            EFieldOrder.NoOrder));
        }

        // These are reused by every block below. Each block assigns both before reading them,
        // except the user and return code blocks, which only set and use LowValue.
        string LowValue = "";
        string HighValue = "";

        // The dropdown chooses which item field the routing range applies to. Enum.Parse ignores
        // case and throws on a value that is not a member name; the same holds for the other field
        // dropdowns below.
        if (sof == SearchOnField.All || sof == SearchOnField.RoutingA)
        {
            // Get both high and low MICR routing numbers
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindRouting1.SelectedValue, true);
            LowValue = txtFindRouting1Low.Text.Trim();
            HighValue = txtFindRouting1High.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, 0, cbxFindRouting1SortBy.Checked));
        }

        if (sof == SearchOnField.All || sof == SearchOnField.RoutingB)
        {
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindRouting2.SelectedValue, true);
            LowValue = txtFindRouting2Low.Text.Trim();
            HighValue = txtFindRouting2High.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, 0, cbxFindRouting2SortBy.Checked));
        }

        // Dates are rewritten as the current culture's short date text, which drops any time part.
        // Text that does not parse becomes empty and adds no bound, and the range is compared
        // Numeric.
        if (sof == SearchOnField.All || sof == SearchOnField.Date)
        {
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindDate.SelectedValue, true);
            try
            {
                DateTime DtTest = DateTime.Parse(txtFindDateLow.Text.Trim());
                LowValue = DtTest.ToShortDateString();
            }
            catch
            {
                LowValue = "";
            }
            try
            {
                DateTime DtTest = DateTime.Parse(txtFindDateHigh.Text.Trim());
                HighValue = DtTest.ToShortDateString();
            }
            catch
            {
                HighValue = "";
            }
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, EFieldCompareMethod.Numeric, cbxFindDateSortBy.Checked));
        }
        // Account numbers: a low value alone is matched with Like, and both values form a Full
        // range. A high value alone becomes a single value with compare method value 0.
        if (sof == SearchOnField.All || sof == SearchOnField.AccountNum)
        {
            EItemDetailField efield = EItemDetailField.AccountNum;
            LowValue = txtFindAccountNumLow.Text.Trim();
            HighValue = txtFindAccountNumHigh.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
            {
                if (string.IsNullOrWhiteSpace(HighValue))
                    CriteriaList.Add(NewCriteria(efield, LowValue, EFieldCompareMethod.Like, cbxFindAccountNumSortBy.Checked));
                else
                    CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, 0, cbxFindAccountNumSortBy.Checked));
            }
        }

        if (sof == SearchOnField.All || sof == SearchOnField.CheckNum)
        {
            EItemDetailField efield = EItemDetailField.CheckNum;
            LowValue = txtFindCheckNumLow.Text.Trim();
            HighValue = txtFindCheckNumHigh.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, EFieldCompareMethod.Numeric, cbxFindCheckNumSortBy.Checked));
        }

        // Deposit account numbers use the BOFDDepAccountNum field, as a plain range or a single
        // value.
        if (sof == SearchOnField.All || sof == SearchOnField.DepositAccount)
        {
            // Add footer account number
            EItemDetailField efield = EItemDetailField.BOFDDepAccountNum;
            LowValue = txtFindDepositAccountLow.Text.Trim();
            HighValue = txtFindDepositAccountHigh.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, 0, cbxFindDepositAccountSortBy.Checked));
        }

        // Amount is the only group built through AddCriteriaOrSort, so it alone can add a
        // sort-only criterion. Any criterion it adds is ordered Descending.
        if (sof == SearchOnField.All || sof == SearchOnField.Amount)
        {
            // Get the proper search field
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindAmount.SelectedValue, true);

            AddCriteriaOrSort(ref CriteriaList, efield, txtFindAmountLow, txtFindAmountHigh, cbxFindAmountSortBy, EFieldOrder.Descending);
        }

        if (sof == SearchOnField.All || sof == SearchOnField.ItemNumber)
        {
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindItemNumber.SelectedValue, true);
            LowValue = txtFindItemNumberLow.Text.Trim();
            HighValue = txtFindItemNumberHigh.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, EFieldCompareMethod.Numeric, cbxFindItemNumberSortBy.Checked));
        }

        // FRBDIN bounds are compared numerically against FRBRoutingNum.
        if (sof == SearchOnField.All || sof == SearchOnField.FRBDIN)
        {
            EItemDetailField efield = EItemDetailField.FRBRoutingNum;
            LowValue = txtFindFRBDINLow.Text.Trim();
            HighValue = txtFindFRBDINHigh.Text.Trim();
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, EFieldCompareMethod.Numeric, cbxFRBDINSortBy.Checked));
        }

        // Uses the same date rewriting as the item date block, but against FRBBusinessDate and
        // without the Numeric compare.
        if (sof == SearchOnField.All || sof == SearchOnField.FRBDINDate)
        {
            // Add source/FRB/DIN Date - to be derived from image manifest
            EItemDetailField efield = EItemDetailField.FRBBusinessDate;
            try
            {
                DateTime DtTest = DateTime.Parse(txtFindFRBDINDateLow.Text.Trim());
                LowValue = DtTest.ToShortDateString();
            }
            catch
            {
                LowValue = "";
            }
            try
            {
                DateTime DtTest = DateTime.Parse(txtFindFRBDINDateHigh.Text.Trim());
                HighValue = DtTest.ToShortDateString();
            }
            catch
            {
                HighValue = "";
            }
            if (SearchValuesPresent(LowValue, HighValue))
                CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, 0, cbxFRBDINDateSortBy.Checked));
        }

        // The user filter needs a user type past the blank first entry. ReservedUserID is the
        // default field, and only the AuditUser value switches it, so any other type value also
        // searches on the reserved user.
        if (sof == SearchOnField.All || sof == SearchOnField.User)
        {
            if (ddlFindUserType.SelectedIndex != 0)
            {
                var userType = ddlFindUserType.SelectedValue;
                EItemDetailField efield = EItemDetailField.ReservedUserID;

                switch (userType)
                {
                    case "User":
                        break;
                    case "AuditUser":
                        efield = EItemDetailField.AuditUserID;
                        break;
                }

                if (ddlFindUser.SelectedIndex != 0)
                {
                    LowValue = ddlFindUser.SelectedValue;
                    // The value is the user id that SetupPage stored as the list item's value,
                    // matched with Full.
                    CriteriaList.Add(NewCriteria(efield, LowValue, EFieldCompareMethod.Full, cbxUserSortBy.Checked));
                }
            }
        }

        // The field is parsed from ddlFindReturnCodeType even when no code is chosen, so that
        // dropdown must always hold a valid member name.
        if (sof == SearchOnField.All || sof == SearchOnField.ReturnCode)
        {
            // Get the proper search field
            EItemDetailField efield = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindReturnCodeType.SelectedValue, true);

            if (ddlFindReturnCode.SelectedIndex > 0)
            {
                LowValue = ddlFindReturnCode.SelectedValue;
                // A single return code value is added, with compare method value 0.
                CriteriaList.Add(NewCriteria(efield, LowValue, 0, cbxReturnCodeSortBy.Checked));
            }
        }

        if (sof == SearchOnField.All || sof == SearchOnField.ReservedItems)
        {
            EItemDetailField efield = EItemDetailField.IsReserved;
            // The value sent for IsReserved is true.ToString(), which is the text True.
            if (cbxFindReservedItems.Checked)
                CriteriaList.Add(NewCriteria(efield, true.ToString(), string.Empty, 0, cbxReservedItemsSortBy.Checked));
        }

        // Maps the chosen enum type name to its item detail field by substring, and sends the
        // integer text stored by LoadDDLStatusValues as the value. A type name that matches none
        // of the listed names throws NotImplementedException out of the click handler.
        if (sof == SearchOnField.All || sof == SearchOnField.Status)
        {
            var typename = ddlFindStatusType.SelectedValue;
            var val = ddlFindStatus.SelectedValue;
            if (!string.IsNullOrWhiteSpace(typename) && !string.IsNullOrWhiteSpace(val))
            {
                EItemDetailField efield;

                if (typename.Contains("EOverdrawnStatus"))
                    efield = EItemDetailField.OverdrawnStatus;
                else if (typename.Contains("ERoutingStatus"))
                    efield = EItemDetailField.RoutingStatus;
                else if (typename.Contains("ELetterType"))
                    efield = EItemDetailField.LetterType;
                else if (typename.Contains("ELetterStatus"))
                    efield = EItemDetailField.LetterStatus;
                else if (typename.Contains("ERoutingRule"))
                    efield = EItemDetailField.RoutingRule;
                else if (typename.Contains("EItemStatus"))
                    efield = EItemDetailField.ItemStatus;
                else if (typename.Contains("EMatchType"))
                    efield = EItemDetailField.MatchType;
                else if (typename.Contains("ECloseStatus"))
                    efield = EItemDetailField.CloseStatus;
                else
                    throw new NotImplementedException("Unknown status type: " + typename);

                CriteriaList.Add(NewCriteria(efield, val, string.Empty, 0, cbxStatusSortBy.Checked));
            }
        }

        // The id block is not gated by sof. An id type plus id text is added to every search,
        // whichever button was pressed, and an unknown id type throws.
        if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue))
        {
            if (!string.IsNullOrWhiteSpace(txtFindIdLow.Text) || !string.IsNullOrWhiteSpace(txtFindIdHigh.Text))
            {
                EItemDetailField efield;

                if (ddlFindIdType.SelectedValue == "FileID")
                {
                    efield = EItemDetailField.FileID;
                }
                else if (ddlFindIdType.SelectedValue == "FileReference")
                {
                    efield = EItemDetailField.FileRef;
                }
                else if (ddlFindIdType.SelectedValue == "ItemID")
                {
                    efield = EItemDetailField.ItemID;
                }
                else if (ddlFindIdType.SelectedValue == "ReturnItemID")
                {
                    efield = EItemDetailField.ReturnItemID;
                }
                else
                    throw new InvalidOperationException("Invalid n type specified: " + ddlFindIdType.SelectedValue);

                // Ids form a Full range, or a single Full value when only one box is filled.
                LowValue = txtFindIdLow.Text.Trim();
                HighValue = txtFindIdHigh.Text.Trim();
                if (SearchValuesPresent(LowValue, HighValue))
                    CriteriaList.Add(NewCriteria(efield, LowValue, HighValue, EFieldCompareMethod.Full, cbxIdSortBy.Checked));
            }
        }

        return CriteriaList;
    }

    /// <summary>
    /// True when either value has text. Callers pass trimmed text, so spaces alone do not count.
    /// </summary>
    bool SearchValuesPresent(string s1, string s2)
    {
        return (s1.Length + s2.Length) > 0;
    }

    /// <summary>
    /// Both values present gives a range compared Numeric when Numeric is asked for and Full
    /// otherwise, so Like or 0 never reach a range. One value present gives a single-value
    /// criterion with compareMethod as passed. Both empty returns null, which is why callers test
    /// SearchValuesPresent first. SortBy only ever sets Ascending.
    /// </summary>
    private ItemDetailCriteria NewCriteria(EItemDetailField searchField, string lowValue, string highValue
        , EFieldCompareMethod compareMethod, bool SortBy)
    {
        string SearchValue = "";
        ItemDetailCriteria crit = null;

        if (lowValue.Length > 0 && highValue.Length > 0)
        {
            crit = new ItemDetailCriteria(searchField, lowValue, highValue
                , (compareMethod == EFieldCompareMethod.Numeric
                    ? EFieldCompareMethod.Numeric : EFieldCompareMethod.Full)
                , EFieldOrder.NoOrder);
        }
        else
        {
            // One of the two values is empty here, so this is just whichever one was given. For
            // example, low empty and high 500 gives the single value 500.
            SearchValue = string.Format("{0}{1}", lowValue, highValue);
            if (SearchValue.Length > 0)
                crit = new ItemDetailCriteria(searchField, SearchValue, compareMethod, EFieldOrder.NoOrder);
        }

        if (crit != null)
        {
            if (SortBy)
                crit.FieldOrder = EFieldOrder.Ascending;
        }

        return crit;
    }

    /// <summary>
    /// Always builds a criterion for value, even an empty one, so callers check their input before
    /// calling. SortBy sets Ascending.
    /// </summary>
    private ItemDetailCriteria NewCriteria(EItemDetailField searchField, string value, EFieldCompareMethod compareMethod, bool SortBy)
    {
        string SearchValue = "";
        ItemDetailCriteria crit = null;

        SearchValue = value;
        crit = new ItemDetailCriteria(searchField, SearchValue, compareMethod, EFieldOrder.NoOrder);

        if (crit != null)
        {
            if (SortBy)
                crit.FieldOrder = EFieldOrder.Ascending;
        }

        return crit;
    }

    /// <summary>
    /// A null list leaves the search panel showing, while an empty list still switches to the
    /// matches panel.
    /// </summary>
    void ShowMatches(List<ItemDetailCriteria> criteriaList)
    {
        if (criteriaList == null)
            return;

        pnlSearch.Visible = false;
        pnlMatches.Visible = true;

        // Since status can now be cleared in sortfield only searches, it's better this way.  Statuses
        // are always sortfield queries.
        var rblstat = (BrowseEventArgs.BrowseStatus)rblStatus.SelectedValue.ToInteger();

        // The file scope passed to the browse control and the summary comes from ddlLimitSearch,
        // not from ddlFindFile, whose choice is already in the criteria list. int.Parse throws if
        // that value is not numeric.
        int FileID = int.Parse(ddlLimitSearch.SelectedValue);

        ucBrowseItems1.DisplayItems(criteriaList, FileID);

        criteriaSummary.ShowSummary(criteriaList, FileID, rblstat);

        // Under one setting the Accept button is hidden and the back button is relabelled. Under
        // the other, Accept is enabled only when Globals.IsEditUser returns true.
        if (!X9Settings.X9Returns_InForwards_OutReturns)
        {
            btnAccept.Visible = false;
            ButtonBackToList.Text = "Return to List";
        }
        else
            btnAccept.Enabled = Globals.IsEditUser();
    }

    /// <summary>
    /// Resets the inputs to blank or to their first entry; the file list goes to its last item, the
    /// All Files entry appended by LoadDDLFindFile. Sort check boxes and the routing, date, amount
    /// and item number field dropdowns are left as they are. LoadDDLStatusValues runs last because
    /// the status type has just been reset, which leaves only the blank status value.
    /// </summary>
    void SearchClearFields()
    {
        ddlFindFile.SelectedIndex = ddlFindFile.Items.Count - 1;

        // Selects All in the status list by its value. The SelectedValue setter throws if no item
        // has that value.
        rblStatus.SelectedValue = ((int)BrowseEventArgs.BrowseStatus.All).ToString();

        txtFindRouting1Low.Text = string.Empty;
        txtFindRouting1High.Text = string.Empty;
        txtFindRouting2Low.Text = string.Empty;
        txtFindRouting2High.Text = string.Empty;
        txtFindDateLow.Text = string.Empty;
        txtFindDateHigh.Text = string.Empty;
        txtFindDepositAccountLow.Text = string.Empty;
        txtFindDepositAccountHigh.Text = string.Empty;
        txtFindAccountNumLow.Text = string.Empty;
        txtFindAccountNumHigh.Text = string.Empty;
        txtFindCheckNumLow.Text = string.Empty;
        txtFindCheckNumHigh.Text = string.Empty;
        txtFindAmountLow.Text = string.Empty;
        txtFindAmountHigh.Text = string.Empty;
        txtFindItemNumberLow.Text = string.Empty;
        txtFindItemNumberHigh.Text = string.Empty;
        txtFindFRBDINLow.Text = string.Empty;
        txtFindFRBDINHigh.Text = string.Empty;
        txtFindFRBDINDateLow.Text = string.Empty;
        txtFindFRBDINDateHigh.Text = string.Empty;

        cbxFindReservedItems.Checked = false;
        ddlFindUserType.SelectedIndex = 0;
        ddlFindUser.SelectedIndex = 0;

        ddlFindStatusType.SelectedIndex = 0;

        ddlFindIdType.SelectedIndex = 0;

        ddlFindReturnCodeType.SelectedIndex = 0;
        ddlFindReturnCode.SelectedIndex = 0;

        txtFindIdLow.Text = string.Empty;
        txtFindIdHigh.Text = string.Empty;

        LoadDDLStatusValues();
    }

    // Event handler for incoming messages from the ucBrowseItems control
    protected void BrowseActionHandler(Object sender, BrowseEventArgs BEA)
    {
        // Showing an item (ShowDetail, or ItemSelectedAction, which ucBrowseItems sends for a
        // selected row) is the only action handled. Other browse actions are ignored here.
        BrowseEventArgs.BrowseAction ReceivedAction = BEA.Action;

        switch (ReceivedAction)
        {
            case BrowseEventArgs.BrowseAction.ShowDetail:
            case BrowseEventArgs.BrowseAction.ItemSelectedAction:
                // Passes the item id together with its return and credit item ids to the detail
                // view.
                ShowData(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID);
                break;
        }
    }
    #endregion

    /// <summary>
    /// Hides the matches and shows the detail panel. Under the routing setting, the business queue
    /// control displays the item and the back button is hidden. Otherwise the item detail control
    /// displays it and the back button is shown. The previous and next buttons are hidden in both
    /// cases.
    /// </summary>
    void ShowData(long ID, long ReturnItemID, long CreditItemID)
    {
        pnlMatches.Visible = false;
        pnlSelectedItem.Visible = true;

        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            ButtonBackToList.Visible = false;
            btnPrev.Visible = false;
            btnNext.Visible = false;

            itemDetailControl.Visible = false;
            businessQueueItemControl.Visible = true;

            businessQueueItemControl.DisplayItem(ID, ReturnItemID, CreditItemID);
        }
        else
        {
            ButtonBackToList.Visible = true;
            btnPrev.Visible = false;
            btnNext.Visible = false;

            itemDetailControl.Visible = true;
            businessQueueItemControl.Visible = false;

            itemDetailControl.DisplayItem(new MelsaRia.X9SQL.ItemIdentifier(ID, ReturnItemID, CreditItemID));
        }
    }

    protected void ButtonBackToList_Click(Object sender, EventArgs e)
    {
        NavBackFromDetail();
    }

    /// <summary>
    /// Returns from the detail view to the list and asks the browse control to refresh, so changes
    /// made in the detail view show in the list.
    /// </summary>
    void NavBackFromDetail()
    {
        pnlSelectedItem.Visible = false;
        pnlMatches.Visible = true;
        ucBrowseItems1.RefreshData();
    }

    /// <summary>
    /// Changes are accepted before going back, so the refreshed list already includes them.
    /// </summary>
    protected void btnAccept_Click(object sender, EventArgs e)
    {
        itemDetailControl.AcceptChanges();
        NavBackFromDetail();
    }
    /// <summary>
    /// Follows the same validate-then-search pattern as the other find buttons, limited to the user
    /// type and user dropdowns.
    /// </summary>
    protected void btnFindUser_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.User))
            return;

        ShowMatches(MatchesFound(SearchOnField.User));
    }
    protected void btnFindReservedItems_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.ReservedItems))
            return;

        ShowMatches(MatchesFound(SearchOnField.ReservedItems));
    }

    protected void btnFindReturnCode_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.ReturnCode))
            return;

        ShowMatches(MatchesFound(SearchOnField.ReturnCode));
    }
}
