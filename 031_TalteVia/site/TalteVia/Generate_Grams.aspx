<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia.GenerateGrams" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlParameters" runat="server"></asp:Panel>
<asp:DropDownList ID="ddlDaysAgo" runat="server" OnSelectedIndexChanged="ddlDaysAgo_SelectedIndexChanged" AutoPostBack="true" />
<asp:DropDownList ID="ddlLetterTypes" runat="server" />
<asp:Button ID="btnPrepConfirm" runat="server" OnClick="btnPrepConfirm_Click" Text="PrepConfirm" />
<asp:Button ID="btnRePrepConfirm" runat="server" OnClick="btnRePrepConfirm_Click" Text="RePrepConfirm" />
<asp:Panel ID="pnlPrepSuccess" runat="server"></asp:Panel>
<asp:Button ID="btnPrintConfirm" runat="server" OnClick="btnPrintConfirm_Click" Text="PrintConfirm" />
<asp:Button ID="btnRePrintConfirm" runat="server" OnClick="btnRePrintConfirm_Click" Text="RePrintConfirm" />
<asp:Panel ID="pnlPrintSuccess" runat="server"></asp:Panel>
</asp:Content>
