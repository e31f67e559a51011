<%@ Control Language="C#" Inherits="ucBrowseItems" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:Button ID="btnRefresh" runat="server" OnRefreshButtonClicked="btnRefresh_RefreshButtonClicked" Text="Refresh" />
<asp:DropDownList ID="ddlPageSize" runat="server" OnSelectedIndexChanged="ddlPageSize_SelectedIndexChanged" AutoPostBack="true" />
<x9:PagingGridView ID="grdMatches" runat="server" OnRowCommand="grdMatches_OnRowCommand" OnPageIndexChanging="grdMatches_PageIndexChanging" OnRowDataBound="grdMatches_RowDataBound" OnSelectedIndexChanged="grdMatches_SelectedIndexChanged" AutoPostBack="true" AllowPaging="true" AutoGenerateColumns="true"><Columns><asp:TemplateField><ItemTemplate>
    <input type="button" id="btnSave" runat="server" />
    <input type="button" id="btnStatus" runat="server" />
    <asp:DropDownList ID="ddlReasons" runat="server" />
    <asp:DropDownList ID="ddlStatus" runat="server" />
    <asp:TextBox ID="hdnID" runat="server" />
    <asp:Image ID="imgReasonError" runat="server" />
    <asp:Image ID="imgRoutingError" runat="server" />
    <asp:Image ID="imgStatus" runat="server" />
    <asp:Label ID="lblReason" runat="server" />
    <asp:Label ID="lblRoutingNum" runat="server" />
    <asp:Label ID="lblStatus" runat="server" />
    <asp:TextBox ID="txtRoutingNum" runat="server" />
</ItemTemplate></asp:TemplateField></Columns></x9:PagingGridView>
<asp:Panel ID="pnlPageSizeSelector" runat="server"></asp:Panel>
<asp:Panel ID="pnlStatusFilter" runat="server"></asp:Panel>
<asp:RadioButtonList ID="rblStatus" runat="server" OnSelectedIndexChanged="rblStatus_SelectedIndexChanged" AutoPostBack="true" />
