<%@ Control Language="C#" Inherits="ucItemClearingHistory" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Clearing History</HeaderTemplate>
<ContentTemplate>
<asp:GridView ID="grdClearingHistory" runat="server" AutoGenerateColumns="true"></asp:GridView>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
