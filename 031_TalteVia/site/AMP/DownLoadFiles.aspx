<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA.DownLoadFiles" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:GridView ID="grdFiles" runat="server" OnPageIndexChanging="grdFiles_OnPageIndexChanged" OnRowCommand="grdFiles_OnRowCommand" AutoGenerateColumns="true"></asp:GridView>
<a id="lnkFileDownload" runat="server"></a>
<asp:Panel ID="pnlFileDownload" runat="server"></asp:Panel>
</asp:Content>
