<%@ Control Language="C#" Inherits="ucItemAddendums" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<asp:GridView ID="grdAddendumRecords" runat="server" AutoGenerateColumns="true"></asp:GridView>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent" />
