<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.GenerateReturnICLFile" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="PanelTimeframe" runat="server"></asp:Panel>
<asp:Button ID="btnConfirm" runat="server" OnClick="btnConfirm_Click" Text="Confirm" />
<asp:DropDownList ID="ddlDaysAgo" runat="server" OnSelectedIndexChanged="ddlDaysAgo_SelectedIndexChanged" AutoPostBack="true" />
<asp:Panel ID="pnlSuccess" runat="server"></asp:Panel>
</asp:Content>
