<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA_X9DBMaintenance" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Button ID="btnPurge" runat="server" OnClick="btnPurge_Click" Text="Purge" />
</asp:Content>
