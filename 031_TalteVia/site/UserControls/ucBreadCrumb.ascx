<%@ Control Language="C#" Inherits="UserControls_ucBreadCrumb" %>
<div class="breadcrumb">
  <asp:Panel ID="pnlDay" runat="server" Visible="false" style="display:inline">Day: <asp:LinkButton ID="hylBCDay" runat="server" CommandName="NavToSource" OnClick="Navigate_Click" /> &gt; </asp:Panel>
  <asp:Panel ID="pnlFile" runat="server" Visible="false" style="display:inline">File: <asp:LinkButton ID="hylBCFile" runat="server" CommandName="NavToFile" OnClick="Navigate_Click" /> &gt; </asp:Panel>
  <asp:Panel ID="pnlCashLetter" runat="server" Visible="false" style="display:inline">Cash Letter: <asp:LinkButton ID="hylBCCashLetter" runat="server" CommandName="NavToCashLetter" OnClick="Navigate_Click" /> &gt; </asp:Panel>
  <asp:Panel ID="pnlBundle" runat="server" Visible="false" style="display:inline">Bundle: <asp:LinkButton ID="hylBCBundle" runat="server" CommandName="NavToBundle" OnClick="Navigate_Click" /> &gt; </asp:Panel>
  <asp:Panel ID="pnlItem" runat="server" Visible="false" style="display:inline">Item: <asp:LinkButton ID="hylBCItem" runat="server" /></asp:Panel>
</div>
