<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="AMP_X9FindDocument" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseItems" Src="~/UserControls/ucBrowseItems.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBusinessQueueItem" Src="~/UserControls/ucBusinessQueueItem.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucCriteriaSummary" Src="~/UserControls/ucCriteriaSummary.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemDetail" Src="~/UserControls/ucItemDetail.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlSearch" runat="server">
<asp:CheckBox ID="cbxFRBDINDateSortBy" runat="server" />
<asp:CheckBox ID="cbxFRBDINSortBy" runat="server" />
<asp:CheckBox ID="cbxFindAccountNumSortBy" runat="server" />
<asp:CheckBox ID="cbxFindAmountSortBy" runat="server" />
<asp:CheckBox ID="cbxFindCheckNumSortBy" runat="server" />
<asp:CheckBox ID="cbxFindDateSortBy" runat="server" />
<asp:CheckBox ID="cbxFindItemNumberSortBy" runat="server" />
<asp:CheckBox ID="cbxFindReservedItems" runat="server" />
<asp:CheckBox ID="cbxFindRouting1SortBy" runat="server" />
<asp:CheckBox ID="cbxFindRouting2SortBy" runat="server" />
<asp:CheckBox ID="cbxIdSortBy" runat="server" />
<asp:CheckBox ID="cbxReservedItemsSortBy" runat="server" />
<asp:CheckBox ID="cbxReturnCodeSortBy" runat="server" />
<asp:CheckBox ID="cbxUserSortBy" runat="server" />
<asp:DropDownList ID="ddlFindAmount" runat="server"><asp:ListItem Value="ItemAmount" Text="Item Amount" /><asp:ListItem Value="BundleAmount" Text="Bundle Amount" /><asp:ListItem Value="CashLetterAmount" Text="Cash Letter Amount" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindDate" runat="server"><asp:ListItem Value="RecordedDateTime" Text="Received Date" /><asp:ListItem Value="BusinessDate" Text="Business Date" /><asp:ListItem Value="CashLetterBusinessDate" Text="Cash Letter Business Date" /><asp:ListItem Value="BOFDBusinessDate" Text="BOFD Business Date" /><asp:ListItem Value="PayorBusinessDate" Text="Payor Business Date" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindFile" runat="server" />
<asp:DropDownList ID="ddlFindIdType" runat="server"><asp:ListItem Value="" Text="" /><asp:ListItem Value="ItemID" Text="Item ID" /><asp:ListItem Value="ReturnItemID" Text="Return Item ID" /><asp:ListItem Value="FileID" Text="File ID" /><asp:ListItem Value="FileReference" Text="File Reference" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindItemNumber" runat="server"><asp:ListItem Value="SequenceNum" Text="Sequence #" /><asp:ListItem Value="PayorSequenceNum" Text="Payor Sequence #" /><asp:ListItem Value="FRBSequenceNum" Text="FRB Sequence #" /><asp:ListItem Value="BOFDSequenceNum" Text="BOFD Sequence #" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindReturnCode" runat="server" />
<asp:DropDownList ID="ddlFindReturnCodeType" runat="server"><asp:ListItem Value="ReturnReason" Text="Return Reason" /><asp:ListItem Value="MarkedForReturnReason" Text="Marked For Return Reason" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindRouting1" runat="server"><asp:ListItem Value="RoutingNum" Text="Routing #" /><asp:ListItem Value="PayorRoutingNum" Text="Payor Routing #" /><asp:ListItem Value="BOFDRoutingNum" Text="BOFD Routing #" /><asp:ListItem Value="FRBRoutingNum" Text="FRB Routing #" /><asp:ListItem Value="ECEInstitutionRoutingNum" Text="ECE Institution Routing #" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindRouting2" runat="server"><asp:ListItem Value="AccountNum" Text="Account #" /><asp:ListItem Value="CheckNum" Text="Check #" /><asp:ListItem Value="OnUs" Text="On-Us" /><asp:ListItem Value="AuxOnUs" Text="Aux On-Us" /><asp:ListItem Value="BOFDDepositAccount" Text="BOFD Deposit Account" /></asp:DropDownList>
<asp:DropDownList ID="ddlFindUser" runat="server" />
<asp:DropDownList ID="ddlFindUserType" runat="server"><asp:ListItem Value="" Text="" /><asp:ListItem Value="User" Text="Reserved By" /><asp:ListItem Value="AuditUser" Text="Audited By" /></asp:DropDownList>
<asp:DropDownList ID="ddlLimitSearch" runat="server"><asp:ListItem Value="100" Text="100" /><asp:ListItem Value="500" Text="500" /><asp:ListItem Value="1000" Text="1000" /><asp:ListItem Value="5000" Text="5000" /></asp:DropDownList>
<table><tr id="statusFilter" runat="server"><td><asp:RadioButtonList ID="rblStatus" runat="server" /></td></tr></table>
<table><tr id="rowByDepositAccountNumber" runat="server"><td>
<asp:Button ID="btnFindDepositAccount" runat="server" OnClick="btnFindDepositAccount_Click" Text="FindDepositAccount" />
<asp:TextBox ID="txtFindDepositAccountLow" runat="server" />
<asp:TextBox ID="txtFindDepositAccountHigh" runat="server" />
<asp:CheckBox ID="cbxFindDepositAccountSortBy" runat="server" /></td></tr></table>
<table><tr id="rowByStatus" runat="server"><td>
<asp:Button ID="btnFindStatus" runat="server" OnClick="btnFindStatus_Click" Text="FindStatus" />
<asp:DropDownList ID="ddlFindStatusType" runat="server" OnSelectedIndexChanged="ddlFindStatusType_OnSelectedIndexChanged" AutoPostBack="true" />
<asp:DropDownList ID="ddlFindStatus" runat="server" />
<asp:CheckBox ID="cbxStatusSortBy" runat="server" /></td></tr></table>
<asp:TextBox ID="txtFindAccountNumHigh" runat="server" />
<asp:TextBox ID="txtFindAccountNumLow" runat="server" />
<asp:TextBox ID="txtFindAmountHigh" runat="server" />
<asp:TextBox ID="txtFindAmountLow" runat="server" />
<asp:TextBox ID="txtFindCheckNumHigh" runat="server" />
<asp:TextBox ID="txtFindCheckNumLow" runat="server" />
<asp:TextBox ID="txtFindDateHigh" runat="server" />
<asp:TextBox ID="txtFindDateLow" runat="server" />
<asp:TextBox ID="txtFindFRBDINDateHigh" runat="server" />
<asp:TextBox ID="txtFindFRBDINDateLow" runat="server" />
<asp:TextBox ID="txtFindFRBDINHigh" runat="server" />
<asp:TextBox ID="txtFindFRBDINLow" runat="server" />
<asp:TextBox ID="txtFindIdHigh" runat="server" />
<asp:TextBox ID="txtFindIdLow" runat="server" />
<asp:TextBox ID="txtFindItemNumberHigh" runat="server" />
<asp:TextBox ID="txtFindItemNumberLow" runat="server" />
<asp:TextBox ID="txtFindRouting1High" runat="server" />
<asp:TextBox ID="txtFindRouting1Low" runat="server" />
<asp:TextBox ID="txtFindRouting2High" runat="server" />
<asp:TextBox ID="txtFindRouting2Low" runat="server" />
<asp:Button ID="btnClearSearch" runat="server" OnClick="btnClearSearch_Click" Text="ClearSearch" />
<asp:Button ID="btnFindAccountNum" runat="server" OnClick="btnFindAccountNum_Click" Text="FindAccountNum" />
<asp:Button ID="btnFindAccount" runat="server" OnClick="btnFindAccount_Click" Text="FindAccount" />
<asp:Button ID="btnFindAmount" runat="server" OnClick="btnFindAmount_Click" Text="FindAmount" />
<asp:Button ID="btnFindCheckNum" runat="server" OnClick="btnFindCheckNum_Click" Text="FindCheckNum" />
<asp:Button ID="btnFindCheck" runat="server" OnClick="btnFindCheck_Click" Text="FindCheck" />
<asp:Button ID="btnFindDate" runat="server" OnClick="btnFindDate_Click" Text="FindDate" />
<asp:Button ID="btnFindFRBDINDate" runat="server" OnClick="btnFindFRBDINDate_Click" Text="FindFRBDINDate" />
<asp:Button ID="btnFindFRBDIN" runat="server" OnClick="btnFindFRBDIN_Click" Text="FindFRBDIN" />
<asp:Button ID="btnFindId" runat="server" OnClick="btnFindId_Click" Text="FindId" />
<asp:Button ID="btnFindItemNumber" runat="server" OnClick="btnFindItemNumber_Click" Text="FindItemNumber" />
<asp:Button ID="btnFindReservedItems" runat="server" OnClick="btnFindReservedItems_Click" Text="FindReservedItems" />
<asp:Button ID="btnFindReturnCode" runat="server" OnClick="btnFindReturnCode_Click" Text="FindReturnCode" />
<asp:Button ID="btnFindRouting1" runat="server" OnClick="btnFindRouting1_Click" Text="FindRouting1" />
<asp:Button ID="btnFindRouting2" runat="server" OnClick="btnFindRouting2_Click" Text="FindRouting2" />
<asp:Button ID="btnFindUser" runat="server" OnClick="btnFindUser_Click" Text="FindUser" />
<asp:Button ID="btnSearch" runat="server" OnClick="btnSearch_Click" Text="Search" />
</asp:Panel>
<asp:Panel ID="pnlMatches" runat="server">
<uc:ucCriteriaSummary ID="criteriaSummary" runat="server" />
<uc:ucBrowseItems ID="ucBrowseItems1" runat="server" />
<asp:Button ID="btnSearchMatchesBack" runat="server" OnClick="btnSearchMatchesBack_Click" Text="SearchMatchesBack" />
</asp:Panel>
<asp:Panel ID="pnlSelectedItem" runat="server">
<asp:Button ID="ButtonBackToList" runat="server" OnClick="ButtonBackToList_Click" Text="ButtonBackToList" />
<asp:Button ID="btnAccept" runat="server" OnClick="btnAccept_Click" Text="Accept" />
<asp:Button ID="btnNext" runat="server" Text="Next" />
<asp:Button ID="btnPrev" runat="server" Text="Prev" />
<uc:ucBusinessQueueItem ID="businessQueueItemControl" runat="server" OnNavigateBack="ButtonBackToList_Click" />
<asp:Button ID="btnPrint" runat="server" Text="Print" />
<uc:ucItemDetail ID="itemDetailControl" runat="server" OnControlErrorHandler="OnControlErrorHandler" />
</asp:Panel>
</asp:Content>
