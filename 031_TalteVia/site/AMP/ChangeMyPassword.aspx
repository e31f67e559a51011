<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="ChangeMyPassword" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:ChangePassword ID="ChangePassword1" runat="server" />
</asp:Content>
