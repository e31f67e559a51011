<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.CloseItem" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="PanelTimeframe" runat="server"></asp:Panel>
<asp:Literal ID="literalRRN" runat="server" />
<asp:Label ID="labelRRN" runat="server" />
<asp:TextBox ID="tbRRN" runat="server" />
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server"></asp:Panel>
</asp:Content>
