<%@ Control Language="C#" Inherits="ucItemAddendums" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Addendums</HeaderTemplate>
<ContentTemplate>
<asp:GridView ID="grdAddendumRecords" runat="server" AutoGenerateColumns="true"></asp:GridView>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
