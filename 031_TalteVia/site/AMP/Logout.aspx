<%@ Page Language="C#" MasterPageFile="~/MasterAuthPage.master" Inherits="Logout" %>
<asp:Content ContentPlaceHolderID="content" runat="server">
<asp:Button ID="btnLoginAgain" runat="server" OnClick="btnLoginAgain_Click" Text="LoginAgain" />
</asp:Content>
