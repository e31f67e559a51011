<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ExportMICR" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Button ID="btnShowExported" runat="server" OnClick="btnShowExported_Click" Text="ShowExported" />
<asp:Button ID="btnHideExported" runat="server" OnClick="btnHideExported_Click" Text="HideExported" />
<asp:GridView ID="gvFileList" runat="server" OnRowCommand="gvFileList_RowCommand" OnRowDataBound="gvFileList_RowDataBound" OnSelectedIndexChanged="gvFileList_SelectedIndexChanged" AutoPostBack="true" AutoGenerateColumns="true"></asp:GridView>
</asp:Content>
