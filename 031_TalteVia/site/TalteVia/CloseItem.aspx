<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.CloseItem" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Close Item</h2>
<asp:Panel ID="PanelTimeframe" runat="server">
<asp:Label ID="labelRRN" runat="server" AssociatedControlID="tbRRN" Text="RRN" />
<asp:TextBox ID="tbRRN" runat="server" />
</asp:Panel>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Literal ID="literalRRN" runat="server" />
<asp:Panel ID="pnlSuccess" runat="server">The item has been closed.</asp:Panel>
</asp:Content>
