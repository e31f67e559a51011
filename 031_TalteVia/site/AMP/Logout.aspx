<%@ Page Language="C#" MasterPageFile="~/MasterAuthPage.master" Inherits="Logout" %>
<asp:Content ContentPlaceHolderID="content" runat="server">
<p>You have been logged out.</p>
<asp:Button ID="btnLoginAgain" runat="server" OnClick="btnLoginAgain_Click" Text="Log in again" />
</asp:Content>
