<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="AMP_X9ImportICL" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:FileUpload ID="fupImport" runat="server" />
<asp:Panel ID="pnlDisplayLog" runat="server"></asp:Panel>
<asp:Panel ID="pnlSelectFile" runat="server"></asp:Panel>
<asp:Button ID="btnReturn" runat="server" OnClick="btnReturn_Click" Text="Return" />
<asp:Button ID="btnUpload" runat="server" OnClick="btnUpload_Click" Text="Upload" />
</asp:Content>
