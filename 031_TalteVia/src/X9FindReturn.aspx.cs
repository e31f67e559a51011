/*
 * Drives a search page for return items that switches between three panels: search form, paged
 * list of matches, and the detail of one selected item. Each search button first checks that its
 * own input section has a value (AllSearchFieldsValid). It then turns the form into a list of
 * ItemDetailCriteriaP (MatchesFound and the NewCriteria overloads) and passes that list to the
 * browse and summary controls (ShowMatches). Choosing a row in the browse control raises
 * BrowseActionHandler, which opens the detail panel; Accept and Return go back to the list and
 * refresh it. The drop-down lists are filled once, on the first request, by SetupPage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using GaltaVia;
using MelsaRia.UtilityWeb;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using BrowseEventArgs = GaltaVia.BrowseEventArgs;

public partial class X9FindReturn : AuthorizedPageBase
{
    #region Private Members
    /// <summary>
    /// Master page used for titles and for user messages. Page_Load sets it before SetupPage runs,
    /// and LoadDDLFindFile and AllSearchFieldsValid call it directly, so they depend on that order.
    /// </summary>
    private X9MasterPage myMP;
    /// <summary>
    /// Tells the validation and criteria builders which form section a button covers. All means
    /// every section; any other value limits the work to the section it names.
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
		Id
	}
    #endregion

    #region Events
    #region "Page Events"
    /// <summary>
    /// Runs on every request. Controls are filled only on the first GET, while the browse control's
    /// event is wired on every request, postbacks included.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            // Stored before SetupPage so that the loaders can post errors through the master page.
            myMP = Master;
            myMP.PageTitle = "Returns Research";
            myMP.PageName = "X9FindReturn";
            if (!Page.IsPostBack)
            {
                // List items added here are not rebuilt on postback, so later requests rely on
                // what the controls kept from the first load.
                SetupPage();
            }
            // Event subscriptions are not carried between requests in Web Forms, so this must run
            // on postbacks too, or selecting a row would raise nothing here.
            ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(BrowseActionHandler);
        }
        catch (Exception ex)
        {
            // Wraps any setup failure with page context and rethrows it, so the page itself still
            // fails.
            throw new Exception("Error loading page for finding return items", ex);
        }
    }
    #endregion
    #region Control/Master Page
    /// <summary>
    /// Forwards a child control's error text to the master page message area.
    /// </summary>
    private void ControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }
    /// <summary>
    /// Same forwarding as ControlErrorHandler, but protected so that it can be wired from markup.
    /// </summary>
    protected void OnControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }
    /// <summary>
    /// Sends a message to the master page. If the cached reference is unset it reads Master again,
    /// and if there is still no master the message is dropped without an error.
    /// </summary>
    protected void PostMessage(string Msg)
    {
        if (myMP == null)
        {
            myMP = Master;
        }
        if (myMP != null)
        {
            myMP.PostMessage(Msg);
        }
    }
    #endregion
    #region Search Buttons
    #region Search 
    /// <summary>
    /// Searches on every section at once; validation passes if any one field in any section has a
    /// value.
    /// </summary>
    protected void btnSearch_Click(object sender, EventArgs e)
    {
        if (!AllSearchFieldsValid(SearchOnField.All)) return;
        // MatchesFound returns null after it has posted a date error, and ShowMatches then does
        // nothing, so the search panel stays visible.
        ShowMatches(MatchesFound(SearchOnField.All));
    }

    /// <summary>
    /// Each per-section button below follows the same two steps: it stops with a message when its
    /// own fields are empty, otherwise it builds criteria limited to that section plus the shared
    /// file, status and ID criteria.
    /// </summary>
    protected void btnFindDate_Click(object sender, EventArgs e)
    {
		if (!AllSearchFieldsValid(SearchOnField.Date)) return;
		ShowMatches(MatchesFound(SearchOnField.Date));
    }

	protected void btnFindRoutingNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.RoutingNum)) return;
		ShowMatches(MatchesFound(SearchOnField.RoutingNum));
	}

	protected void btnFindSeqNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.SequenceNum)) return;
		ShowMatches(MatchesFound(SearchOnField.SequenceNum));
	}

	protected void btnFindPayorEndorseDate_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.PayorBankEndorseDate)) return;
		ShowMatches(MatchesFound(SearchOnField.PayorBankEndorseDate));
	}

	protected void btnFindPayorSeqNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.PayorBankSequenceNum)) return;
		ShowMatches(MatchesFound(SearchOnField.PayorBankSequenceNum));
	}

	protected void btnFindDepositAccountNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.DepositAccountNum)) return;
		ShowMatches(MatchesFound(SearchOnField.DepositAccountNum));
	}

	protected void btnFindAccountNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.AccountNum)) return;
		ShowMatches(MatchesFound(SearchOnField.AccountNum));
	}

	protected void btnFindCheckNum_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.CheckNum)) return;
		ShowMatches(MatchesFound(SearchOnField.CheckNum));
	}

	protected void btnFindAmount_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.Amount)) return;
		ShowMatches(MatchesFound(SearchOnField.Amount));
	}

	protected void btnFindFRBDIN_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.FRBDIN)) return;
		ShowMatches(MatchesFound(SearchOnField.FRBDIN));
	}

	protected void btnFindFRBDINDate_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.FRBDINDate)) return;
		ShowMatches(MatchesFound(SearchOnField.FRBDINDate));
	}

    /// <summary>
    /// Resets the inputs only; the panels that are visible stay as they are.
    /// </summary>
    protected void btnClearSearch_Click(object sender, EventArgs e)
    {
        SearchClearFields();
    }
    #endregion
    #region Search Matches
    /// <summary>
    /// Goes back to the form without clearing it, so the previous criteria can be edited and run
    /// again.
    /// </summary>
    protected void btnSearchMatchesBack_Click(object sender, EventArgs e)
    {
        pnlMatches.Visible = false;
        pnlSearch.Visible = true;
    }

    protected void ButtonReturnToList_Click(object sender, EventArgs e)
    {
        NavBackFromDetail();
    }

    /// <summary>
    /// Shared by Return and Accept. The browse control is refreshed so that the list reflects any
    /// change made in the detail view.
    /// </summary>
    private void NavBackFromDetail()
    {
        pnlSelectedItem.Visible = false;
        pnlMatches.Visible = true;
        ucBrowseItems1.RefreshData();
    }

    /// <summary>
    /// Changes are committed before the list is shown again, so the refresh in NavBackFromDetail
    /// already sees them.
    /// </summary>
    protected void btnAccept_Click(object sender, EventArgs e)
    {
        itemDetailControl.AcceptChanges();
        NavBackFromDetail();
    }
    #endregion
	#region User
	protected void btnFindUser_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.User)) return;
		ShowMatches(MatchesFound(SearchOnField.User));
	}
	#endregion
	#region ReservedItems
	protected void btnFindReservedItems_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.ReservedItems)) return;
		ShowMatches(MatchesFound(SearchOnField.ReservedItems));
	}
	#endregion
	#region SplitItems
	protected void btnFindSplitItems_Click(object sender, EventArgs e)
	{
		if(!AllSearchFieldsValid(SearchOnField.SplitItems)) return;
		ShowMatches(MatchesFound(SearchOnField.SplitItems));
	}
	#endregion
	#region ReturnReferenceNumber
	protected void btnFindReturnReferenceNumber_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.ReturnReferenceNumber)) return;
		ShowMatches(MatchesFound(SearchOnField.ReturnReferenceNumber));
	}
	#endregion
	#region ReturnCode
	protected void btnFindReturnCode_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.ReturnCode)) return;
		ShowMatches(MatchesFound(SearchOnField.ReturnCode));
	}
	#endregion
	#region DepositChannel
	protected void btnFindDepositChannel_Click(object sender, EventArgs e)
	{
		if(!AllSearchFieldsValid(SearchOnField.DepositChannel)) return;
		ShowMatches(MatchesFound(SearchOnField.DepositChannel));
	}
	#endregion
	#region Status
	protected void btnFindStatus_Click(object sender, EventArgs e)
	{
		if (!AllSearchFieldsValid(SearchOnField.Status)) return;
		ShowMatches(MatchesFound(SearchOnField.Status));
	}
	#endregion
	#region ID 
	protected void btnFindId_Click(object sender, EventArgs e)
	{
		if(!AllSearchFieldsValid(SearchOnField.Id)) return;
		ShowMatches(MatchesFound(SearchOnField.Id));
	}

	#endregion


	#endregion
	#region Dropdown List Events

	/// <summary>
	/// LoadDDLStatusValues runs again with the type now selected in ddlFindStatusType.
	/// </summary>
	protected void ddlFindStatusType_OnSelectedIndexChanged(object sender, EventArgs e)
	{
		LoadDDLStatusValues();
	}
	#endregion
	#endregion

	#region Private Methods
	/// <summary>
	/// Loads the page the first time it is called.
	/// </summary>
	private void SetupPage()
	{
		// Starts on the search panel, with the result and detail panels hidden.
		pnlSearch.Visible = true;
		pnlMatches.Visible = false;
		pnlSelectedItem.Visible = false;

		LoadDepositChannels();
		LoadDDLFindFile();
		LoadDDLStatus();
		// Status types are added before LoadDDLStatusValues is called, so that the first value
		// load sees the type list already filled.
		LoadDDLStatusTypes();
		LoadDDLStatusValues();

		// When returns are disabled, the status filter inside the search panel is hidden by its
		// ID.
		if (!Globals.EnableReturns())
		{
			Globals.HideControl(pnlSearch, "statusFilter");
		}

		List<UserInfo> users = new X9User(Globals.ConnectionString).GetUsers;
		// Index 0 is a blank entry meaning no user. The validation and criteria code test
		// SelectedIndex != 0 and depend on this entry being first.
		ddlFindUser.Items.Add(new ListItem(string.Empty, string.Empty));
		foreach(var u in users)
		{
			// The text is the user name, and the value is the numeric user ID as a string; the
			// value becomes the search value.
			ddlFindUser.Items.Add(new ListItem(u.UserName, u.UserID.ToString()));
		}

		// The search-by-ID row is shown only when SQL tracing is on. MatchesFound still reads the
		// ID fields on every search.
		rowFindById.Visible = X9Settings.TraceSQL;

		// These rows are shown only in return-deposit mode; in other modes their fields are hidden
		// from the user.
		rowByReturnReferenceNumber.Visible = X9Settings.ReturnDepositMode;
		rowByDepositAccountNumber.Visible = X9Settings.ReturnDepositMode;
		rowBySplitItems.Visible = X9Settings.ReturnDepositMode;
		rowByStatus.Visible = X9Settings.ReturnDepositMode;
		rowByDepositChannel.Visible = X9Settings.ReturnDepositMode;

		// In Item25 return mode the account number row's label is changed; the field it searches
		// stays PayorAccountNumber.
		if(X9Settings.Item25ReturnMode)
		{
			tdCheckAccountNumber.InnerText = "By Account Number:";
		}
	}

	/// <summary>
	/// Clears the list first so that calling it again does not add duplicate channels.
	/// </summary>
	private void LoadDepositChannels()
	{
		ddlFindDepositChannel.Items.Clear();
		
		// The blank first item means "any channel". Its empty value makes both the validation and
		// the criteria code skip the channel.
		ddlFindDepositChannel.Items.Add(new ListItem(string.Empty,string.Empty));
		foreach(Channel c in X9Settings.GetChannels())
		{
			// The shown text is the channel's short name, and the value is its ChannelID, which is
			// used as the search value.
			ddlFindDepositChannel.Items.Add(new ListItem(c.ShortName, c.ChannelID.ToString()));
		}
		ddlFindDepositChannel.SelectedIndex = 0;
	}

	/// <summary>
	/// Fills the status radio button list based on the values in BrowseEventArgs
	/// </summary>
	private void LoadDDLStatus()
	{
		// Adds one radio item per BrowseStatus value, in the order Enum.GetValues returns them.
		// ShowMatches and MatchesFound cast SelectedIndex back to an enum, so this order has to
		// stay as it is.
		rblStatus.Items.Clear();
		
		foreach (BrowseEventArgs.BrowseStatus bs in Enum.GetValues(typeof(BrowseEventArgs.BrowseStatus)))
		{
			rblStatus.Items.Add(new ListItem(BrowseEventArgs.StatusFilterText(bs), bs.ToString()));
		}

		// The last item is selected by default; SearchClearFields makes the same choice when it
		// resets the form.
		rblStatus.SelectedIndex = rblStatus.Items.Count - 1;
	}

	/// <summary>
	/// populate the query criteria drop downs
	/// </summary>
	private void LoadDDLFindFile()
	{
		// Asks for deposit check files; the final false argument is passed through as is.
		X9Query xq = Globals.NewX9Query();
		QueryOptions qo = new QueryOptions();
		List<FileDetail> fl = new List<FileDetail>();

		try
		{
			fl = xq.GetFiles(qo, EFileDirection.Deposit, EItemType.Check, false);
			/* Populate the ddlFindFile drop down box */
			ddlFindFile.DataSource = fl;
			ddlFindFile.DataValueField = "FileID";
			ddlFindFile.DataTextField = "Filename";
			// DataBind replaces the list items, so the extra entry below has to be added after
			// this call.
			ddlFindFile.DataBind();
		}
		catch (Exception ex)
		{
			// A failure is logged and shown to the user, but the page still loads with only the
			// "[All Files]" entry.
			new DBLogger("Find Returns").LogErrorMessage(ex, "Error loading file lists.");
			myMP.PostMessage(ex.Message);
		}

		// Added last, so SearchClearFields can select it again with Items.Count - 1. Its value -1
		// makes MatchesFound skip the file criterion.
		ddlFindFile.Items.Add(new ListItem("[All Files]", "-1"));
		ddlFindFile.SelectedValue = "-1";
	}

	private void LoadDDLStatusTypes()
	{;
		// Empty first entry: with no type chosen, MatchesFound adds no status criterion.
		ddlFindStatusType.Items.Add(new ListItem(string.Empty, string.Empty));
		// Each value is the full type name of an enum. MatchesFound maps it back to a field by
		// checking whether it contains the enum's short name.
		ddlFindStatusType.Items.Add(new ListItem("Close Status", typeof(ECloseStatus).ToString()));
		if(!X9Settings.ReturnDepositMode)
		{
			// Item Status is offered only outside return-deposit mode; in that mode the "Sub
			// Queue" entry below carries the same type value instead.
			ddlFindStatusType.Items.Add(new ListItem("Item Status", typeof(EItemStatus).ToString()));
		}
		ddlFindStatusType.Items.Add(new ListItem("Letter Status", typeof(ELetterStatus).ToString()));
		ddlFindStatusType.Items.Add(new ListItem("Letter Type", typeof(ELetterType).ToString()));
		ddlFindStatusType.Items.Add(new ListItem("Overdrawn Status", typeof(EOverdrawnStatus).ToString()));
		ddlFindStatusType.Items.Add(new ListItem("Routing Rule", typeof(ERoutingRule).ToString()));
		ddlFindStatusType.Items.Add(new ListItem("Routing Status", typeof(ERoutingStatus).ToString()));
		ddlFindStatusType.Items.Add(new ListItem("Match Type", typeof(EMatchType).ToString()));
		if(X9Settings.ReturnDepositMode)
			ddlFindStatusType.Items.Add(new ListItem("Sub Queue", typeof(EItemStatus).ToString()));
		
	}
	
	/// <summary>
	/// Determines if the user has entered search values before selecting Search for each &quot;By section&quot;
	/// </summary>
	/// <returns>
	/// True if valid search values are present for the section associated with the button <paramref name="sof"/> that was selected
	/// </returns>
	private bool AllSearchFieldsValid(SearchOnField sof)
	{
		// Counts the fields that hold a value; the exact count does not matter, only whether it is
		// above zero.
		int intValidFields = 0;
		switch (sof)
		{
			// The file drop-down is not counted, so picking a file alone does not pass validation.
			case X9FindReturn.SearchOnField.All:
				if (this.txtFindDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindDateHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindRoutingNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindRoutingNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindSeqNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindSeqNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorEndorseDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorEndorseDateHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorSeqNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorSeqNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindDepositAccountNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindDepositAccountNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAccountNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAccountNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindCheckNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindCheckNumHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAmountLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAmountHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINHigh.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINDateHigh.Text.Trim().Length > 0) intValidFields++;
				// The status radio list counts when its text is anything other than "All",
				// compared without regard to case.
				if (this.rblStatus.SelectedItem.Text.ToUpper() != "ALL") intValidFields++;
				if(this.txtReturnReferenceNumberLow.Text.Trim().Length > 0) intValidFields++;
				if(this.txtReturnReferenceNumberHigh.Text.Trim().Length > 0) intValidFields++;
				if(txtReturnCodeLow.Text.Trim().Length>0) intValidFields++; 
				// The blank first channel item has an empty value and so is not counted.
				if(!string.IsNullOrWhiteSpace(this.ddlFindDepositChannel.SelectedValue)) intValidFields++;
				// A user counts only when both the user type and a user are chosen, not the blank
				// first entries.
				if(ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0) intValidFields++;	
				if(cbxFindReservedItems.Checked) intValidFields++;
				if(cbxFindSplitItems.Checked) intValidFields++;
				if(!string.IsNullOrWhiteSpace(this.ddlFindStatus.SelectedValue)) intValidFields++;
				// An ID bound counts only when an ID type is also chosen; text typed without a
				// type is ignored.
				if(!string.IsNullOrWhiteSpace(this.ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(this.txtFindIdLow.Text)) intValidFields++;
				if(!string.IsNullOrWhiteSpace(this.ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(this.txtFindIdHigh.Text)) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.Date:
				if (this.txtFindDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindDateHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.RoutingNum:
				if (this.txtFindRoutingNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindRoutingNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.SequenceNum:
				if (this.txtFindSeqNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindSeqNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.PayorBankEndorseDate:
				if (this.txtFindPayorEndorseDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorEndorseDateHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.PayorBankSequenceNum:
				if (this.txtFindPayorSeqNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindPayorSeqNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.DepositAccountNum:
				if (this.txtFindDepositAccountNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindDepositAccountNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.AccountNum:
				if (this.txtFindAccountNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAccountNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.CheckNum:
				if (this.txtFindCheckNumLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindCheckNumHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.Amount:
				if (this.txtFindAmountLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindAmountHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.FRBDIN:
				if (this.txtFindFRBDINLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.FRBDINDate:
				if (this.txtFindFRBDINDateLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtFindFRBDINDateHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.User:
				if (ddlFindUserType.SelectedIndex != 0 && ddlFindUser.SelectedIndex != 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.ReturnReferenceNumber:
				if (this.txtReturnReferenceNumberLow.Text.Trim().Length > 0) intValidFields++;
				if (this.txtReturnReferenceNumberHigh.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.ReturnCode:
				// The return code has a single field and no high bound.
				if (this.txtReturnCodeLow.Text.Trim().Length > 0) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.DepositChannel:
				if (!string.IsNullOrWhiteSpace(this.ddlFindDepositChannel.SelectedValue)) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.ReservedItems:
				if (this.cbxFindReservedItems.Checked) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.SplitItems:
				if (this.cbxFindSplitItems.Checked) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.Status:
				if(!string.IsNullOrWhiteSpace(this.ddlFindStatus.SelectedValue)) intValidFields++;
				break;
			case X9FindReturn.SearchOnField.Id:
				if(!string.IsNullOrWhiteSpace(this.ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(this.txtFindIdLow.Text)) intValidFields++;
				if(!string.IsNullOrWhiteSpace(this.ddlFindIdType.SelectedValue) && !string.IsNullOrWhiteSpace(this.txtFindIdHigh.Text)) intValidFields++;
				break;
		}

		// With nothing filled in, the user gets a message and the caller stops before any search
		// runs.
		if (intValidFields == 0)
		{
			myMP.PostMessage("At least one search field is required");
			return false;
		}
		return true;
	}

	/// <summary>
	/// Builds a list of criteria to be used in a search within the context of a
	/// specific search field.  The file, status and return item criteria are always
	/// added; the criteria of the other fields are added when <paramref name="sof"/>
	/// is All or names that field.
	/// </summary>
	/// <param name="sof">
	/// Indicates the specific search field to base the return list on.
	/// </param>
	/// <returns>
	/// A list of criteria as ItemDetailCriteriaP object. 
	/// </returns>
	private List<ItemDetailCriteriaP> MatchesFound(SearchOnField sof)
	{
		// Returns the criteria list, or null after it has posted a message about an invalid low or
		// high date. The same field and value variables are reused by each section in turn.
		List<ItemDetailCriteriaP> l_SearchCriteria = new List<ItemDetailCriteriaP>();
		// Parses the selected file's value; the "[All Files]" entry gives -1, which the check
		// below skips.
		int intFileID = int.Parse(this.ddlFindFile.SelectedItem.Value.ToString());
		string l_txtLowValue = "";
		string l_txtHighValue = "";
		EItemDetailField l_SearchItemDetailField = EItemDetailField.FileID;
		/* File criteria */
		if (intFileID > 0) l_SearchCriteria.Add(NewCriteria(EItemDetailField.FileID, intFileID.ToString(), "", EFieldCompareMethod.Equals, false));
		/* Status Records criteria can be added here because this pertains to all search fields equally */
		if (this.rblStatus.SelectedItem.Text.ToUpper() != "ALL")
		{
			// The radio list's position is cast to EItemStatus, and its integer value becomes the
			// status filter. For example, index 2 gives EItemStatus value 2.
			EItemStatus es = (EItemStatus)rblStatus.SelectedIndex;
			l_SearchCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.Status, ((int)es).ToString(), EFieldCompareMethod.Equals, EFieldOrder.None));
		}
		// Added to every search, so only items that have a return item ID can match.
		l_SearchCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.ReturnItemID, EFieldCompareMethod.IsNotNull, EFieldOrder.None));

		l_txtLowValue = "";
		l_txtHighValue = "";

		if (sof == SearchOnField.All || sof == SearchOnField.Date)
		{
			l_SearchItemDetailField = EItemDetailField.ItemDate;
			// Dates are normalised to short-date text. An empty box makes DateTime.Parse throw,
			// which the catch treats as no value rather than as an error.
			try { l_txtLowValue = DateTime.Parse(this.txtFindDateLow.Text.Trim()).ToShortDateString(); }
			catch { l_txtLowValue = ""; if (this.txtFindDateLow.Text.Trim().Length > 0) { PostMessage("The low date is not a valid date"); return null; } }
			try { l_txtHighValue = DateTime.Parse(this.txtFindDateHigh.Text.Trim()).ToShortDateString(); }
			catch { l_txtHighValue = ""; if (this.txtFindDateHigh.Text.Trim().Length > 0) { PostMessage("The high date is not a valid date"); return null; } }
			// If either bound is present, one criterion is added: a range when both are set, or a
			// single value otherwise (see NewCriteria).
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFindDateSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.RoutingNum)
		{
			l_SearchItemDetailField = EItemDetailField.RoutingNumber;
			l_txtLowValue = this.txtFindRoutingNumLow.Text.Trim();
			l_txtHighValue = this.txtFindRoutingNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				// Contains applies only when one bound is given. With both bounds, NewCriteria
				// builds a range with Exact whatever compare method is passed.
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Contains, this.cbxFindRoutingNumSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.SequenceNum)
		{
			l_SearchItemDetailField = EItemDetailField.ItemSequenceNumber;
			l_txtLowValue = this.txtFindSeqNumLow.Text.Trim();
			l_txtHighValue = this.txtFindSeqNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.BitwiseAND, this.cbxFindSeqNumSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.PayorBankEndorseDate)
		{
			l_SearchItemDetailField = EItemDetailField.PayorBankEndorseDate;
			l_txtLowValue = this.txtFindPayorEndorseDateLow.Text.Trim();
			l_txtHighValue = this.txtFindPayorEndorseDateHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFindPayorEndorseDateSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.PayorBankSequenceNum)
		{
			l_SearchItemDetailField = EItemDetailField.PayorBankSeqNum;
			l_txtLowValue = this.txtFindPayorSeqNumLow.Text.Trim();
			l_txtHighValue = this.txtFindPayorSeqNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.BitwiseAND, this.cbxFindPayorSeqNumSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.DepositAccountNum)
		{
			l_SearchItemDetailField = EItemDetailField.ShippingDocumentID;
			l_txtLowValue = this.txtFindDepositAccountNumLow.Text.Trim();
			l_txtHighValue = this.txtFindDepositAccountNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFindDepositAccountNumSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.AccountNum)
		{
			l_SearchItemDetailField = EItemDetailField.PayorAccountNumber;
			l_txtLowValue = this.txtFindAccountNumLow.Text.Trim();
			l_txtHighValue = this.txtFindAccountNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				// Low only: matches on the end of the account number, so "4321" searches for
				// numbers ending in 4321. High only falls through to the range call, which uses
				// that value alone with Equals.
				if (string.IsNullOrWhiteSpace(l_txtHighValue))
				{
					l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, EFieldCompareMethod.EndsWith, this.cbxFindAccountNumSortBy.Checked));
				}
				else
				{
					l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFindAccountNumSortBy.Checked));
				}
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.CheckNum)
		{
			l_SearchItemDetailField = EItemDetailField.TransactionCode;
			l_txtLowValue = this.txtFindCheckNumLow.Text.Trim();
			l_txtHighValue = this.txtFindCheckNumHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.BitwiseAND, this.cbxFindCheckNumSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.Amount)
		{
			l_SearchItemDetailField = EItemDetailField.Amount;
			l_txtLowValue = this.txtFindAmountLow.Text.Trim();
			l_txtHighValue = this.txtFindAmountHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFindAmountSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.FRBDIN)
		{
			l_SearchItemDetailField = EItemDetailField.SecondEndorsementDIN;
			l_txtLowValue = this.txtFindFRBDINLow.Text.Trim();
			l_txtHighValue = this.txtFindFRBDINHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.BitwiseAND, this.cbxFRBDINSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.FRBDINDate)
		{
			l_SearchItemDetailField = EItemDetailField.SecondBankEndorseDate;
			// Unlike the item date, an unparseable FRBDIN date is ignored without a message, and
			// that bound is left out.
			try { l_txtLowValue = DateTime.Parse(this.txtFindFRBDINDateLow.Text.Trim()).ToShortDateString(); }
			catch { l_txtLowValue = ""; }
			try { l_txtHighValue = DateTime.Parse(this.txtFindFRBDINDateHigh.Text.Trim()).ToShortDateString(); }
			catch { l_txtHighValue = ""; }
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue))
			{
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxFRBDINDateSortBy.Checked));
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.User)
		{
			if (ddlFindStatusType != null)
			{
				string l_ComboValue = this.ddlFindUserType.SelectedValue;
				// "AuditUser" searches the audit user field; any other value, including the blank
				// first entry, searches the user field.
				switch (ddlFindUserType.SelectedValue)
				{
					case "AuditUser":
						l_SearchItemDetailField = EItemDetailField.AuditUser;
						break;
					default:
						l_SearchItemDetailField = EItemDetailField.User;
						break;
				}
				// Index 0 is the blank user entry; when it is selected, no user criterion is
				// added.
				if (ddlFindUser.SelectedIndex != 0)
				{
					l_txtLowValue = ddlFindUser.SelectedValue;
					// Uses the single-value overload, so the user ID is matched with Exact and is
					// never treated as a range.
					l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, EFieldCompareMethod.Exact, this.cbxUserSortBy.Checked));
				}
			}
		}

		if (sof == SearchOnField.All || sof == SearchOnField.ReturnReferenceNumber)
		{
			l_SearchItemDetailField = EItemDetailField.ReturnReferenceNumber;
			l_txtLowValue = txtReturnReferenceNumberLow.Text.Trim();
			l_txtHighValue = txtReturnReferenceNumberHigh.Text.Trim();
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue)) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Exact, this.cbxReturnReferenceNumberSortBy.Checked));
		}

		if (sof == SearchOnField.All || sof == SearchOnField.ReturnCode)
		{
			l_SearchItemDetailField = EItemDetailField.ReturnReasonCodes;
			l_txtLowValue = txtReturnCodeLow.Text.Trim();
			// The low value is passed twice because there is no high field; this only tests
			// whether the low value is non-empty.
			if (SearchValuesPresent(l_txtLowValue, l_txtLowValue)) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, "", EFieldCompareMethod.Equals, this.cbxReturnCodeSortBy.Checked));
		}

		if (sof == SearchOnField.All || sof == SearchOnField.DepositChannel)
		{
			// The channel ID is matched against SourceOfDeposit in return-deposit mode and against
			// ClientChannel otherwise.
			if(X9Settings.ReturnDepositMode)
			{
				l_SearchItemDetailField = EItemDetailField.SourceOfDeposit;
			}
			else
			{
				l_SearchItemDetailField = EItemDetailField.ClientChannel;
			}
			l_txtLowValue = ddlFindDepositChannel.SelectedValue;
			l_txtHighValue = "";
			if (SearchValuesPresent(l_txtLowValue, l_txtHighValue)) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Equals, this.cbxDepositChannelSortBy.Checked));
		}

		if (sof == SearchOnField.All || sof == SearchOnField.ReservedItems)
		{
			l_SearchItemDetailField = EItemDetailField.Reserved;
			// Checked adds a flag match of "1". Unchecked adds nothing, so unreserved items are
			// not excluded.
			if(cbxFindReservedItems.Checked) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, "1", "", EFieldCompareMethod.Equals, false));
		}

		if (sof == SearchOnField.All || sof == SearchOnField.SplitItems)
		{
			l_SearchItemDetailField = EItemDetailField.IsSplit;
			if(cbxFindSplitItems.Checked) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, "1", "", EFieldCompareMethod.Equals, false));
		}

		if(sof == SearchOnField.All || sof == SearchOnField.Status)
		{
			string statusType = ddlFindStatusType.SelectedValue;
			string statusValue = ddlFindStatus.SelectedValue;
			// Both a type and a value are needed. The type's value is a full type name, and it is
			// mapped by the short enum name it contains.
			if(!string.IsNullOrWhiteSpace(statusType) && !string.IsNullOrWhiteSpace(statusValue))
			{
				if(statusType.Contains(typeof(EOverdrawnStatus).Name))
				{
					l_SearchItemDetailField = EItemDetailField.OverdrawnStatus;
				}
				else if(statusType.Contains(typeof(ERoutingStatus).Name))
				{
					l_SearchItemDetailField = EItemDetailField.RoutingStatus;
				}
				else if(statusType.Contains(typeof(ELetterType).Name))
				{
					l_SearchItemDetailField = EItemDetailField.LetterType;
				}
				else if(statusType.Contains(typeof(ELetterStatus).Name))
				{
					l_SearchItemDetailField = EItemDetailField.LetterStatus;
				}
				else if(statusType.Contains(typeof(ERoutingRule).Name))
				{
					l_SearchItemDetailField = EItemDetailField.ReturnRoutingRules;
				}
				else if(statusType.Contains(typeof(EItemStatus).Name))
				{
					l_SearchItemDetailField = EItemDetailField.Status;
				}
				else if(statusType.Contains(typeof(EMatchType).Name))
				{
					l_SearchItemDetailField = EItemDetailField.MatchType;
				}
				else if(statusType.Contains(typeof(ECloseStatus).Name))
				{
					l_SearchItemDetailField = EItemDetailField.CloseStatus;
				}
				else
				{
					// Any status type value without a mapping here throws instead of being
					// ignored, so a new entry in LoadDDLStatusTypes also needs a branch.
					throw new NotImplementedException("Unknown status type: " + statusType);
				}
				l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, statusValue, "",EFieldCompareMethod.Equals, this.cbxStatusSortBy.Checked));
			}
		}

		// Not limited by sof: once an ID type and a bound are filled, every search includes the ID
		// criterion, whichever button was pressed.
		if(!string.IsNullOrWhiteSpace(ddlFindIdType.SelectedValue))
		{
			if(!string.IsNullOrWhiteSpace(this.txtFindIdLow.Text) || !string.IsNullOrWhiteSpace(this.txtFindIdHigh.Text))
			{
				if (ddlFindIdType.SelectedValue == "FileID")
				{
					l_SearchItemDetailField = EItemDetailField.FileID;
				}
				else if (ddlFindIdType.SelectedValue == "FileReference")
				{
					l_SearchItemDetailField = EItemDetailField.FileReferenceNumber;
				}
				else if (ddlFindIdType.SelectedValue == "ItemID")
				{
					l_SearchItemDetailField = EItemDetailField.ItemID;
				}
				else if (ddlFindIdType.SelectedValue == "ReturnItemID")
				{
					l_SearchItemDetailField = EItemDetailField.ReturnItemID;
				}
				else
				{
					// Only the four listed ID type values are accepted; any other non-blank value
					// throws.
					throw new InvalidOperationException("Invalid n type specified: "+ddlFindIdType.SelectedValue);
				}

				l_txtLowValue = txtFindIdLow.Text.Trim();
				l_txtHighValue = txtFindIdHigh.Text.Trim();
				if(SearchValuesPresent(l_txtLowValue,l_txtHighValue)) l_SearchCriteria.Add(NewCriteria(l_SearchItemDetailField, l_txtLowValue, l_txtHighValue, EFieldCompareMethod.Exact, this.cbxIdSortBy.Checked));
			}
		}
		return l_SearchCriteria;
	}

	/// <summary>
	/// True when at least one of the two strings is non-empty. Callers pass trimmed text or empty
	/// strings, not null.
	/// </summary>
	private bool SearchValuesPresent(string s1, string s2)
	{
		return ((s1.Length + s2.Length) > 0);
	}

	/// <summary>
	/// Both bounds set: a range criterion using Exact, whatever compareMethod is. Otherwise the
	/// single present bound is used with compareMethod; for example, low "" and high "500" gives
	/// the value "500". Both empty: returns null.
	/// </summary>
	private ItemDetailCriteriaP NewCriteria(EItemDetailField searchField, string lowValue, string highValue, EFieldCompareMethod compareMethod, bool SortBy)
	{
		string returnSearchValue = "";
		ItemDetailCriteriaP returnCriteria = null;
		if (lowValue.Length > 0 && highValue.Length > 0)
		{
			returnCriteria = new ItemDetailCriteriaP(searchField, lowValue, highValue, EFieldCompareMethod.Exact, EFieldOrder.None);
		}
		else
		{
			// One of the two is empty here, so joining them yields whichever bound is present.
			returnSearchValue = string.Format("{0}{1}", lowValue, highValue);
			if (returnSearchValue.Length > 0) returnCriteria = new ItemDetailCriteriaP(searchField, returnSearchValue, compareMethod, EFieldOrder.None);
		}
		// A checked sort box marks the criterion for aggregated sorting; otherwise it keeps no
		// ordering.
		if ((returnCriteria != null) && (SortBy)) returnCriteria.FieldOrder = EFieldOrder.AggregatedSort;
		return returnCriteria;
	}

	/// <summary>
	/// Similar to the other search, but does not use a range
	/// of search values, just a single value.
	/// </summary>
	/// <param name="searchField"></param>
	/// <param name="value"></param>
	/// <param name="compareMethod"></param>
	/// <param name="SortBy"></param>
	/// <returns></returns>
	private ItemDetailCriteriaP NewCriteria(EItemDetailField searchField, string value, EFieldCompareMethod compareMethod, bool SortBy)
	{
		string returnSearchValue = "";
		ItemDetailCriteriaP returnCriteria = null;
		returnSearchValue = value;
		// Always builds a criterion, even for an empty value; callers check for a value before
		// calling.
		returnCriteria = new ItemDetailCriteriaP(searchField, returnSearchValue, compareMethod, EFieldOrder.None);
		if ((returnCriteria != null) && (SortBy)) returnCriteria.FieldOrder = EFieldOrder.AggregatedSort;
		return returnCriteria;
	}

	/// <summary>
	/// Displays the results of the search
	/// </summary>
	/// <param name="criteriaList">
	/// The criteria built by MatchesFound(SearchOnField)
	/// </param>
	private void ShowMatches(List<ItemDetailCriteriaP> criteriaList)
	{
		// Null means MatchesFound has already reported an invalid date, so the page stays on the
		// search panel.
		if (criteriaList == null) return;

		pnlSearch.Visible = false;	//Hide the search panel
		pnlMatches.Visible = true;	//Show the paging browser

		// The radio position is cast to BrowseStatus, which depends on LoadDDLStatus adding items
		// in enum order.
		BrowseEventArgs.BrowseStatus bs = (BrowseEventArgs.BrowseStatus)rblStatus.SelectedIndex;
		// The result limit comes from the limit drop-down, whose value has to parse as an integer.
		int SearchLimit = int.Parse(ddlLimitSearch.SelectedValue);

		// The browse control and the criteria summary get the same list and limit, so the summary
		// describes the rows that are shown.
		ucBrowseItems1.DisplayItems(criteriaList,SearchLimit);
		criteriaSummary.ShowSummary(criteriaList,SearchLimit,bs);

		// When returns are disabled, Accept is hidden and the remaining button's text is changed.
		if(!Globals.EnableReturns())
		{
			btnAccept.Visible = false;
			ButtonReturnToList.Text = "Return to List";
		}
	}

	/// <summary>
	/// Resets the search form.
	/// </summary>
	private void SearchClearFields()
	{
		// Selects the last file item, which LoadDDLFindFile makes "[All Files]", and the last
		// status radio item, the same defaults SetupPage sets.
		this.ddlFindFile.SelectedIndex = this.ddlFindFile.Items.Count - 1;
		this.rblStatus.SelectedIndex = this.rblStatus.Items.Count - 1;
		this.txtFindDateLow.Text = string.Empty;
		this.txtFindDateHigh.Text = string.Empty;
		this.txtFindRoutingNumHigh.Text = string.Empty;
		this.txtFindRoutingNumLow.Text = string.Empty;
		this.txtFindSeqNumLow.Text = string.Empty;
		this.txtFindSeqNumHigh.Text = string.Empty;
		this.txtFindPayorEndorseDateLow.Text = string.Empty;
		this.txtFindPayorEndorseDateHigh.Text = string.Empty;
		this.txtFindPayorSeqNumLow.Text = string.Empty;
		this.txtFindPayorSeqNumHigh.Text = string.Empty;
		this.txtFindDepositAccountNumLow.Text = string.Empty;
		this.txtFindDepositAccountNumHigh.Text = string.Empty;
		this.txtFindAccountNumLow.Text = string.Empty;
		this.txtFindAccountNumHigh.Text = string.Empty;
		this.txtFindCheckNumLow.Text = string.Empty;
		this.txtFindCheckNumHigh.Text = string.Empty;
		this.txtFindAmountLow.Text = string.Empty;
		this.txtFindAmountHigh.Text = string.Empty;
		this.txtFindFRBDINLow.Text = string.Empty;
		this.txtFindFRBDINHigh.Text = string.Empty;
		this.txtFindFRBDINDateLow.Text = string.Empty;
		this.txtFindFRBDINDateHigh.Text = string.Empty;
		this.txtReturnReferenceNumberLow.Text = string.Empty;
		this.txtReturnReferenceNumberHigh.Text = string.Empty;
		this.txtReturnCodeLow.Text = string.Empty;
		// Index 0 of each of these drop-downs is the blank "no filter" entry.
		this.ddlFindDepositChannel.SelectedIndex = 0;
		this.ddlFindUserType.SelectedIndex = 0;
		this.ddlFindUser.SelectedIndex = 0;
		this.cbxFindReservedItems.Checked = false;
		this.cbxFindSplitItems.Checked = false;
		this.ddlFindStatusType.SelectedIndex = 0;
		this.ddlFindIdType.SelectedIndex = 0;
		this.txtFindIdLow.Text = string.Empty;
		this.txtFindIdHigh.Text = string.Empty;
		// Run after the status type is reset so that the dependent values follow the blank type.
		LoadDDLStatusValues();
	}

	#endregion

	#region ucBrowseItems Delegate

	/// <summary>
	/// Handles a selection for a single item from the matched search items. Accepts the 
	/// ID for the item and shows the control that has the details/updating facility 
	/// for the item selected from the list.
	/// </summary>
	/// <param name="sender">
	/// Unused parameter (maintained for consistency)
	/// </param>
	/// <param name="BEA">
	/// Contains the action to perform on selected item. If the action specified is 
	/// GaltaVia.BrowseEventArgs.BrowseAction.ShowItem then the page will show the
	/// selected item.
	/// </param>
	protected void BrowseActionHandler(object sender, BrowseEventArgs BEA)
	{
		// Only ShowItem is handled; any other browse action is ignored.
		BrowseEventArgs.BrowseAction ba = BEA.Action;
		switch (ba)
		{
			case BrowseEventArgs.BrowseAction.ShowItem:
				// Forwards all three IDs from the browse row so that the detail control can
				// identify the item.
				ShowData(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID);
				break;
		}
	}

	private void ShowData(Int64 ID, Int64 ReturnItemID,Int64 CreditItemID)
	{
		// Replaces the match list with the detail panel; NavBackFromDetail reverses this.
		pnlMatches.Visible = false;
		pnlSelectedItem.Visible = true;

		// In return-deposit mode the detail panel is shown with both the detail control and the
		// Return button hidden.
		if (X9Settings.ReturnDepositMode)
		{
			ButtonReturnToList.Visible = false;
			itemDetailControl.Visible = false;
		}
		else
		{
			ButtonReturnToList.Visible = true;
			itemDetailControl.Visible = true;
			// The three IDs are combined into an ItemIdentifier for the detail control to load.
			itemDetailControl.DisplayItem(new ItemIdentifier(ID,ReturnItemID,CreditItemID));
		}
	}
	#endregion
}
