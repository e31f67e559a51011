<%@ Control Language="C#" Inherits="ucAjaxCollapsiblePanel" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<act:Accordion ID="accordion" runat="server" SelectedIndex="-1">
  <asp:UpdatePanel ID="pnlHeaderUpdatePanel" runat="server" UpdateMode="Conditional"><ContentTemplate>
    <div class="AccordionHeader">
      <asp:PlaceHolder ID="plcHeader" runat="server" />
      <asp:Button ID="btnShowContent" runat="server" OnClick="btnShowContent_OnClick" Text="Show" />
      <asp:Button ID="btnHideContent" runat="server" OnClick="btnHideContent_OnClick" Text="Hide" />
    </div>
  </ContentTemplate></asp:UpdatePanel>
  <asp:UpdatePanel ID="pnlContentUpdatePanel" runat="server" UpdateMode="Conditional"><ContentTemplate>
    <asp:Panel ID="pnlContentLoading" runat="server" Visible="false">Loading...</asp:Panel>
    <asp:Panel ID="pnlErrorMessage" runat="server" Visible="false"><asp:Literal ID="ltlErrorMessage" runat="server" /></asp:Panel>
    <asp:Panel ID="pnlContent" runat="server" Visible="false">
      <asp:PlaceHolder ID="plcContent" runat="server" />
    </asp:Panel>
  </ContentTemplate></asp:UpdatePanel>
</act:Accordion>
