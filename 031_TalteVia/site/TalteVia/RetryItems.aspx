<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.RetryItems" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="PanelTimeframe" runat="server"></asp:Panel>
<asp:DropDownList ID="ddlDaysAgo" runat="server" />
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server"></asp:Panel>
</asp:Content>
