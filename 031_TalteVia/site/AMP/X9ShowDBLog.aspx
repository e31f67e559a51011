<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ShowDBLog" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">

</asp:Content>
