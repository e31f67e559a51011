/*
 * Runs an item research page. Users fill range boxes and dropdowns, and each search button checks
 * the inputs, turns them into a list of ItemDetailCriteriaP filters and hands that list to a
 * browse control. Three panels act as views (the search form, the matches and the selected item),
 * and handlers flip their Visible flags to move between them. A search click first calls
 * AllSearchFieldsValid, which counts the filled fields for the chosen SearchOnField and
 * format-checks the range boxes; then MatchesFound builds the criteria and ShowMatches displays
 * them with a record limit and a status. Choosing a row in the browse control raises an event that
 * BrowseActionHandler turns into the detail view, and the back and accept buttons return to a
 * refreshed list. The validators share the ErrorMessage field, which each one resets and fills for
 * the caller to post right after.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class AMP_X9FindDocument : AuthorizedPageBase
{
    /// <summary>
    /// Cached typed master page. Page_Load sets it, and PostMessage sets it lazily. The validation
    /// and file-loading code use it directly to post messages, so those paths depend on Page_Load
    /// having run first.
    /// </summary>
    X9MasterPage myMP;
    /// <summary>
    /// Protected control fields are matched by ID to server controls in the page markup. pnlSearch,
    /// pnlMatches and pnlSelectedItem are the three views; the handlers show one and hide the
    /// others.
    /// </summary>
    protected Panel pnlSearch;
    protected DropDownList ddlFindFile;
    protected DropDownList ddlLimitSearch;
    protected System.Web.UI.HtmlControls.HtmlTableRow statusFilter;
    protected RadioButtonList rblStatus;
    protected Button btnFindRouting1;
    protected DropDownList ddlFindRouting1;
    protected TextBox txtFindRouting1Low;
    protected CompareValidator cmpFindRouting1Low;
    protected TextBox txtFindRouting1High;
    protected CompareValidator cmpFindRouting1High;
    protected CheckBox cbxFindRouting1SortBy;
    protected Button btnFindRouting2;
    protected DropDownList ddlFindRouting2;
    protected TextBox txtFindRouting2Low;
    protected CompareValidator cmpFindRouting2Low;
    protected TextBox txtFindRouting2High;
    protected CompareValidator cmpFindRouting2High;
    protected CheckBox cbxFindRouting2SortBy;
    protected Button btnFindDate;
    protected DropDownList ddlFindDate;
    protected TextBox txtFindDateLow;
    protected CompareValidator cmpFindDateLow;
    protected TextBox txtFindDateHigh;
    protected CompareValidator cmpFindDateHigh;
    protected CheckBox cbxFindDateSortBy;
    protected Button btnFindAccountNum;
    protected TextBox txtFindAccountNumLow;
    protected CompareValidator cmpFindAccountNumLow;
    protected TextBox txtFindAccountNumHigh;
    protected CompareValidator cmpFindAccountNumHigh;
    protected CheckBox cbxFindAccountNumSortBy;
    protected Button btnFindCheckNum;
    protected TextBox txtFindCheckNumLow;
    protected CompareValidator cmpFindCheckNumLow;
    protected TextBox txtFindCheckNumHigh;
    protected CompareValidator cmpFindCheckNumHigh;
    protected CheckBox cbxFindCheckNumSortBy;
    protected Button btnFindDepositAccount;
    protected TextBox txtFindDepositAccountLow;
    protected CompareValidator cmpFindDepositAccountLow;
    protected TextBox txtFindDepositAccountHigh;
    protected CompareValidator cmpFindDepositAccountHigh;
    protected CheckBox cbxFindDepositAccountSortBy;
    protected Button btnFindAmount;
    protected DropDownList ddlFindAmount;
    protected TextBox txtFindAmountLow;
    protected CompareValidator cmpFindAmountLow;
    protected TextBox txtFindAmountHigh;
    protected CompareValidator cmpFindAmountHigh;
    protected CheckBox cbxFindAmountSortBy;
    protected Button btnFindItemNumber;
    protected DropDownList ddlFindItemNumber;
    protected TextBox txtFindItemNumberLow;
    protected CompareValidator cmpFindItemNumberLow;
    protected TextBox txtFindItemNumberHigh;
    protected CompareValidator cmpFindItemNumberHigh;
    protected CheckBox cbxFindItemNumberSortBy;
    protected Button btnFindFRBDIN;
    protected TextBox txtFindFRBDINLow;
    protected CompareValidator cmpFindFRBDINLow;
    protected TextBox txtFindFRBDINHigh;
    protected CompareValidator cmpFindFRBDINHigh;
    protected CheckBox cbxFRBDINSortBy;
    protected Button btnFindFRBDINDate;
    protected TextBox txtFindFRBDINDateLow;
    protected CompareValidator cmpFindFRBDINDateLow;
    protected TextBox txtFindFRBDINDateHigh;
    protected CompareValidator cmpFindFRBDINDateHigh;
    protected CompareValidator cmpFindFRBDINDate;
    protected CheckBox cbxFRBDINDateSortBy;
    protected Button btnFindUser;
    protected DropDownList ddlFindUserType; 
    protected DropDownList ddlFindUser;
    protected CheckBox cbxUserSortBy;
    protected Button btnFindReservedItems;
    protected CheckBox cbxFindReservedItems;
    protected CheckBox cbxReservedItemsSortBy;
    protected System.Web.UI.HtmlControls.HtmlTableRow rowByStatus;
    protected Button btnFindStatus;
    protected DropDownList ddlFindStatusType; 
    protected DropDownList ddlFindStatus;
    protected CheckBox cbxStatusSortBy;
    protected System.Web.UI.HtmlControls.HtmlTableRow rowFindById;
    protected Button btnFindId;
    protected DropDownList ddlFindIdType;
    protected TextBox txtFindIdLow;
    protected CompareValidator cmpFindIdLow;
    protected TextBox txtFindIdHigh;
    protected CompareValidator cmpFindIdHigh;
    protected CheckBox cbxIdSortBy;
    protected System.Web.UI.HtmlControls.HtmlTableRow rowByDepositAccountNumber;
    protected Button btnSearch;
    protected Button btnClearSearch;
    protected Panel pnlMatches;
    protected Button btnSearchMatchesBack;
    protected ucCriteriaSummary criteriaSummary;
    protected ucBrowseItems ucBrowseItems1;
    protected Panel pnlSelectedItem;
    protected Button ButtonBackToList; 
    protected Button btnAccept;
    protected Button btnPrev;
    protected Button btnNext;
    protected Button btnPrint;
    protected ucItemDetail itemDetailControl;

    /// <summary>
    /// Hides the base Master with a typed version. The cast throws InvalidCastException if the page
    /// is given a master of another type, and Page_Load would wrap that in its own exception.
    /// </summary>
    public new X9MasterPage Master
    {
        get { return (X9MasterPage)base.Master; }
    }

    /// <summary>
    /// Shared result slot for the AppearsValid helpers. Each helper clears it on entry and sets
    /// text only on failure, so a caller must read it right after the call that failed, before the
    /// next helper overwrites it.
    /// </summary>
    string ErrorMessage = "";
    
    /// <summary>
    /// Kept in ViewState so the value survives postbacks of this page. An unset key reads as an
    /// empty string rather than null.
    /// </summary>
    private string WorkingDirectoryName
    {
        get {
            if (ViewState["WorkingDirectoryName"] == null)
            {
                return "";
            }
            else
            {
                return (string)ViewState["WorkingDirectoryName"];
            }
        }
        set { ViewState["WorkingDirectoryName"] = value; }
    }

    private string WorkingFileName
    {
        get {
            if (ViewState["WorkingFileName"] == null)
            {
                return "";
            }
            else
            {
                return (string)ViewState["WorkingFileName"];
            }
        }
        set { ViewState["WorkingFileName"] = value; }
    }

    private string ExportFileName
    {
        get {
            if (ViewState["ExportFileName"] == null)
            {
                return "";
            }
            else
            {
                return (string)ViewState["ExportFileName"];
            }
        }
        set { ViewState["ExportFileName"] = value; }
    }

    /// <summary>
    /// Same ViewState pattern as the string properties above, except that an unset key reads as
    /// false.
    /// </summary>
    private bool ExportIsSetup
    {
        get {
            if (ViewState["ExportIsSetup"] == null)
            {
                return false;
            }
            else
            {
                return (bool)ViewState["ExportIsSetup"];
            }
        }
        set { ViewState["ExportIsSetup"] = value; }
    }

    #region Page setup and messages

    /// <summary>
    /// Sets the master page title and name on every request and builds the form only on the first
    /// request. It re-attaches the browse control's events each time, because event subscriptions
    /// are not kept between requests.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = Master;
            if (myMP != null) {
                myMP.PageTitle = "Item Research";
                myMP.PageName = "X9FindDocument";
            }

            // On postback the controls restore their items and selections from view state. Filling
            // them again here would duplicate list entries and reset the user's choices.
            if (!Page.IsPostBack)
            {
                SetupPage();
            }

            // Without these subscriptions, row selections and error reports from the browse
            // control would reach no handler on the postback that raised them.
            this.ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(this.BrowseActionHandler);
            ucBrowseItems1.ControlErrorHandler += ControlErrorHandler;
        }
        catch (Exception ex)
        {
            // Any failure during load is rethrown with context, and the original exception is kept
            // as InnerException.
            throw new Exception("Error loading page for finding items", ex);
        }

    }

    protected void OnControlErrorHandler(Object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    /// <summary>
    /// Forwards an error reported by ucBrowseItems1 to the master page's message area.
    /// </summary>
    protected void ControlErrorHandler(Object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    /// <summary>
    /// Fetches the master lazily in case this runs before Page_Load has set myMP. When there is no
    /// master page, the message is dropped without any error.
    /// </summary>
    protected void PostMessage(string Msg)
    {
        if (myMP == null) { myMP = Master; }
        if (myMP != null)
        {
            myMP.PostMessage(Msg);
        }
    }
    #endregion

    #region Search buttons

    /// <summary>
    /// Every search button follows the same two steps. It validates for its own SearchOnField, and
    /// only when that passes does it build criteria and switch to the matches view. The All search
    /// combines every filled field into one criteria list.
    /// </summary>
    protected void btnSearch_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.All))
        {
            ShowMatches(MatchesFound(SearchOnField.All));
        }
    }
    protected void btnFindRouting1_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.RoutingA))
        {
            ShowMatches(MatchesFound(SearchOnField.RoutingA));
        }
    }
    protected void btnFindRouting2_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.RoutingB))
        {
            ShowMatches(MatchesFound(SearchOnField.RoutingB));
        }
    }
    protected void btnFindDate_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Date))
        {
            ShowMatches(MatchesFound(SearchOnField.Date));
        }
    }
    protected void btnFindAccount_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Account))
        {
            ShowMatches(MatchesFound(SearchOnField.Account));
        }
    }
    protected void btnFindAccountNum_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.AccountNum))
        {
            ShowMatches(MatchesFound(SearchOnField.AccountNum));
        }
    }
    protected void btnFindCheckNum_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.CheckNum))
        {
            ShowMatches(MatchesFound(SearchOnField.CheckNum));
        }
    }
    protected void btnFindDepositAccount_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.DepositAccount))
        {
            ShowMatches(MatchesFound(SearchOnField.DepositAccount));
        }
    }
    protected void btnFindCheck_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Check))
        {
            ShowMatches(MatchesFound(SearchOnField.Check));
        }
    }
    protected void btnFindAmount_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Amount))
        {
            ShowMatches(MatchesFound(SearchOnField.Amount));
        }
    }
    protected void btnFindItemNumber_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.ItemNumber))
        {
            ShowMatches(MatchesFound(SearchOnField.ItemNumber));
        }
    }
    protected void btnFindFRBDIN_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.FRBDIN))
        {
            ShowMatches(MatchesFound(SearchOnField.FRBDIN));
        }
    }
    protected void btnFindFRBDINDate_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.FRBDINDate))
        {
            this.ShowMatches(MatchesFound(SearchOnField.FRBDINDate));
        }
    }

    protected void btnClearSearch_Click(object sender, EventArgs e)
    {
        SearchClearFields();
    }

    /// <summary>
    /// Returns to the search form without clearing it, so the user can adjust the last criteria and
    /// search again.
    /// </summary>
    protected void btnSearchMatchesBack_Click(object sender, EventArgs e)
    {
        pnlMatches.Visible = false;
        pnlSearch.Visible = true;
    }

    protected void btnFindStatus_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Status))
        {
            ShowMatches(MatchesFound(SearchOnField.Status));
        }
    }

    protected void btnFindId_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.Id))
        {
            ShowMatches(MatchesFound(SearchOnField.Id));
        }
    }

    /// <summary>
    /// Reloads the status value list after the status type changes. MatchesFound reads both
    /// dropdowns together.
    /// </summary>
    protected void ddlFindStatusType_OnSelectedIndexChanged(object sender, EventArgs e)
    {
        LoadDDLStatusValues();
    }

#endregion

    #region Private data loading Methods

    /// <summary>
    /// Runs only on the first request. It shows just the search panel, fills the file, status,
    /// status type and status value lists, adds the users, and sets the visibility of rows from the
    /// current settings. The status types are loaded before LoadDDLStatusValues is called.
    /// </summary>
    void SetupPage()
    {
        pnlSearch.Visible = true;
        pnlMatches.Visible = false;
        pnlSelectedItem.Visible = false;

        LoadDDLFindFile();
        LoadDDLStatus();
        LoadDDLStatusTypes();
        LoadDDLStatusValues();

        // When returns are disabled, the statusFilter row is passed to Globals.HideControl.
        // rblStatus keeps its default selection either way, and validation and MatchesFound still
        // read that selection.
        if (!GaltaVia.Globals.EnableReturns())
        {
            Globals.HideControl(pnlSearch, "statusFilter");
        };

        X9User u = new X9User(Globals.ConnectionString);
        var Users = u.GetUsers;
        // The empty first entry makes index 0 mean no user, and both AllSearchFieldsValid and
        // MatchesFound treat SelectedIndex 0 as no selection. Each other entry carries the user ID
        // as its value.
        ddlFindUser.Items.Add(new ListItem(string.Empty, string.Empty));
        foreach (var U in Users)
        {
            ddlFindUser.Items.Add(new ListItem(U.UserName, U.UserID.ToString()));
        }

        // Both rows follow ReturnDepositMode: they are shown when it is true and hidden otherwise.
        this.rowByStatus.Visible = MelsaRia.X9SQL.X9Settings.ReturnDepositMode;
        this.rowByDepositAccountNumber.Visible = MelsaRia.X9SQL.X9Settings.ReturnDepositMode;
    }

    /// <summary>
    /// Binds the file list with FileID as the value and Filename as the text, then appends an [All
    /// Files] entry with value -1 and selects it. MatchesFound adds a FileID filter only for a
    /// value above zero, so -1 means no file filter.
    /// </summary>
    void LoadDDLFindFile()
    {
        var X9Q = Globals.NewX9Query();
        var QryOpt = new QueryOptions();
        var FileList = new List<FileDetail>();

        // A failure to load files is logged and posted but not rethrown. The page still gets the
        // [All Files] entry below and can search without a file filter.
        try
        {
            FileList = X9Q.GetFiles(QryOpt);
            ddlFindFile.DataSource = FileList;
            ddlFindFile.DataValueField = "FileID";
            ddlFindFile.DataTextField = "Filename";
            ddlFindFile.DataBind();
        }
        catch (Exception ex)
        {
            DBLogger el = new DBLogger("Find Documents", Globals.CurrentUser.UserID);
            el.LogErrorMessage(ex, "Error loading file lists.");
            myMP.PostMessage(ex.Message);
        }

        // Added after DataBind, so it is always the last item. SearchClearFields relies on that
        // when it selects Items.Count - 1 to reset the file choice.
        ddlFindFile.Items.Add(new ListItem("[All Files]", "-1"));
        ddlFindFile.SelectedValue = "-1";
    }

    /// <summary>
    /// Fills the radio list from the BrowseStatus enum in Enum.GetValues order, using each member's
    /// name as the value. ShowMatches casts SelectedIndex straight back to BrowseStatus, so a list
    /// position stands for the enum member in that same order.
    /// </summary>
    void LoadDDLStatus()
    {
        rblStatus.Items.Clear();
        foreach (GaltaVia.BrowseEventArgs.BrowseStatus s in Enum.GetValues(typeof(GaltaVia.BrowseEventArgs.BrowseStatus)))
        {
            rblStatus.Items.Add(new ListItem(GaltaVia.BrowseEventArgs.StatusFilterText(s), s.ToString()));
        }
        // The default is the last enum member, and SearchClearFields resets to the same last
        // index. Validation and MatchesFound treat the choice as a filter only when its
        // upper-cased text is not ALL.
        rblStatus.SelectedIndex = rblStatus.Items.Count - 1;
    }

    /// <summary>
    /// Each item's value is the full type name of a status enum, and MatchesFound matches that name
    /// by substring to pick the criteria field. The empty first item means no status type. Items
    /// are appended without clearing the list, and SetupPage calls this only on the first request.
    /// </summary>
    void LoadDDLStatusTypes()
    {
        ddlFindStatusType.Items.Add(new ListItem(string.Empty, string.Empty));
        ddlFindStatusType.Items.Add(new ListItem("Close Status", typeof(ECloseStatus).ToString()));
        // In ReturnDepositMode the Item Status entry is left out and a Sub Queue entry is added at
        // the end instead. Sub Queue carries the EItemStatus type name, so MatchesFound maps it to
        // the ItemStatus field.
        if (!X9Settings.ReturnDepositMode)
        {
            ddlFindStatusType.Items.Add(new ListItem("Item Status", typeof(EItemStatus).ToString()));
        }
        ddlFindStatusType.Items.Add(new ListItem("Letter Type", typeof(ELetterType).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Letter Status", typeof(ELetterStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Overdrawn Status", typeof(EOverdrawnStatus).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Rule", typeof(ERoutingRule).ToString()));
        ddlFindStatusType.Items.Add(new ListItem("Routing Status", typeof(ERoutingStatus).ToString()));
        if (X9Settings.ReturnDepositMode)
        {
            ddlFindStatusType.Items.Add(new ListItem("Sub Queue", typeof(EItemStatus).ToString()));
        }
    }

    #endregion

    #region Validate the user search criteria

    /// <summary>
    /// Returns true only when at least one field relevant to sof is filled and every format-checked
    /// box holds a usable value. The count depends on sof, but the format checks below run on the
    /// same boxes for every search. A bad value in any checked box therefore blocks every search
    /// button.
    /// </summary>
    bool AllSearchFieldsValid(SearchOnField sof)
    {
        bool AllValid = false;
        int SearchFieldCount = 0;

        switch (sof)
        {
            // For All, each filled box counts once. The status radio counts when it is not ALL,
            // and the user counts only when both a type and a user are chosen. Example: a search
            // with only 12.50 in the amount low box gives a count of 1.
            case SearchOnField.All:

                if (txtFindRouting1Low.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindRouting1High.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindRouting2Low.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindRouting2High.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDateLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDateHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDepositAccountLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDepositAccountHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAccountNumLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAccountNumHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindCheckNumLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindCheckNumHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAmountLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAmountHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindItemNumberLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindItemNumberHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINDateLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (rblStatus.SelectedItem.Text.ToUpper() != "ALL") { SearchFieldCount += 1; };
                if ((ddlFindUserType.SelectedIndex != 0) && (ddlFindUser.SelectedIndex != 0)) { SearchFieldCount += 1; };
                if (cbxFindReservedItems.Checked) { SearchFieldCount += 1; };
                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue)) { SearchFieldCount += 1; };
                // Each Id box counts separately, and only when an Id type is chosen, so a filled
                // low and high Id range counts 2.
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text)) { SearchFieldCount += 1; };
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text)) { SearchFieldCount += 1; };
                break;
            case SearchOnField.RoutingA:
                if (txtFindRouting1Low.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindRouting1High.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.RoutingB:
                if (txtFindRouting2Low.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindRouting2High.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.Date:
                if (txtFindDateLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDateHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.DepositAccount:
                if (txtFindDepositAccountLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindDepositAccountHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.AccountNum:
                if (txtFindAccountNumLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAccountNumHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.CheckNum:
                if (txtFindCheckNumLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindCheckNumHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.Amount:
                if (txtFindAmountLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindAmountHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.ItemNumber:
                if (txtFindItemNumberLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindItemNumberHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.FRBDIN:
                if (txtFindFRBDINLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            case SearchOnField.FRBDINDate:
                if (txtFindFRBDINDateLow.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                if (txtFindFRBDINDateHigh.Text.Trim().Length > 0) { SearchFieldCount += 1; };
                break;
            // The user field needs both dropdowns past their empty first entry; a chosen type
            // alone counts as nothing.
            case SearchOnField.User:
                if ((ddlFindUserType.SelectedIndex != 0) && (ddlFindUser.SelectedIndex != 0)) { SearchFieldCount += 1; };
                break;
            case SearchOnField.ReservedItems:
                if (cbxFindReservedItems.Checked) { SearchFieldCount += 1; };
                break;
            case SearchOnField.Status:
                if (!string.IsNullOrWhiteSpace(ddlFindStatus.SelectedValue)) { SearchFieldCount += 1; };
                break;
            case SearchOnField.Id:
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdLow.Text)) { SearchFieldCount += 1; };
                if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(txtFindIdHigh.Text)) { SearchFieldCount += 1; };
                break;
            default:
                break;
        }

        // An empty search is rejected before any format check, so only this one message is posted.
        if (SearchFieldCount == 0)
        {
            myMP.PostMessage("At least one search field is required");
            return false;
        }


        // Each check posts its own message and clears AllValid without returning, so the user sees
        // every bad field at once. Empty boxes pass because each check is called with Required
        // false. The account, check, deposit account, item number and Id boxes get no format check
        // here.
        AllValid = true;
        if (!RoutingNumberAppearsValid(txtFindRouting1Low.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting1High.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting2Low.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!RoutingNumberAppearsValid(txtFindRouting2High.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        // Example: Find Amount with 12.50 in the amount low box and xyz in the date low box counts
        // one field, then fails here and posts [xyz] is not a valid date.
        if (!DateAppearsValid(txtFindDateLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!DateAppearsValid(txtFindDateHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!AmountAppearsValid(txtFindAmountLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!AmountAppearsValid(txtFindAmountHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        // The FRBDIN boxes are checked as sequence numbers, so any non-empty text in them must
        // parse as a decimal.
        if (!SequenceNumberAppearsValid(txtFindFRBDINLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!SequenceNumberAppearsValid(txtFindFRBDINHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!DateAppearsValid(txtFindFRBDINDateLow.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        if (!DateAppearsValid(txtFindFRBDINDateHigh.Text.Trim(), false))
        {
            myMP.PostMessage(ErrorMessage);
            AllValid = false;
        }

        return AllValid;
    }

    /// <summary>
    /// Checks presence only when Required is true. Any non-empty text passes, and so does empty
    /// text when the field is not required.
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
    /// Empty text that is not required reaches decimal.Parse, which throws, and the catch then
    /// returns true; any other parse failure sets the message. decimal.Parse follows the current
    /// culture, so 1,250.75 passes under a culture that uses comma as the thousands separator.
    /// </summary>
    bool AmountAppearsValid(string Amount, bool Required)
    {
        ErrorMessage = "";
        if (Required && Amount.Length == 0)
        {
            ErrorMessage = "Amount field cannot be blank";
            return false;
        }
        try
        {
            decimal d = decimal.Parse(Amount);
        }
        catch
        {
            if (!Required && Amount.Length == 0)
            {
                return true;
            }
            ErrorMessage = string.Format("[{0}] is not a valid decimal number", Amount);
            return false;
        }

        return true;
    }

    /// <summary>
    /// Unlike the numeric checks, this one tests for empty text first and uses DateTime.TryParse,
    /// so no exception is thrown. Parsing follows the current culture.
    /// </summary>
    bool DateAppearsValid(string DateString, bool Required)
    {
        ErrorMessage = "";
        if (DateString.Length == 0)
        {
            if (!Required)
            {
                return true;
            }
            ErrorMessage = "Date field cannot be blank";
            return false;
        }

        DateTime d;
        if (!DateTime.TryParse(DateString, out d))
        {
            ErrorMessage = string.Format("[{0}] is not a valid date", DateString);
            return false;
        }

        return true;
    }

    /// <summary>
    /// Same shape as AmountAppearsValid. When the field is not required, empty text fails
    /// decimal.Parse and is accepted in the catch. Other non-numeric text, such as 12A, fails with
    /// the must-be-numeric message. Because the parse is decimal, a number too long for an int
    /// still passes.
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
        try
        {
            decimal a = decimal.Parse(SequenceNumber);
        }
        catch
        {
            if (!Required && SequenceNumber.Length == 0)
            {
                return true;
            }
            ErrorMessage = string.Format("[{0}] is not a valid sequence number - it must be numeric", SequenceNumber);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Checks only that the text parses as a decimal. Leading zeros are kept by the caller and
    /// accepted here, so 011000015 passes.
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
        try
        {
            decimal a = decimal.Parse(RoutingNumber);
        }
        catch
        {
            if (!Required && RoutingNumber.Length == 0)
            {
                return true;
            }
            ErrorMessage = string.Format("[{0}] is not a valid Routing number - it must be numeric", RoutingNumber);
            return false;
        }
        return true;
    }

    #endregion

    #region User Control logic

    /// <summary>
    /// Builds the criteria list for sof. The file and status radio filters apply to every search.
    /// Each field block below runs when sof is All or that field's own value, and adds a criterion
    /// only when at least one of its boxes has text. The Id block at the end is checked for every
    /// sof.
    /// </summary>
    List<ItemDetailCriteriaP> MatchesFound(SearchOnField sof)
    {
        List<ItemDetailCriteriaP> criteriaList = new List<ItemDetailCriteriaP>();
        // the set SearchOn is either a indiviual search field or the 'ALL' field
        // if 'ALL' then we need to assume the set of the search fields should be inspected and created into the criteriaList
        // if not 'ALL' then we need to set up the matching criteriaList for the specific field that was put into play. 

        int theFileID = int.Parse(ddlFindFile.SelectedItem.Value.ToString());
        // The [All Files] entry has value -1, so only a real file ID adds a FileID equality
        // filter. The int.Parse above throws if the selected value is not an integer.
        if (theFileID > 0)
        {
            criteriaList.Add(NewCriteria(EItemDetailField.FileID, theFileID.ToString(), "", EFieldCompareMethod.Equal, false));
        }

        // When the radio is not ALL, its SelectedIndex is cast to EItemStatus and sent as that
        // integer. The radio position therefore becomes the EItemStatus value, and this criterion
        // has no sort order.
        if (rblStatus.SelectedItem.Text.ToUpper() != "ALL")
        {
            EItemStatus eItemStatus = (EItemStatus)rblStatus.SelectedIndex;
            criteriaList.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, ((int)eItemStatus).ToString(), EFieldOrder.NotUsed));
        }

        string valueLow;
        string valueHigh;
        EItemDetailField fld;
        
        // Reset once here. Each block below overwrites both values before use, except the user
        // block, which sets only valueLow.
        valueLow = "";
        valueHigh = "";

        if ((sof == SearchOnField.All) || (sof == SearchOnField.RoutingA))
        {
            // The dropdown value names the EItemDetailField to search and is parsed ignoring case;
            // Enum.Parse throws if it names no member. Both boxes go to NewCriteria, which makes a
            // Between range when both are filled and an Equal match when only one is.
            fld = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindRouting1.SelectedValue, true);
            valueLow = txtFindRouting1Low.Text.Trim();
            valueHigh = txtFindRouting1High.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindRouting1SortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.RoutingB))
        {
            fld = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindRouting2.SelectedValue, true);
            valueLow = txtFindRouting2Low.Text.Trim();
            valueHigh = txtFindRouting2High.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindRouting2SortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.Date))
        {
            fld = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindDate.SelectedValue, true);
            try
            {
                // Each date box is parsed and rewritten as a short date string. Text that does not
                // parse becomes empty, so that box drops out of the range instead of failing here.
                // AllSearchFieldsValid has already rejected unparseable dates.
                valueLow = DateTime.Parse(txtFindDateLow.Text.Trim()).ToShortDateString();
            }
            catch
            {
                valueLow = "";
            }
            try
            {
                valueHigh = DateTime.Parse(txtFindDateHigh.Text.Trim()).ToShortDateString();
            }
            catch
            {
                valueHigh = "";
            }
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindDateSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.AccountNum))
        {
            fld = EItemDetailField.AccountNum;
            valueLow = txtFindAccountNumLow.Text.Trim();
            valueHigh = txtFindAccountNumHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                // A low value alone becomes a Like match, and both values together become Between.
                // A high value alone goes to the five-argument NewCriteria, which uses it as a
                // single Equal match. Example: low 4455 with an empty high gives Like 4455.
                if (string.IsNullOrWhiteSpace(valueHigh))
                {
                    criteriaList.Add(NewCriteria(fld, valueLow, EFieldCompareMethod.Like, cbxFindAccountNumSortBy.Checked));
                }
                else
                {
                    criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindAccountNumSortBy.Checked));
                }
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.CheckNum))
        {
            fld = EItemDetailField.CheckNum;
            valueLow = txtFindCheckNumLow.Text.Trim();
            valueHigh = txtFindCheckNumHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                // LessOrGreater applies only when one box is filled; with both filled, NewCriteria
                // switches to Between. Example: low 1001 alone gives LessOrGreater 1001.
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.LessOrGreater, cbxFindCheckNumSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.DepositAccount))
        {
            fld = EItemDetailField.DepositAccount;
            valueLow = txtFindDepositAccountLow.Text.Trim();
            valueHigh = txtFindDepositAccountHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindDepositAccountSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.Amount))
        {
            fld = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindAmount.SelectedValue, true);
            valueLow = txtFindAmountLow.Text.Trim();
            valueHigh = txtFindAmountHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFindAmountSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.ItemNumber))
        {
            fld = (EItemDetailField)Enum.Parse(typeof(EItemDetailField), ddlFindItemNumber.SelectedValue, true);
            valueLow = txtFindItemNumberLow.Text.Trim();
            valueHigh = txtFindItemNumberHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.LessOrGreater, cbxFindItemNumberSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.FRBDIN))
        {
            // The FRBDIN boxes search the TracerNumber field and use the same one-box
            // LessOrGreater rule as check numbers.
            fld = EItemDetailField.TracerNumber;
            valueLow = txtFindFRBDINLow.Text.Trim();
            valueHigh = txtFindFRBDINHigh.Text.Trim();
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.LessOrGreater, cbxFRBDINSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.FRBDINDate))
        {
            // Same date normalising as the Date block, applied to TracerDate.
            fld = EItemDetailField.TracerDate;
            try
            {
                valueLow = DateTime.Parse(txtFindFRBDINDateLow.Text.Trim()).ToShortDateString();
            }
            catch
            {
                valueLow = "";
            }
            try
            {
                valueHigh = DateTime.Parse(txtFindFRBDINDateHigh.Text.Trim()).ToShortDateString();
            }
            catch
            {
                valueHigh = "";
            }
            if (SearchValuesPresent(valueLow, valueHigh))
            {
                criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Equal, cbxFRBDINDateSortBy.Checked));
            }
        }

        // A user filter needs both a user type and a user. The type value AuditUser selects the
        // AuditUser field, and any other selected type selects EditUser. The value is the user ID
        // from the list item, passed as a single value with Between.
        if ((sof == SearchOnField.All) || (sof == SearchOnField.User))
        {
            if (ddlFindUserType.SelectedIndex != 0)
            {
                string UserType = ddlFindUserType.SelectedValue;
                EItemDetailField UserTypeField = ((ddlFindUserType.SelectedValue == "AuditUser") ? EItemDetailField.AuditUser : EItemDetailField.EditUser);
                
                if (ddlFindUser.SelectedIndex != 0)
                {
                    valueLow = ddlFindUser.SelectedValue;
                    criteriaList.Add(NewCriteria(UserTypeField, valueLow, EFieldCompareMethod.Between, cbxUserSortBy.Checked));
                }
            }
        }
        
        if ((sof == SearchOnField.All) || (sof == SearchOnField.ReservedItems))
        {
            fld = EItemDetailField.ReservedItem;
            if (cbxFindReservedItems.Checked)
            {
                // Reserved items are matched as the string True with no high value, which
                // NewCriteria turns into an Equal match.
                criteriaList.Add(NewCriteria(fld, true.ToString(), string.Empty, EFieldCompareMethod.Equal, cbxReservedItemsSortBy.Checked));
            }
        }

        if ((sof == SearchOnField.All) || (sof == SearchOnField.Status))
        {
            string fStatusType = ddlFindStatusType.SelectedValue;
            string fStatus = ddlFindStatus.SelectedValue;
            // Both dropdowns must be filled. The type value is a full type name, so Contains on
            // the enum's simple name picks the field, and a type not listed here throws
            // NotImplementedException. The status value is passed unchanged with Equal.
            if (!string.IsNullOrWhiteSpace(fStatusType) && !string.IsNullOrWhiteSpace(fStatus))
            {
                if (fStatusType.Contains("EOverdrawnStatus"))
                {
                    fld = EItemDetailField.OverdrawnStatus;
                }
                else if (fStatusType.Contains("ERoutingStatus"))
                {
                    fld = EItemDetailField.RoutingStatus;
                }
                else if (fStatusType.Contains("ELetterType"))
                {
                    fld = EItemDetailField.LetterType;
                }
                else if (fStatusType.Contains("ELetterStatus"))
                {
                    fld = EItemDetailField.LetterStatus;
                }
                else if (fStatusType.Contains("ERoutingRule"))
                {
                    fld = EItemDetailField.RoutingRule;
                }
                else if (fStatusType.Contains("EItemStatus"))
                {
                    fld = EItemDetailField.ItemStatus;
                }
                else if (fStatusType.Contains("EMatchType"))
                {
                    fld = EItemDetailField.MatchType;
                }
                else if (fStatusType.Contains("ECloseStatus"))
                {
                    fld = EItemDetailField.CloseStatus;
                }
                else 
                {
                    throw new NotImplementedException("Unknown status type: " + fStatusType);
                }

                criteriaList.Add(NewCriteria(fld, fStatus, string.Empty, EFieldCompareMethod.Equal, cbxStatusSortBy.Checked));
            }
        }

        // Runs for every sof whenever an Id type is chosen and either Id box has text. The type
        // value must be one of four names, or InvalidOperationException is thrown. Two filled
        // boxes give a Between range, and one box gives a single value with Between passed
        // through.
        if (!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue))
        {
            if (!string.IsNullOrWhiteSpace(txtFindIdLow.Text) || (!string.IsNullOrWhiteSpace(txtFindIdHigh.Text)))
            {
                if (ddlFindIdType.SelectedValue == "FileID")
                {
                    fld = EItemDetailField.FileID;
                }
                else if (ddlFindIdType.SelectedValue == "FileReference")
                {
                    fld = EItemDetailField.FileReference;
                }
                else if (ddlFindIdType.SelectedValue == "ItemID")
                {
                    fld = EItemDetailField.ItemID;
                }
                else if (ddlFindIdType.SelectedValue == "ReturnItemID")
                {
                    fld = EItemDetailField.ReturnItemID;
                }
                else
                {
                    throw new InvalidOperationException("Invalid id type specified: " + ddlFindIdType.SelectedValue);
                }

                valueLow = txtFindIdLow.Text.Trim();
                valueHigh = txtFindIdHigh.Text.Trim();
                if (SearchValuesPresent(valueLow, valueHigh))
                {
                    criteriaList.Add(NewCriteria(fld, valueLow, valueHigh, EFieldCompareMethod.Between, cbxIdSortBy.Checked));
                }
            }
        }

        return criteriaList;
    }

    /// <summary>
    /// True when either string has any characters. Callers pass trimmed text, so a whitespace-only
    /// box counts as empty. Example: 100 and an empty string give a length of 3, so the result is
    /// true.
    /// </summary>
    private bool SearchValuesPresent(string s1, string s2)
    {
        return ((s1.Length + s2.Length) > 0);
    }

    /// <summary>
    /// Two non-empty values make a Between range and ignore compareMethod. Exactly one non-empty
    /// value is joined with the empty one into a single value that uses compareMethod. Two empty
    /// values return null, which callers avoid by checking SearchValuesPresent first. SortBy marks
    /// the criterion as the Major sort field; otherwise it stays NotUsed. Example: an empty low, a
    /// high of 500 and LessOrGreater give LessOrGreater 500.
    /// </summary>
    private ItemDetailCriteriaP NewCriteria(EItemDetailField searchField, string lowValue, string highValue, EFieldCompareMethod compareMethod, bool SortBy)
    {
        string one = "";
        ItemDetailCriteriaP criteria = null;
        if ((lowValue.Length > 0) && (highValue.Length > 0))
        {
            criteria = new ItemDetailCriteriaP(searchField, lowValue, highValue, EFieldCompareMethod.Between, EFieldOrder.NotUsed);
        }
        else
        {
            one = string.Format("{0}{1}", lowValue, highValue);
            if (one.Length > 0)
            {
                criteria = new ItemDetailCriteriaP(searchField, one, compareMethod, EFieldOrder.NotUsed);
            }
        }

        if ((criteria != null) && (SortBy))
        {
            criteria.FieldOrder = EFieldOrder.Major;
        }
        return criteria;
    }
    /// <summary>
    /// Single-value form. It always builds a criterion with the given compare method, even for
    /// empty text, so callers check for a value first. SortBy again sets FieldOrder to Major.
    /// </summary>
    private ItemDetailCriteriaP NewCriteria(EItemDetailField searchField, string value, EFieldCompareMethod compareMethod, bool SortBy)
    {
        string one = "";
        ItemDetailCriteriaP criteria = null;
        one = value;
        criteria = new ItemDetailCriteriaP(searchField, one, compareMethod, EFieldOrder.NotUsed);

        if ((criteria != null) && (SortBy))
        {
            criteria.FieldOrder = EFieldOrder.Major;
        }
        return criteria;
    }

    /// <summary>
    /// Switches to the matches view. It hands the criteria to the browse control with the record
    /// cap parsed from ddlLimitSearch, and to the summary control with the status from the radio
    /// list. An empty list still switches views.
    /// </summary>
    void ShowMatches(List<ItemDetailCriteriaP> criteriaList)
    {
        if (criteriaList == null)
        {
            return;
        }
        pnlSearch.Visible = false;
        pnlMatches.Visible = true;

        // The radio index is cast to BrowseStatus, which lines up because LoadDDLStatus filled the
        // list in that enum's order.
        GaltaVia.BrowseEventArgs.BrowseStatus status = (GaltaVia.BrowseEventArgs.BrowseStatus)rblStatus.SelectedIndex;
        int limitRecords = int.Parse(ddlLimitSearch.SelectedValue);
        ucBrowseItems1.DisplayItems(criteriaList, limitRecords);
        criteriaSummary.ShowSummary(criteriaList, limitRecords, status);

        // With returns disabled, the accept button is hidden and the back button is relabelled, so
        // the detail view offers only the way back.
        if (!GaltaVia.Globals.EnableReturns())
        {
            btnAccept.Visible = false;
            ButtonBackToList.Text = "Return to List";
        }
    }

    /// <summary>
    /// Resets the search inputs. The last file item is [All Files], and the last radio item is the
    /// default chosen in LoadDDLStatus. The status values are reloaded after the status type is
    /// reset. The field-choice dropdowns, the record limit and the sort-by boxes keep their values.
    /// </summary>
    void SearchClearFields()
    {
        ddlFindFile.SelectedIndex = ddlFindFile.Items.Count - 1;
        rblStatus.SelectedIndex = rblStatus.Items.Count - 1;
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
        txtFindIdLow.Text = string.Empty;
        txtFindIdHigh.Text = string.Empty;

        LoadDDLStatusValues();
    }
    #endregion

    #region Detail logic - item select and review
    
    /// <summary>
    /// Only the ShowItem action is handled; other browse actions are ignored here. The three IDs
    /// from the event are passed on to identify the item.
    /// </summary>
    protected void BrowseActionHandler(Object sender, GaltaVia.BrowseEventArgs BEA)
    {
        GaltaVia.BrowseEventArgs.BrowseAction act = BEA.Action;
        if (act == GaltaVia.BrowseEventArgs.BrowseAction.ShowItem) {
            ShowData(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID);
        }
    }

    /// <summary>
    /// Swaps the matches view for the detail view. In ReturnDepositMode the panel is shown with the
    /// detail control and the back, previous and next buttons all hidden, and no item is loaded.
    /// Otherwise the detail control loads the item identified by the three IDs, and only the back
    /// button shows.
    /// </summary>
    void ShowData(Int64 ID, Int64 ReturnItemID, Int64 CreditItemID)
    {
        pnlMatches.Visible = false;
        pnlSelectedItem.Visible = true;

        if (MelsaRia.X9SQL.X9Settings.ReturnDepositMode == true)
        {
            ButtonBackToList.Visible = false;
            btnPrev.Visible = false;
            btnNext.Visible = false;

            itemDetailControl.Visible = false;
        }
        else 
        {
            ButtonBackToList.Visible = true;
            btnPrev.Visible = false;
            btnNext.Visible = false;

            itemDetailControl.Visible = true;
            itemDetailControl.DisplayItem(new MelsaRia.X9SQL.ItemIdentifier(ID, ReturnItemID, CreditItemID));
        }
    }

    protected void ButtonBackToList_Click(object sender, EventArgs e)
    {
        NavBackFromDetail();
    }
    /// <summary>
    /// Shared return path for the back and accept buttons. It shows the matches view again and
    /// refreshes the browse control so it reflects any change made in the detail view.
    /// </summary>
    private void NavBackFromDetail()
    {
        pnlSelectedItem.Visible = false;
        pnlMatches.Visible = true;

        ucBrowseItems1.RefreshData();
    }
    /// <summary>
    /// Changes are accepted before navigating, so the refresh in NavBackFromDetail runs after they
    /// are applied.
    /// </summary>
    protected void btnAccept_Click(object sender, EventArgs e)
    {
        itemDetailControl.AcceptChanges();

        NavBackFromDetail();
    }

    #endregion

    #region Search by user and reserved items

    /// <summary>
    /// Same validate-then-search pattern as the other buttons, using the User case.
    /// </summary>
    protected void btnFindUser_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.User))
        {
            ShowMatches(MatchesFound(SearchOnField.User));
        }
    }

    /// <summary>
    /// Same pattern again, using the ReservedItems case, which counts only the checked box.
    /// </summary>
    protected void btnFindReservedItems_Click(object sender, EventArgs e)
    {
        if (AllSearchFieldsValid(SearchOnField.ReservedItems))
        {
            ShowMatches(MatchesFound(SearchOnField.ReservedItems));
        }
    } 
    #endregion
    /// <summary>
    /// Selects which inputs a search button validates and turns into criteria. Each button passes
    /// one member, and All makes both AllSearchFieldsValid and MatchesFound look at every field.
    /// </summary>
    enum SearchOnField : int
    {
        All, RoutingA, RoutingB, Date, Account, DepositAccount, Check, Amount, ItemNumber, FRBDIN, FRBDINDate, AccountNum, CheckNum, User, AuditUser, ReservedItems, Status, Id
    }
}
