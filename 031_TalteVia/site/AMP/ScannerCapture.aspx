<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA.ScannerCapture" %>
<%@ Register TagPrefix="uc" TagName="ucItemMicrLine" Src="~/UserControls/ucItemMicrLine.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<div>Scanner: <asp:Label ID="lblScannerURL" runat="server" /> (<asp:Label ID="lblScannerType" runat="server" />) <asp:Label ID="lblScanStatus" runat="server" /></div>
<asp:Panel ID="pnlScanner" runat="server" Visible="false">
  Scanner address <asp:TextBox ID="txtScannerAddress" runat="server" /> type <asp:DropDownList ID="ddlScannerType" runat="server" />
  <asp:Button ID="btnSaveScanner" runat="server" OnClick="btnSaveScanner_Click" Text="Save" />
  <asp:Button ID="btnCancelScanner" runat="server" OnClick="btnCancelScanner_Click" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="pnlWorkflowButtons" runat="server">
  <asp:Button ID="btnScanImage" runat="server" OnClick="btnScanImage_Click" Text="Scan" Visible="false" />
  <asp:Button ID="btnChangeScanner" runat="server" OnClick="btnChangeScanner_Click" Text="Change Scanner" />
</asp:Panel>
<asp:HiddenField ID="hdnScannerURL" runat="server" />
<asp:HiddenField ID="hdnScannerType" runat="server" />
<asp:HiddenField ID="hdnResponseText" runat="server" />
<asp:HiddenField ID="hdnResponseStatus" runat="server" />
<asp:HiddenField ID="hdnMicr" runat="server" />
<asp:HiddenField ID="hdnFront" runat="server" />
<asp:HiddenField ID="hdnRear" runat="server" />
<asp:HiddenField ID="hdnScanStatus" runat="server" />
<asp:Panel ID="pnlImageScans" runat="server">
  <asp:Label ID="lblFront" runat="server" /> <asp:Label ID="lblMICR" runat="server" />
  <uc:ucItemMicrLine ID="ucItemMicrLine" runat="server" />
</asp:Panel>
<asp:Timer ID="timerScanProgress" runat="server" OnTick="timerScanProgress_Tick" Enabled="false" Interval="2000" />
</asp:Content>
