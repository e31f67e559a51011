<%@ Control Language="C#" Inherits="ucBusinessQueueItem" %>
<%@ Register TagPrefix="uc" TagName="ucDBLogDisplay" Src="~/UserControls/ucDBLogDisplay.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemAccounts" Src="~/UserControls/ucItemAccounts.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemAddendums" Src="~/UserControls/ucItemAddendums.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemClearingHistory" Src="~/UserControls/ucItemClearingHistory.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemIclInformation" Src="~/UserControls/ucItemIclInformation.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageAndMicr" Src="~/UserControls/ucItemImageAndMicr.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemInformationNotes" Src="~/UserControls/ucItemInformationNotes.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemPostingNotes" Src="~/UserControls/ucItemPostingNotes.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemReturnsResearch" Src="~/UserControls/ucItemReturnsResearch.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemUnmatchedResearch" Src="~/UserControls/ucItemUnmatchedResearch.ascx" %>
<asp:Panel ID="pnlItemDetails" runat="server">
<asp:UpdatePanel ID="pnlActions" runat="server" UpdateMode="Conditional"><ContentTemplate>
<asp:DropDownList ID="ddlActions" runat="server" DataTextField="DisplayText" />
<asp:RequiredFieldValidator ID="rfvAction" runat="server" ControlToValidate="ddlActions" ValidationGroup="Action" ErrorMessage="Choose an action" Display="Dynamic" />
<asp:Button ID="btnSubmitAction" runat="server" OnClick="btnSubmitAction_OnClick" Text="Submit" CausesValidation="false" />
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnNext" runat="server" OnClick="btnNext_OnClick" Text="Next" />
<asp:Button ID="btnUnlockItem" runat="server" OnClick="btnUnlockItem_OnClick" Text="UnlockItem" />
<asp:Button ID="btnSave" runat="server" OnClick="btnSave_OnClick" Text="Save" />
<asp:Button ID="btnBack" runat="server" OnClick="btnBack_OnClick" Text='<%# BackButtonText ?? "Back" %>' />
<uc:ucItemImageAndMicr ID="ucItemImageAndMicr" runat="server" />
<uc:ucItemUnmatchedResearch ID="ucItemUnmatchedResearch" runat="server" />
<uc:ucItemReturnsResearch ID="ucItemReturnsResearch" runat="server" OnReturnReferenceNumberClicked="OnReturnReferenceNumberClicked" />
<uc:ucItemPostingNotes ID="ucItemPostingNotes" runat="server" />
<uc:ucItemInformationNotes ID="ucItemInformationNotes" runat="server" />
<uc:ucItemAccounts ID="ucItemAccounts" runat="server" OnAccountsUpdated="ucItemAccounts_OnAccountsUpdated" OnCloseClicked="ucItemAccounts_OnCloseClicked" />
<uc:ucItemIclInformation ID="ucItemIclInformation" runat="server" OnReturnReferenceNumberClicked="OnReturnReferenceNumberClicked" />
<uc:ucItemAddendums ID="ucItemAddendums" runat="server" />
<uc:ucItemClearingHistory ID="ucItemClearingHistory" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlItemLog" runat="server" Visible="false">
<uc:ucDBLogDisplay ID="ucDBLogDisplay" runat="server" OnBackClicked="ucDBLogDisplay_OnBackClicked" />
</asp:Panel>
