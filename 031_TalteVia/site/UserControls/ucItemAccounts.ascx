<%@ Control Language="C#" Inherits="ucItemAccounts" %>
<%@ Import Namespace="System.Linq" %>
<%@ Import Namespace="MelsaRia.X9SQL" %>
<%@ Import Namespace="MelsaRia.X9SQL.DTOs" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Accounts</HeaderTemplate>
<ContentTemplate>
<asp:Panel ID="pnlAccountsGridContainer" runat="server">
<table>
<asp:Repeater ID="rptAccounts" runat="server" OnItemCreated="rptAccounts_OnItemCreated" OnItemDataBound="rptAccounts_OnItemDataBound">
<HeaderTemplate>
  <tr><th>Account</th><th>Debit</th><th>Fee</th><th>Charged Off</th><th>Status</th>
    <th><asp:Button ID="btnCloseAccounts" runat="server" OnClick="btnCloseAccounts_OnClick" Text="Close Accounts" CausesValidation="false"
      Visible='<%# HasDispositionableAccounts && !IsEditing && !IsReadOnly %>' /></th></tr>
</HeaderTemplate>
<ItemTemplate>
  <tr>
    <td><act:ComboBox ID="cmbAccountNumber" runat="server" Enabled='<%# IsEditing %>' OnPreRender="cmbAccountNumber_OnPreRender"
          onchange="itemAccounts_setType(this)" />
      <asp:HiddenField ID="hdnAccountType" runat="server" Value='<%# Eval("AccountType") %>' />
      <asp:HiddenField ID="hdnAccountSubType" runat="server" Value='<%# Eval("AccountSubType") %>' />
      <%# IsCurrentActiveAccount((AccountDto)Container.DataItem) ? "(current)" : "" %></td>
    <td><asp:TextBox ID="txtDebitAmount" runat="server" Text='<%# Eval("DebitAmountEdit") %>' Enabled='<%# IsEditing %>' />
      <asp:CustomValidator ID="cvDebitAmount" runat="server" ControlToValidate="txtDebitAmount" ValidationGroup="Account" OnServerValidate="Amount_OnServerValidate" ErrorMessage="Enter a valid debit amount" Display="Dynamic" /></td>
    <td><asp:TextBox ID="txtFeeAmount" runat="server" Text='<%# Eval("FeeAmountEdit") %>' Enabled='<%# IsEditing %>' />
      <asp:CustomValidator ID="cvFeeAmount" runat="server" ControlToValidate="txtFeeAmount" ValidationGroup="Account" OnServerValidate="Amount_OnServerValidate" ErrorMessage="Enter a valid fee amount" Display="Dynamic" /></td>
    <td><asp:CheckBox ID="cbxChargedOff" runat="server" Enabled='<%# IsEditing %>' Checked='<%# (EChargedOffStatus?)Eval("ChargedOffStatus") == EChargedOffStatus.ChargedOff %>' /></td>
    <td><asp:DropDownList ID="ddlTargetCloseStatus" runat="server" Visible='<%# CanDispositionAccount((AccountDto)Container.DataItem) %>' />
      <%# Server.HtmlEncode((string)Eval("StatusText") ?? "") %></td>
    <td><asp:ImageButton ID="lnkRemoveAccount" runat="server" OnClick="lnkRemoveAccount_OnClick" CommandArgument='<%# Container.ItemIndex %>'
          AlternateText="Remove" ImageUrl="~/Images/Clear.gif" CausesValidation="false" Visible='<%# IsEditing && CanEditAccounts %>' /></td>
  </tr>
</ItemTemplate>
</asp:Repeater>
<tr id="rowNoAccounts" runat="server"><td colspan="6">No accounts</td></tr>
<tr><td>Total</td><td><asp:TextBox ID="txtAmountToDebitTotal" runat="server" ReadOnly="true" Text='<%# CachedAccounts.Sum(a => a.DebitAmount ?? 0m).ToString("F2") %>' />
  <asp:CustomValidator ID="cvAmountToDebitTotal" runat="server" ValidationGroup="Account" OnServerValidate="AmountToDebitTotal_OnServerValidate" ErrorMessage="The debit amounts must add up to the item amount" Display="Dynamic" />
  <asp:CustomValidator ID="cvSingleAccountAndTypeUsage" runat="server" ValidationGroup="Account" OnServerValidate="SingleAccountAndTypeUsage_OnServerValidate" ErrorMessage="Each account may be listed once" Display="Dynamic" /></td></tr>
</table>
<asp:LinkButton ID="lnkEdit" runat="server" OnClick="lnkEdit_OnClick" Text="Edit" CausesValidation="false" Visible='<%# !IsEditing && !IsReadOnly && CanEditAccounts && ItemIsOpen %>' />
<asp:LinkButton ID="lnkAddAccount" runat="server" OnClick="lnkAddAccount_OnClick" Text="Add Account" CausesValidation="false" Visible='<%# IsEditing && CanAddAccount %>' />
<asp:Button ID="btnSave" runat="server" OnClick="btnSave_OnClick" Text="Save" CausesValidation="false" Visible='<%# IsEditing %>' />
<asp:Button ID="btnCancel" runat="server" OnClick="btnCancel_OnClick" Text="Cancel" CausesValidation="false" Visible='<%# IsEditing %>' />
</asp:Panel>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
