<%@ Control Language="C#" Inherits="ucFolderBrowser" %>
<asp:GridView ID="grdFiles" runat="server" OnPageIndexChanging="grdFiles_OnPageIndexChanging" OnRowCommand="grdFiles_OnRowCommand" OnRowDataBound="grdFiles_OnRowDataBound" OnSorting="grdFiles_OnSorting" AutoGenerateColumns="true"></asp:GridView>
