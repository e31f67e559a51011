<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="Exceptions" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Label ID="LabelMessage" runat="server" />
</asp:Content>
