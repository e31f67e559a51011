<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.GenerateGrams" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Notification Letters</h2>
<asp:Panel ID="pnlParameters" runat="server">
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
Letters
<asp:DropDownList ID="ddlLetterTypes" runat="server">
  <asp:ListItem Value="0">All</asp:ListItem>
  <asp:ListItem Value="1">Type 1 and Type 2</asp:ListItem>
  <asp:ListItem Value="2">Type 3</asp:ListItem>
</asp:DropDownList>
</asp:Panel>
<asp:Button ID="btnPrepConfirm" runat="server" OnClick="btnPrepConfirm_Click" Text="Prepare Letters" />
<asp:Button ID="btnRePrepConfirm" runat="server" OnClick="btnRePrepConfirm_Click" Text="Re-prepare Letters" />
<asp:Button ID="btnPrintConfirm" runat="server" OnClick="btnPrintConfirm_Click" Text="Print Letters" />
<asp:Button ID="btnRePrintConfirm" runat="server" OnClick="btnRePrintConfirm_Click" Text="Re-print Letters" />
<asp:Panel ID="pnlPrepSuccess" runat="server">Preparing the notification letters has been queued.</asp:Panel>
<asp:Panel ID="pnlPrintSuccess" runat="server" Visible="false">Printing the notification letters has been queued.</asp:Panel>
</asp:Content>
