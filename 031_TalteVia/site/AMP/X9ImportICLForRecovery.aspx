<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ImportICLForRecovery" %>
<%@ Register TagPrefix="uc" TagName="ucDBLogDisplay" Src="~/UserControls/ucDBLogDisplay.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlSelectFile" runat="server">
<asp:FileUpload ID="fupImport" runat="server" />
<asp:Button ID="btnUpload" runat="server" OnClick="btnUpload_Click" Text="Upload" />
</asp:Panel>
<asp:Panel ID="pnlDisplayLog" runat="server" Visible="false">
<asp:Button ID="btnReturn" runat="server" OnClick="btnReturn_Click" Text="Return" />
<uc:ucDBLogDisplay ID="ucDBLogDisplay1" runat="server" />
</asp:Panel>
</asp:Content>
