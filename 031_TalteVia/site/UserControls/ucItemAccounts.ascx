<%@ Control Language="C#" Inherits="ucItemAccounts" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Accounts</HeaderTemplate>
<ContentTemplate>
<asp:Panel ID="pnlAccountsGridContainer" runat="server"></asp:Panel>
<table><tr id="rowNoAccounts" runat="server"><td></td></tr></table>
<asp:Repeater ID="rptAccounts" runat="server" OnItemCreated="rptAccounts_OnItemCreated" OnItemDataBound="rptAccounts_OnItemDataBound"><ItemTemplate>
    <asp:Button ID="btnCloseAccounts" runat="server" Text="CloseAccounts" />
    <asp:CheckBox ID="cbxChargedOff" runat="server" />
    <act:ComboBox ID="cmbAccountNumber" runat="server"></act:ComboBox>
    <asp:DropDownList ID="ddlTargetCloseStatus" runat="server" />
    <asp:HiddenField ID="hdnAccountSubType" runat="server" />
    <asp:HiddenField ID="hdnAccountType" runat="server" />
    <asp:TextBox ID="txtDebitAmount" runat="server" />
    <asp:TextBox ID="txtFeeAmount" runat="server" />
</ItemTemplate></asp:Repeater>
<asp:TextBox ID="txtAmountToDebitTotal" runat="server" />
<asp:Button ID="btnCancel" runat="server" OnClick="btnCancel_OnClick" Text="Cancel" />
<asp:Button ID="btnCloseAccounts" runat="server" OnClick="btnCloseAccounts_OnClick" Text="CloseAccounts" />
<asp:Button ID="btnSave" runat="server" OnClick="btnSave_OnClick" Text="Save" />
<asp:LinkButton ID="lnkAddAccount" runat="server" OnClick="lnkAddAccount_OnClick" Text="AddAccount" />
<asp:LinkButton ID="lnkEdit" runat="server" OnClick="lnkEdit_OnClick" Text="Edit" />
<asp:ImageButton ID="lnkRemoveAccount" runat="server" OnClick="lnkRemoveAccount_OnClick" />
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
