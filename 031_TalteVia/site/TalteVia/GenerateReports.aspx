<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.GenerateReports" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Daily and Monthly Reports</h2>
<asp:Panel ID="PanelTimeframe" runat="server">
Run for
<asp:DropDownList ID="ddlDaysAgo" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlDaysAgo_SelectedIndexChanged">
  <asp:ListItem Value="0">Today</asp:ListItem>
  <asp:ListItem Value="1">1 day ago</asp:ListItem>
  <asp:ListItem Value="2">2 days ago</asp:ListItem>
  <asp:ListItem Value="3">3 days ago</asp:ListItem>
  <asp:ListItem Value="4">4 days ago</asp:ListItem>
  <asp:ListItem Value="5">5 days ago</asp:ListItem>
  <asp:ListItem Value="6">6 days ago</asp:ListItem>
  <asp:ListItem Value="7">7 days ago</asp:ListItem>
</asp:DropDownList>
</asp:Panel>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server">The reports have been queued.</asp:Panel>
</asp:Content>
