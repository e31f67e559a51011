<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="TalteVia_X9Settings" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h2>Settings</h2>
<asp:CheckBox ID="cbTraceSQL" runat="server" Text="Trace SQL" /><br />
<asp:Label ID="labelPercent" runat="server" AssociatedControlID="tbMonitorPercent" Text="SQL monitor (percent of timeout)" />
<asp:TextBox ID="tbMonitorPercent" runat="server" />
<asp:RangeValidator ID="rvMonitorPercent" runat="server" ControlToValidate="tbMonitorPercent" Type="Integer" MinimumValue="0" MaximumValue="100" Text="0 to 100" />
<asp:RequiredFieldValidator ID="rfvMonitorPercent" runat="server" ControlToValidate="tbMonitorPercent" Text="Required" /><br />
<asp:Button ID="btnSave" runat="server" OnClick="btnSave_Click" Text="Save" />
<asp:Button ID="btnReloadConfiguration" runat="server" OnClick="btnReloadConfiguration_Click" Text="Reload Configuration" CausesValidation="false" />
<asp:Button ID="btnReloadBusDays" runat="server" OnClick="btnReloadBusDays_Click" Text="Reload Business Days" CausesValidation="false" />
<asp:Button ID="btnCheckSOAHealth" runat="server" OnClick="btnCheckSOAHealth_Click" Text="Check SOA Health" CausesValidation="false" />
</asp:Content>
