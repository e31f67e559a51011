<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA_X9ExportImages" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:GridView ID="gvFileList" runat="server" OnRowCommand="gvFileList_RowCommand" AutoGenerateColumns="true"></asp:GridView>
<asp:Button ID="btnShowExported" runat="server" OnClick="btnShowExported_Click" Text="ShowExported" />
</asp:Content>
