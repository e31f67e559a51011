<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.MoveItemToExceptionQueue" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Move Item to the Exception Queue</h2>
<asp:Panel ID="PanelTimeframe" runat="server">
RRN <asp:TextBox ID="txtRRN" runat="server" />
</asp:Panel>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server">The item has been moved to the exception queue.</asp:Panel>
</asp:Content>
