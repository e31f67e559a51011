<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="AMP_X9ImportICL" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlSelectFile" runat="server">
<asp:FileUpload ID="fupImport" runat="server" />
<asp:Button ID="btnUpload" runat="server" OnClick="btnUpload_Click" Text="Upload" />
</asp:Panel>
<asp:Panel ID="pnlDisplayLog" runat="server" Visible="false">
<asp:Button ID="btnReturn" runat="server" OnClick="btnReturn_Click" Text="Return" />
</asp:Panel>
</asp:Content>
