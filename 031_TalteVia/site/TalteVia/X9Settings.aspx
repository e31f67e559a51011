<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia_X9Settings" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:CheckBox ID="cbTraceSQL" runat="server" />
<asp:Label ID="labelPercent" runat="server" />
<asp:TextBox ID="tbMonitorPercent" runat="server" />
<asp:Button ID="btnSave" runat="server" OnClick="btnSave_Click" Text="Save" />
<asp:Button ID="btnReloadConfiguration" runat="server" OnClick="btnReloadConfiguration_Click" Text="ReloadConfiguration" />
<asp:Button ID="btnCheckSOAHealth" runat="server" OnClick="btnCheckSOAHealth_Click" Text="CheckSOAHealth" />
<asp:Button ID="btnReloadBusDays" runat="server" OnClick="btnReloadBusDays_Click" Text="ReloadBusDays" />
</asp:Content>
