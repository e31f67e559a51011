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
<asp:Button ID="btnAccept" runat="server" OnClick="btnAccept_Click" Text="Accept" />
<asp:Button ID="btnBack" runat="server" OnClick="btnBack_Click" Text="Back" />
<asp:Button ID="btnNext" runat="server" OnClick="btnNext_Click" Text="Next" />
<asp:Button ID="btnPrint" runat="server" OnClick="btnPrint_Click" Text="Print" />
<asp:Label ID="lblFileReceivedDateRange" runat="server" />
<asp:Label ID="lblNoFilesFound" runat="server" />
<asp:MultiView ID="mviewRecordTypes" runat="server" OnActiveViewChanged="mviewRecordTypes_ActiveViewChanged"></asp:MultiView>
<asp:Panel ID="pnlBreadCrumb" runat="server"></asp:Panel>
<asp:Panel ID="pnlBrowseFiles" runat="server"></asp:Panel>
<uc:ucBreadCrumb ID="ucBreadCrumb1" runat="server" />
<uc:ucBrowseBundles ID="ucBrowseBundles1" runat="server" />
<uc:ucBrowseCashLetters ID="ucBrowseCashLetters1" runat="server" />
<uc:ucBrowseDups ID="ucBrowseDups1" runat="server" />
<uc:ucBrowseItems ID="ucBrowseItems1" runat="server" />
<uc:ucBusinessQueueItem ID="ucBusinessQueueItem1" runat="server" />
<uc:ucDateRangeFilter ID="ucFileReceivedDateRange" runat="server" />
<uc:ucItemDetail ID="ucItemDetail1" runat="server" />
<asp:Button ID="btnBackHome" runat="server" OnClick="btnBackHome_Click" Text="BackHome" />
<asp:Button ID="btnBackToFiles" runat="server" OnClick="btnBackToFiles_Click" Text="BackToFiles" />
<asp:Button ID="btnSkip" runat="server" OnClick="btnSkip_Click" Text="Skip" />
<asp:LinkButton ID="lbnNav" runat="server" OnCommand="lbnNav_Command" Text="Nav" />
</asp:Content>
