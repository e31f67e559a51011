/*
 * Shows and edits the accounts attached to one item inside a collapsible panel, and saves the
 * edits through the image-clearing web service. The host calls DisplayAccounts first. It stores
 * the item, its detail, the permission flags and the item's business unit, then reads the accounts
 * into session caches; the rows are bound only when the panel loads its content. Each postback
 * handler first copies the posted row values back into CachedAccounts through SyncCachedAccounts,
 * then changes the cache and rebinds. SaveAccountChanges validates the cache, deletes removed
 * accounts, adds or updates the rest through the service, reloads, and raises AccountsUpdated.
 * Session keys are prefixed with ClientID, so each instance of the control on a page keeps its own
 * state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using GaltaVia;

using AjaxControlToolkit;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.DTOs;
using MelsaRia.X9SQL.Query;
using ClrAccountInfo = X9ImageClearingRef.ClrAccountInfo;
using ClrUser = X9ImageClearingRef.ClrUser;
using ClrItemIdentifier = X9ImageClearingRef.ClrItemIdentifier;
using ClrResult = X9ImageClearingRef.ClrResult;
using ClrReturnCode = X9ImageClearingRef.ClrReturnCode;

public partial class ucItemAccounts : UserControl
{
  /// <summary>
  /// Set once SyncCachedAccounts has copied the form into the cache. As an instance field it starts
  /// false on every request, so at most one sync happens per request and a later call in the same
  /// event chain cannot overwrite values that were already saved.
  /// </summary>
  private bool _cachedAccountsSynced = false;

  /// <summary>
  /// Raised by the header close button; the host decides what closing does.
  /// </summary>
  public event EventHandler CloseClicked;
  /// <summary>
  /// Raised only after a save in which every service call succeeded.
  /// </summary>
  public event EventHandler AccountsUpdated;
  /// <summary>
  /// The flags live in ViewState, so they survive postbacks; an unset flag reads as false.
  /// </summary>
  protected bool IsReadOnly
  {
    get { return ViewState["IsReadOnly"] == null ? false : (bool)ViewState["IsReadOnly"]; }
    set { ViewState["IsReadOnly"] = value; }
  }
  protected bool CanEditAccounts
  {
    get { return ViewState["CanEditAccounts"] == null ? false : (bool)ViewState["CanEditAccounts"]; }
    set { ViewState["CanEditAccounts"] = value; }
  }
  protected bool CanAddAccount
  {
    get { return ViewState["CanAddAccount"] == null ? false : (bool)ViewState["CanAddAccount"]; }
    set { ViewState["CanAddAccount"] = value; }
  }
  protected bool IsEditing
  {
    get { return ViewState["IsEditing"] == null ? false : (bool)ViewState["IsEditing"]; }
    set { ViewState["IsEditing"] = value; }
  }
  /// <summary>
  /// Kept in session rather than ViewState, under a key built from ClientID, so two instances of
  /// the control do not share an item.
  /// </summary>
  protected X9ItemClient X9Item
  {
    get { return Session[ClientID + "_X9Item"] as X9ItemClient; }
    set { Session[ClientID + "_X9Item"] = value; }
  }
  protected ItemDetail ItemDetail
  {
    get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
    set { Session[ClientID + "_ItemDetail"] = value; }
  }
  protected BusinessUnit BusinessUnit
  {
    get { return Session[ClientID + "_BusinessUnit"] as BusinessUnit; }
    set { Session[ClientID + "_BusinessUnit"] = value; }
  }
  /// <summary>
  /// Zero when there is no detail or no amount. The AmountToDebitTotal validator compares the sum
  /// of the debits against this value.
  /// </summary>
  protected decimal ItemAmount
  {
    get { return ItemDetail == null ? 0 : ItemDetail.ItemAmount ?? 0; }
  }
  protected bool HasAccounts
  {
    get { return CachedAccounts != null && CachedAccounts.Any(); }
  }
  /// <summary>
  /// True only with two or more member accounts.
  /// </summary>
  protected bool HasMultipleMemberAccounts
  {
    get { return CachedMemberAccounts != null && CachedMemberAccounts.Count > 1; }
  }

  protected bool IsRedeposit
  {
    get { return ItemDetail == null ? false : ItemDetail.ItemStatus == EItemStatus.Redeposits; }
  }
  protected bool HasDispositionableAccounts
  {
    get { return CachedAccounts != null && BusinessUnit != null && CachedAccounts.Any(a => CanDispositionAccount(a)); }
  }
  /// <summary>
  /// Picks the business-unit sub-queue whose status equals the item's status and returns that
  /// queue's default, or null when no queue matches. It must not be read before DisplayAccounts has
  /// set both BusinessUnit and ItemDetail.
  /// </summary>
  protected ECloseStatus? DefaultCloseStatus
  {
    get
    {
      var defaultCloseStatus = BusinessUnit.SubQueues.FirstOrDefault(q => q.EItemStatus == ItemDetail.ItemStatus);
      return defaultCloseStatus == null ? (ECloseStatus?)null : defaultCloseStatus.DefaultCloseStatus;
    }
  }
  /// <summary>
  /// Looked up again on every read. SaveAccountChanges uses it to decide which accounts may carry a
  /// fee.
  /// </summary>
  protected string SavingsAndCheckingAccountType
  {
    get
    {
      var bu = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
      return bu.AccountType;
    }
  }
  /// <summary>
  /// The getter stores an empty list on first read, so callers get a list even after the setter was
  /// given null.
  /// </summary>
  protected IList<AccountDto> CachedAccounts
  {
    get
    {
      if (Session[ClientID + "CachedAccounts"] == null)
        Session[ClientID + "CachedAccounts"] = new List<AccountDto>();
      return Session[ClientID + "CachedAccounts"] as IList<AccountDto>;
    }
    set { Session[ClientID + "CachedAccounts"] = value; }
  }
  protected IList<ItemMemberAccountInfo> CachedMemberAccounts
  {
    get
    {
      if (Session[ClientID + "CachedMemberAccounts"] == null)
        Session[ClientID + "CachedMemberAccounts"] = new List<ItemMemberAccountInfo>();
      return Session[ClientID + "CachedMemberAccounts"] as IList<ItemMemberAccountInfo>;
    }
    set { Session[ClientID + "CachedMemberAccounts"] = value; }
  }
  /// <summary>
  /// Existing accounts that the user removed. They are deleted from the service at save time, and
  /// ReloadAccounts clears the list.
  /// </summary>
  protected IList<AccountDto> AccountsToDelete
  {
    get
    {
      if (Session[ClientID + "AccountsToDelete"] == null)
        Session[ClientID + "AccountsToDelete"] = new List<AccountDto>();
      return Session[ClientID + "AccountsToDelete"] as IList<AccountDto>;
    }
    set { Session[ClientID + "AccountsToDelete"] = value; }
  }
  protected bool ItemIsOpen
  {
    get { return ItemDetail != null && !ItemDetail.IsClosed.GetValueOrDefault(); }
  }

  /// <summary>
  /// Combo items keyed by each combo's ClientID, saved at data binding so that prerender can
  /// restore the option attributes.
  /// </summary>
  protected Dictionary<string, ListItemCollection> AccountNumberCombosListItems
  {
    get
    {
      if (Session[ClientID + "_AccountNumberCombosListItems"] == null)
        Session[ClientID + "_AccountNumberCombosListItems"] = new Dictionary<string, ListItemCollection>();
      return (Dictionary<string, ListItemCollection>)Session[ClientID + "_AccountNumberCombosListItems"];
    }
  }
  
  
  /// <summary>
  /// Entry point for the host. CanAddAccount also needs edit permission; for example
  /// canEditAccounts false with canAddAccount true gives false. Any failure, including a null
  /// itemDetail, is shown in the panel instead of being thrown.
  /// </summary>
  public void DisplayAccounts(X9ItemClient item, ItemDetail itemDetail, bool readOnly, bool canEditAccounts, bool canAddAccount)
  {
    try
    {
      IsReadOnly = readOnly;
      CanEditAccounts = canEditAccounts;
      CanAddAccount = canEditAccounts && canAddAccount;
      X9Item = item;
      ItemDetail = itemDetail;
      
      // A missing category id becomes 0 through GetValueOrDefault.
      BusinessUnit = X9Settings.GetBusinessUnit(itemDetail.ItemCategoryID.GetValueOrDefault());
      
      // The panel is reset and the caches are refilled here, but the rows are bound only when the
      // panel raises its content-load event.
      ucAjaxCollapsiblePanel.ResetContent();
      ReloadAccounts();      
    }
    catch (Exception e)
    {
      OnError("Error initializing accounts panel.", e);
    }
  }


  /// <summary>
  /// Returns true at once when the panel content was never loaded, since nothing can have been
  /// edited. With saveTargetCloseStatusesOnly set, only the disposition drop-downs are read back
  /// from the form.
  /// </summary>
  public bool SaveAccountChanges(bool saveTargetCloseStatusesOnly = false)
  {
    try
    {
      if (!ucAjaxCollapsiblePanel.ContentLoaded)
      {
        return true;
      }

      // The sync must come before validation, because the server validators read CachedAccounts
      // rather than the posted controls.
      SyncCachedAccounts(saveTargetCloseStatusesOnly);
      
      Page.Validate("Account");
      
      if (!Page.IsValid)
      {
        return false;
      }
      
      txtAmountToDebitTotal.ForeColor = System.Drawing.Color.Black;

      var success = true;

      // Only removed accounts whose split is still NotClosed are deleted; the others in the list
      // are left untouched.
      foreach (var accountToDelete in AccountsToDelete.Where(a => a.SplitCloseStatus == ECloseStatus.NotClosed))
        X9Item.DeleteAccount(accountToDelete.OriginalAccountNumber, accountToDelete.AccountType);

      // The loop stops at the first service failure. Accounts sent before it stay saved, and
      // because success is false the reload is skipped, so the form keeps the user's edits.
      foreach (var account in CachedAccounts)
      {
        // An existing account is sent to the service only when its chosen disposition differs from
        // its split close status; the service reopens the split of any account sent with one.
        if (!account.IsNew && account.TargetCloseStatus == account.SplitCloseStatus)
          continue;

        var ws = Globals.GetService();
        var user = new ClrUser { UserID = Globals.CurrentUser.UserID };
        var itemIdentifier = new ClrItemIdentifier { ReturnItemID = X9Item.ItemIdentifier.ReturnItemID };
        
        // Amounts come from the edit text through Convert.ToDecimal. Text that does not parse
        // throws, and the catch below reports it.
        var accountInfo = new ClrAccountInfo
        {
          RRN = ItemDetail.RRN, 
          ItemCategoryID = ItemDetail.ItemCategoryID.GetValueOrDefault(), 
          OriginalDate = ItemDetail.CashLetterBusinessDate.GetValueOrDefault(), 
          ChannelName = ItemDetail.ItemChannelShortName, 
          Account = account.AccountNumber, 
          Amount = Convert.ToDecimal(account.DebitAmountEdit), 
          FeeAmount = Convert.ToDecimal(account.FeeAmountEdit), 
          TargetCloseStatus = account.TargetCloseStatus == null ? (int?)null : (int)account.TargetCloseStatus, 
          ChargedOffStatus = account.ChargedOffStatus == null ? (int?)null : (int)account.ChargedOffStatus,
          DepositDate = ItemDetail.DepositDate, 
          CheckAccount = ItemDetail.AccountNumber, 
          CheckNumber = ItemDetail.CheckNumber, 
          SequenceNum = ItemDetail.SequenceNum, 
          ReturnReasonCode = ItemDetail.ReturnReasonChar, 
          AccountType = account.AccountType, 
          AccountSubType = account.AccountSubType,
          BankName = ItemDetail.PrimaryAccount.BankName
        };

        // If account type is not savings or checking, do not send a fee amount to be saved
        var accountTypeInfo = CachedMemberAccounts.SingleOrDefault(a => a.AccountNum == accountInfo.Account && a.AccountType == accountInfo.AccountType);
        // The fee is sent only for the savings-and-checking account type. For example, a member
        // account of another type with 5.00 entered is sent with a fee of 0. An account number
        // that is not in the member list keeps the fee as entered.
        if (accountTypeInfo != null && accountTypeInfo.AccountType != SavingsAndCheckingAccountType)
        {
          accountInfo.FeeAmount = 0;
        }

        // If account type does not match the BU's type, do not pass a target close status (so that account will not be closed)
        // ADX item should never close saving accounts
        if (accountTypeInfo != null && 
            accountTypeInfo.AccountType != BusinessUnit.AccountType &&
            X9Settings.IsValidAccountType(accountTypeInfo.AccountType))
        {
          // A valid account type other than the business unit's own type gets no target status, so
          // that account stays open while the others are dispositioned.
          accountInfo.TargetCloseStatus = null;
        }

        if (account.IsNew)
        {
          var result = ws.AddItemAccount(user, itemIdentifier, accountInfo);
          // SuccessButReportMessage (the service's answer to an added or updated account) counts as
          // success.
          if (result.ReturnCode == ClrReturnCode.Success || result.ReturnCode == ClrReturnCode.SuccessButReportMessage)
          {
            // Cleared so that the cached row is now treated as an existing account.
            account.IsNew = false;
          }
          else
          {
            OnError(result.ReturnCode + " " + result.Message);
            success = false;
            break;
          }
        }
        else
        {
          // ChangeAccountNum is true when the user picked a number other than the one that was
          // loaded.
          accountInfo.ItemAccountID = account.ItemAccountID;
          accountInfo.ChangeAccountNum = account.OriginalAccountNumber != account.AccountNumber;

          var result = ws.UpdateItemAccount(user, itemIdentifier, accountInfo);
          if (result.ReturnCode == ClrReturnCode.Success || result.ReturnCode == ClrReturnCode.SuccessButReportMessage)
          {
            account.IsNew = false;
          }
          else
          {
            OnError(result.ReturnCode + " " + result.Message);
            success = false;
            break;
          }
        }
      }

      // Reloading reads the saved state back from the service, giving new rows their ids and
      // statuses, and NumAccounts then follows the reloaded count.
      if (success)
      {
        IsEditing = false;
        ReloadAccounts();
        RebindAccounts();

        ItemDetail.NumAccounts = CachedAccounts.Count;

        if (AccountsUpdated != null)
          AccountsUpdated(this, EventArgs.Empty);
      }

      // Validation failures, service failures and exceptions return false.
      return success;
    }
    catch (Exception ex)
    {
      // A connection failure is recognised only by the exception's message text; any other
      // exception is logged with its detail.
      if (ex.Message.Contains("No connection") || ex.Message.Contains("actively refused"))
        OnError("Service is down. Cannot add accounts at this time.");
      else
        OnError("Unknown error saving accounts.", ex);
      return false;
    }
  }
  
  
  protected override void OnLoad(EventArgs e)
  {
    base.OnLoad(e);

    // Registered under a fixed key, so the script include appears once per page even if several
    // loads register it.
    Page.ClientScript.RegisterClientScriptInclude(
      "ItemAccounts.js",
      VirtualPathUtility.ToAbsolute("~/js/ItemAccounts.js"));
  }
  
  
  /// <summary>
  /// Raised when the collapsible panel loads its content; the accounts are fetched and bound only
  /// at that point.
  /// </summary>
  protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
  {
    ReloadAccountsGrid();
  }
  /// <summary>
  /// The close button in the header row is registered as a full postback control, so its click
  /// posts the whole page instead of a partial update.
  /// </summary>
  protected void rptAccounts_OnItemCreated(object sender, RepeaterItemEventArgs e)
  {
    if (e.Item.ItemType != ListItemType.Header)
      return;

    var scriptManager = ScriptManager.GetCurrent(Page);
    var childControl = e.Item.FindControl("btnCloseAccounts");
    if (scriptManager != null && childControl != null)
      scriptManager.RegisterPostBackControl(childControl);
  }
  /// <summary>
  /// Fills each data row's account combo and disposition list. The combo's item positions match
  /// CachedMemberAccounts because the member accounts are added first and in order.
  /// </summary>
  protected void rptAccounts_OnItemDataBound(object sender, RepeaterItemEventArgs e)
  {
    if (e.Item.ItemType != ListItemType.Item && e.Item.ItemType != ListItemType.AlternatingItem)
      return;

    var currentAccountDto = (AccountDto)e.Item.DataItem;
    var cmbAccountNumber = (ComboBox)e.Item.FindControl("cmbAccountNumber");
    var ddlTargetCloseStatus = (DropDownList)e.Item.FindControl("ddlTargetCloseStatus");

    // Populate account number combo
    
    foreach (var accountInfo in CachedMemberAccounts)
    {
      var accountNumberItem = new ListItem
      {
        Text = accountInfo.AccountNum,
        Value = accountInfo.AccountNum,
        Selected = false,
      };

      // For type S, subtype R and number 123 the text is "S/R - 123"; without a subtype it is "S -
      // 123".
      if (!string.IsNullOrEmpty(accountInfo.AccountSubType))
      {
        accountNumberItem.Text = accountInfo.AccountType + "/" + accountInfo.AccountSubType + " - " + accountInfo.AccountNum;
      }
      else
      {
        accountNumberItem.Text = accountInfo.AccountType + " - " + accountInfo.AccountNum;
      }
      
      // The type and subtype travel on the option as attributes; cmbAccountNumber_OnPreRender
      // reapplies them after a postback.
      accountNumberItem.Attributes.Add("AccountType", accountInfo.GetAccountTypeWithFallback());
      accountNumberItem.Attributes.Add("AccountSubType", accountInfo.AccountSubType);

      cmbAccountNumber.Items.Add(accountNumberItem);
    }

    if (!string.IsNullOrWhiteSpace(currentAccountDto.AccountNumber))
    {
      // A match needs both the number and the type. The same number with another type falls to the
      // else branch and gets its own appended option.
      if (CachedMemberAccounts.Any(a => a.AccountNum == currentAccountDto.AccountNumber && a.AccountType == currentAccountDto.AccountType))
      {
        cmbAccountNumber.SelectedIndex = CachedMemberAccounts.IndexOf(
          CachedMemberAccounts.First(a => a.AccountNum == currentAccountDto.AccountNumber && a.AccountType == currentAccountDto.AccountType));
      }
      else
      {
        // An account number that is not among the member accounts, such as one typed by hand, is
        // added as an extra selected option so the row still shows it.
        var otherAccountNumberItem = new ListItem
        {
          Text = currentAccountDto.AccountNumber,
          Value = currentAccountDto.AccountNumber,
          Selected = true,
        };
        otherAccountNumberItem.Attributes.Add("AccountType", currentAccountDto.AccountType);
        otherAccountNumberItem.Attributes.Add("AccountSubType", currentAccountDto.AccountSubType);

        cmbAccountNumber.Items.Add(otherAccountNumberItem);
      }
    }
    
    // Populate disposition combo
    
    ddlTargetCloseStatus.DataSource = BusinessUnit.CloseStatuses;
    ddlTargetCloseStatus.DataTextField = "text";
    ddlTargetCloseStatus.DataValueField = "Id";
    ddlTargetCloseStatus.DataBind();

    // The selection is taken in this order: the account's own target status, then the default for
    // the item's queue, then a blank first entry.
    var targetCloseStatusMatchFound = false;
    if (currentAccountDto.TargetCloseStatus.HasValue)
    {
      var defaultCloseStatusIndex = BusinessUnit.CloseStatuses.ToList()
        .IndexOf(
          BusinessUnit
            .CloseStatuses
            .FirstOrDefault(s => s.id == (int)currentAccountDto.TargetCloseStatus.Value));
      // When no status has the id, FirstOrDefault yields null and IndexOf returns -1, so the code
      // falls through to the queue default.
      if (defaultCloseStatusIndex >= 0)
      {
        ddlTargetCloseStatus.SelectedIndex = defaultCloseStatusIndex;
        targetCloseStatusMatchFound = true;
      }
    }
    if (!targetCloseStatusMatchFound)
    {
      if (DefaultCloseStatus.HasValue)
      {
        var defaultCloseStatusIndex = BusinessUnit.CloseStatuses.ToList()
          .IndexOf(
            BusinessUnit
              .CloseStatuses
              .FirstOrDefault(s => s.id == (int)DefaultCloseStatus.Value));
        if (defaultCloseStatusIndex >= 0)
        {
          ddlTargetCloseStatus.SelectedIndex = defaultCloseStatusIndex;
          targetCloseStatusMatchFound = true;
        }
      }
    }
    if (!targetCloseStatusMatchFound)
    {
      // The blank entry has an empty value, which SyncCachedAccounts later reads as no target
      // status.
      ddlTargetCloseStatus.Items.Insert(0, string.Empty);
      ddlTargetCloseStatus.SelectedIndex = 0;
    }

    // We need to store the items for use during the prerender event, since the postback will erase this list
    // , and then the comboBox will be empty.
    AccountNumberCombosListItems[cmbAccountNumber.ClientID] = cmbAccountNumber.Items;
  }
  /// <summary>
  /// Restores the option attributes by position from the items saved at binding time. The loop is
  /// bounded by the shorter list, so extra items get no attributes. The current items are then
  /// stored for the next prerender.
  /// </summary>
  protected void cmbAccountNumber_OnPreRender(object sender, EventArgs e)
  {
    var cmb = (ComboBox)sender;

    if (!AccountNumberCombosListItems.ContainsKey(cmb.ClientID))
      return;

    // The postback erases the items in the list, so we must apply the attributes during the prerender event, using the stored list.
    var list = AccountNumberCombosListItems[cmb.ClientID];
    for (var i = 0; i < list.Count && i < cmb.Items.Count; i++)
    {
      cmb.Items[i].Attributes["AccountType"] = list[i].Attributes["AccountType"];
      cmb.Items[i].Attributes["AccountSubType"] = list[i].Attributes["AccountSubType"];
    }

    AccountNumberCombosListItems[cmb.ClientID] = cmb.Items;
  }
  
  
  /// <summary>
  /// Syncing first keeps what the user had typed in the rows through the rebind into edit mode.
  /// </summary>
  protected void lnkEdit_OnClick(object sender, EventArgs e)
  {
    SyncCachedAccounts();
    IsEditing = true;
    
    RebindAccounts();
  }
  /// <summary>
  /// Cancel discards the edits: the reload replaces the cache from the service and empties
  /// AccountsToDelete.
  /// </summary>
  protected void btnCancel_OnClick(object sender, EventArgs e)
  {
    IsEditing = false;

    ReloadAccounts();
    RebindAccounts();
  }
  

  #region Custom Validators (Server)
  protected void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
  {
    args.IsValid = Validation.IsValidMicr(args.Value);
  }
  protected void Amount_OnServerValidate(object source, ServerValidateEventArgs args)
  {
    args.IsValid = Validation.IsValidAmount(args.Value, true);
  }
  protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
  {
    args.IsValid = Validation.IsSqlSafe(args.Value);
  }
  /// <summary>
  /// The debit amounts in the cache must add up to exactly ItemAmount. For an item of 100.00,
  /// debits of 60.00 and 40.00 pass, while 60.00 and 30.00 fail.
  /// </summary>
  protected void AmountToDebitTotal_OnServerValidate(object source, ServerValidateEventArgs args)
  {
    try
    {
      args.IsValid = CachedAccounts.Sum(a => Convert.ToDecimal(a.DebitAmountEdit)) == ItemAmount;
    }
    catch (Exception)
    {
      // If we could not parse the debit amount option to decimal, then it has already generated a postable validation error.
      // In that case, just return the result as valid.
      args.IsValid = true;
    }
  }
  
  /// <summary>
  /// Each row's number and type are joined into one key. Any repeated key makes the distinct count
  /// smaller than the row count, and the check fails.
  /// </summary>
  protected void SingleAccountAndTypeUsage_OnServerValidate(object source, ServerValidateEventArgs args)
  {
    args.IsValid = CachedAccounts.Select(a => a.AccountNumber + a.AccountType).Distinct().Count() == CachedAccounts.Count();
  }
  #endregion
  
  
  protected void lnkAddAccount_OnClick(object sender, EventArgs e)
  {
    SyncCachedAccounts();
    // A new row is appended at the end and starts with the queue's default disposition.
    CachedAccounts.Add(new AccountDto { TargetCloseStatus = DefaultCloseStatus });

    RebindAccounts();
  }
  /// <summary>
  /// The row index comes from the button's CommandArgument and is used directly as the position in
  /// CachedAccounts. A new row is simply dropped; an existing one is queued for deletion when the
  /// changes are saved.
  /// </summary>
  protected void lnkRemoveAccount_OnClick(object sender, ImageClickEventArgs e)
  {
    SyncCachedAccounts();
    var index = Convert.ToInt32(((ImageButton)sender).CommandArgument);
    var account = CachedAccounts[index];
    if (!account.IsNew)
      AccountsToDelete.Add(account);

    CachedAccounts.RemoveAt(index);

    RebindAccounts();
  }
  protected void btnCloseAccounts_OnClick(object sender, EventArgs e)
  {
    if (CloseClicked != null)
      CloseClicked(this, EventArgs.Empty);
  }
  protected void btnSave_OnClick(object sender, EventArgs e)
  {
    SaveAccountChanges();
  }


  #region Helper Methods
  /// <summary>
  /// Only errors that come with an exception are written to the database log. Every message is
  /// shown in the panel.
  /// </summary>
  private void OnError(string message, Exception ex = null)
  {
    if (ex != null)
    {
      message = message + " Error: " + ex.Message;
      new DBLogger("Item Detail - Accounts").LogErrorMessage(ex, message);
    }

    ucAjaxCollapsiblePanel.ShowError(message);
  }
  
  /// <summary>
  /// False for new accounts and when there is at most one account. Otherwise the account is
  /// compared with the detail's current account by both number and type.
  /// </summary>
  protected bool IsCurrentActiveAccount(AccountDto account)
  {
    if (account.IsNew)
      return false;
    if (CachedAccounts == null || CachedAccounts.Count <= 1)
      return false;
    
    // ItemDetail is the one shown when the item was opened: an item opened with no accounts has a
    // blank CurrentAccount (no number, no type) until it is opened again.
    return ItemDetail.CurrentAccount.AccountNum == account.AccountNumber &&
           ItemDetail.CurrentAccount.AccountType == account.AccountType;
  }
  /// <summary>
  /// The item must be NotClosed and not a redeposit. When the business unit has an account type, an
  /// account with a valid type, or any account outside the savings-and-checking category, must then
  /// match that type unless the item status is Presented. Every other case allows a disposition.
  /// </summary>
  protected bool CanDispositionAccount(AccountDto account)
  {
    if (ItemDetail.CloseStatus != ECloseStatus.NotClosed || ItemDetail.CloseStatus == null)
      return false;
    
    if (ItemDetail.ItemStatus == EItemStatus.Redeposits)
    {
      return false;
    }

    if (!string.IsNullOrWhiteSpace(BusinessUnit.AccountType))
    {
      // If account is valid type, or "O", OR queue is not "SC"
      //
      if (X9Settings.IsValidAccountType(account.AccountType) ||
          BusinessUnit.ItemCategoryID != X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID)
      {
        // If queue is not debit, then only dispo item if the account type matches the queue account type
        if (ItemDetail.ItemStatus != EItemStatus.Presented)
        {
          return account.AccountType == BusinessUnit.AccountType;
        }
      }
    }

    return true;
  }


  /// <summary>
  /// Used on content load; any failure while loading or binding is shown in the panel.
  /// </summary>
  private void ReloadAccountsGrid()
  {
    try
    {
      ReloadAccounts();
      RebindAccounts();      
    }
    catch (Exception e)
    {
      OnError("Error loading/binding item accounts.", e);
    }
  }
  /// <summary>
  /// debugMessage holds the last stage reached, so the logged error names the failing step. The
  /// exception is rethrown for the caller to show.
  /// </summary>
  private void ReloadAccounts()
  {
    var logger = new DBLogger();
    string debugMessage = "";

    try
    {
      debugMessage = "Before X9Item.GetAccounts";
      var accounts = X9Item.GetAccounts(
        new List<EItemDetailField>
        {
          EItemDetailField.MakerName,
          EItemDetailField.AccountDefaultinfo,
          EItemDetailField.AccountDefaultinfo, // Show subtype on dialog
        });

      CachedAccounts = accounts
        .Select(a => new AccountDto(a))
        .ToList();

      debugMessage = "After X9Item.GetAccounts";

      if (AccountsToDelete != null) AccountsToDelete.Clear();

      debugMessage = "Before CachedMemberAccounts query";
      // This raw data does not contain extra info such as fees and offset account designation, only readonly info
      // We will use this data to draw combo values
      CachedMemberAccounts = new X9Query(Globals.ConnectionString)
        .GetItemMemberAccounts(X9Item.ItemIdentifier);
      debugMessage = "Before CachedMemberAccounts sort";
      // Sorted by type, using the type's fallback, then by number. This order sets the combo
      // positions that rptAccounts_OnItemDataBound relies on for SelectedIndex.
      CachedMemberAccounts = CachedMemberAccounts.OrderBy(a => a.GetAccountTypeWithFallback()).ThenBy(a => a.AccountNum).ToList();

      // The stored combo items belong to the old rows, so they are dropped before the rows are
      // rebuilt.
      AccountNumberCombosListItems.Clear();
    }
    catch (Exception ex) {
      logger.LogErrorMessage(ex, "Error reloading accounts. " + debugMessage);
      throw;
    }
  }
  /// <summary>
  /// Binding the container binds the repeater along with any other data expressions inside it. The
  /// no-accounts row is shown when the cache is empty.
  /// </summary>
  private void RebindAccounts()
  {
    rptAccounts.DataSource = CachedAccounts;
    rowNoAccounts.Visible = CachedAccounts == null || !CachedAccounts.Any();
    pnlAccountsGridContainer.DataBind();
  }
  /// <summary>
  /// Repeater rows are paired with cache entries by position, so the row order must match the cache
  /// order from the last bind.
  /// </summary>
  private void SyncCachedAccounts(bool syncTargetCloseStatusOnly = false)
  {
    if (_cachedAccountsSynced)
    {
      return;
    }
    
    // When Cached account gets partially syned, remember the state, so we don't mess it up with repeated syncs during the panel events chain
    // Example, Close clicked in Dialog -> csRptCloseAccount (dialog handler)
    // -> SaveAccountChanges (dialog) 
    // -> SaveAccountChanges (accts)
    // -> SyncCachedAccounts (accounts control does not know account changes were saved alwready, sets left side amounts equal to right side amounts)
    // ... which also passes wrong values to the ADX web service

    var index = 0;
    // With an empty cache the method returns before setting the flag, so a later call in the same
    // request still syncs.
    if (CachedAccounts == null || CachedAccounts.Count == 0)
      return;
    if (rptAccounts == null)
      return;

    foreach (RepeaterItem item in rptAccounts.Items)
    {
      // Rows beyond the cache length are skipped instead of adding new entries.
      if (index >= CachedAccounts.Count)
        continue;

      var cmbAccountNumber = (ComboBox)item.FindControl("cmbAccountNumber");
      var txtDebitAmount = (TextBox)item.FindControl("txtDebitAmount");
      var txtFeeAmount = (TextBox)item.FindControl("txtFeeAmount");
      var hdnAccountType = (HiddenField)item.FindControl("hdnAccountType");
      var hdnAccountSubType = (HiddenField)item.FindControl("hdnAccountSubType");
      var cbxChargedOff = (CheckBox)item.FindControl("cbxChargedOff");
      var ddlTargetCloseStatus = (DropDownList)item.FindControl("ddlTargetCloseStatus");

      if (!syncTargetCloseStatusOnly)
      {
        CachedAccounts[index].AccountNumber = cmbAccountNumber.Text;
        CachedAccounts[index].DebitAmountEdit = txtDebitAmount.Text;
        CachedAccounts[index].FeeAmountEdit = txtFeeAmount.Text;
        CachedAccounts[index].ChargedOffStatus = cbxChargedOff.Checked ? EChargedOffStatus.ChargedOff : EChargedOffStatus.NotChargedOff;

        // Blank hidden fields leave the loaded type and subtype in place.
        if (hdnAccountType != null && !string.IsNullOrWhiteSpace(hdnAccountType.Value))
        {
          CachedAccounts[index].AccountType = hdnAccountType.Value;
        }
        if (hdnAccountSubType != null && !string.IsNullOrWhiteSpace(hdnAccountSubType.Value))
        {
          CachedAccounts[index].AccountSubType = hdnAccountSubType.Value;
        }
      }
      
      // A hidden drop-down, or the blank entry, sets no target status; otherwise the selected
      // value is cast to ECloseStatus.
      if (!string.IsNullOrWhiteSpace(ddlTargetCloseStatus.SelectedValue) && ddlTargetCloseStatus.Visible)
        CachedAccounts[index].TargetCloseStatus = (ECloseStatus)Convert.ToInt32(ddlTargetCloseStatus.SelectedValue);
      else
        CachedAccounts[index].TargetCloseStatus = null;

      index++;
    }

    // Set only after a full pass over the rows.
    _cachedAccountsSynced = true;
  }
  #endregion
}
