<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9BrowseDocument" %>
<%@ Register TagPrefix="uc" TagName="ucBreadCrumb" Src="~/UserControls/ucBreadCrumb.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseBundles" Src="~/UserControls/ucBrowseBundles.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseCashLetters" Src="~/UserControls/ucBrowseCashLetters.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseDups" Src="~/UserControls/ucBrowseDups.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseItems" Src="~/UserControls/ucBrowseItems.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBusinessQueueItem" Src="~/UserControls/ucBusinessQueueItem.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemDetail" Src="~/UserControls/ucItemDetail.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlBreadCrumb" runat="server">
  <uc:ucBreadCrumb ID="ucBreadCrumb1" runat="server" />
</asp:Panel>
<asp:MultiView ID="mviewRecordTypes" runat="server" ActiveViewIndex="0" OnActiveViewChanged="mviewRecordTypes_ActiveViewChanged">
  <asp:View runat="server">
    <asp:Label ID="lblFileReceivedDateRange" runat="server" Text="Files received:" />
    <uc:ucDateRangeFilter ID="ucFileReceivedDateRange" runat="server" />
    <asp:Panel ID="pnlBrowseFiles" runat="server" />
    <asp:Label ID="lblNoFilesFound" runat="server" Visible="false" Text="No files found." />
  </asp:View>
  <asp:View runat="server">
    <uc:ucBrowseCashLetters ID="ucBrowseCashLetters1" runat="server" />
  </asp:View>
  <asp:View runat="server">
    <uc:ucBrowseBundles ID="ucBrowseBundles1" runat="server" />
  </asp:View>
  <asp:View runat="server">
    <uc:ucBrowseItems ID="ucBrowseItems1" runat="server" />
  </asp:View>
  <asp:View runat="server">
    <uc:ucBrowseDups ID="ucBrowseDups1" runat="server" />
  </asp:View>
  <asp:View runat="server">
    <asp:Button ID="btnBack" runat="server" OnClick="btnBack_Click" Text="Back" />
    <asp:Button ID="btnAccept" runat="server" OnClick="btnAccept_Click" Text="Save" />
    <asp:Button ID="btnNext" runat="server" OnClick="btnNext_Click" Text="Save &amp; Next" />
    <asp:Button ID="btnSkip" runat="server" OnClick="btnSkip_Click" Text="Skip" />
    <asp:Button ID="btnPrint" runat="server" OnClick="btnPrint_Click" Text="Print" />
    <uc:ucItemDetail ID="ucItemDetail1" runat="server" />
    <uc:ucBusinessQueueItem ID="ucBusinessQueueItem1" runat="server" OnNavigateBack="btnBack_Click" />
  </asp:View>
</asp:MultiView>
<asp:Button ID="btnBackHome" runat="server" OnClick="btnBackHome_Click" Text="Home" Visible="false" />
<asp:Button ID="btnBackToFiles" runat="server" OnClick="btnBackToFiles_Click" Text="Back to Files" Visible="false" />
<asp:LinkButton ID="lbnNav" runat="server" OnCommand="lbnNav_Command" Visible="false" />
</asp:Content>
