<%@ Control Language="C#" Inherits="ucBrowseDups" %>
<%@ Register TagPrefix="uc" TagName="RefreshButton" Src="~/UserControls/RefreshButton.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:Button ID="btnMark" runat="server" OnClick="btnMark_Click" Text="Mark" />
<asp:DropDownList ID="ddlReturnReasonAll" runat="server" />
<asp:Button ID="btnUnMark" runat="server" OnClick="btnUnMark_Click" Text="UnMark" />
<uc:RefreshButton ID="btnRefresh" runat="server" OnRefreshButtonClicked="btnRefresh_RefreshButtonClicked" />
<asp:Timer ID="timerProgress" runat="server" />
<asp:Button ID="btnCancel" runat="server" OnClick="btnCancel_Click" Text="Cancel" />
<asp:Label ID="lblProgress" runat="server" />
<asp:UpdatePanel ID="upanelProgress" runat="server" OnLoad="upanelProgress_Load"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Panel ID="pnlMarkAll" runat="server"></asp:Panel>
<asp:DropDownList ID="ddlPageSize" runat="server" OnSelectedIndexChanged="ddlPageSize_SelectedIndexChanged" AutoPostBack="true" />
<asp:Label ID="lblHeader" runat="server" />
<x9:PagingGridView ID="grdMatches" runat="server" OnRowCommand="grdMatches_OnRowCommand" OnPageIndexChanging="grdMatches_PageIndexChanging" OnRowDataBound="grdMatches_RowDataBound" OnSelectedIndexChanged="grdMatches_SelectedIndexChanged" AutoPostBack="true" AllowPaging="true" AutoGenerateColumns="true"><Columns><asp:TemplateField><ItemTemplate>
    <input type="button" id="btnSave" runat="server" />
    <input type="button" id="btnStatus" runat="server" />
    <asp:DropDownList ID="ddlReasons" runat="server" />
    <asp:TextBox ID="hdnID" runat="server" />
    <asp:Image ID="imgReasonError" runat="server" />
    <asp:Image ID="imgRoutingError" runat="server" />
    <asp:Label ID="lblDupStatus" runat="server" />
    <asp:Label ID="lblDupType" runat="server" />
    <asp:Label ID="lblItemID" runat="server" />
    <asp:Label ID="lblReason" runat="server" />
    <asp:Label ID="lblRoutingNum" runat="server" />
    <asp:Label ID="lblStatus" runat="server" />
    <asp:TextBox ID="txtRoutingNum" runat="server" />
</ItemTemplate></asp:TemplateField></Columns></x9:PagingGridView>
