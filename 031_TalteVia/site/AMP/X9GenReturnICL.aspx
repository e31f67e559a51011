<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9GenReturnICL" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseItems" Src="~/UserControls/ucBrowseItems.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucDBLogDisplay" Src="~/UserControls/ucDBLogDisplay.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemDetail" Src="~/UserControls/ucItemDetail.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlItemList" runat="server">
  <asp:Button ID="btnTest" runat="server" OnClick="btnTest_Click" Text="Test" />
  <asp:Button ID="btnShowList" runat="server" OnClick="btnShowList_Click" Text="ShowList" />
  <uc:ucBrowseItems ID="ucBrowseItems1" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlItemDetail" runat="server" Visible="false">
  <asp:Button ID="btnBack" runat="server" OnClick="btnBack_Click" Text="Back" />
  <uc:ucItemDetail ID="ucItemDetail1" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlDisplayLog" runat="server" Visible="false">
  <asp:Button ID="btnReturn" runat="server" OnClick="btnReturn_Click" Text="Return" />
  <uc:ucDBLogDisplay ID="ucDBLogDisplay1" runat="server" />
</asp:Panel>
</asp:Content>
