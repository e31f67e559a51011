<%@ Control Language="C#" Inherits="ucItemClearingHistory" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<asp:GridView ID="grdClearingHistory" runat="server" AutoGenerateColumns="true"></asp:GridView>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent" />
