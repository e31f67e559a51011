<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.Purge" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Daily Purge</h2>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server">The daily purge has been queued.</asp:Panel>
</asp:Content>
