<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.Recalc" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Recalculate Summaries</h2>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:Panel ID="pnlSuccess" runat="server">Recalculate summaries requested.</asp:Panel>
</asp:Content>
