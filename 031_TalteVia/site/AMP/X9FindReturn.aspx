<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9FindReturn" %>
<%@ Register TagPrefix="uc" TagName="ucBrowseItems" Src="~/UserControls/ucBrowseItems.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucBusinessQueueItem" Src="~/UserControls/ucBusinessQueueItem.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucCriteriaSummary" Src="~/UserControls/ucCriteriaSummary.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemDetail" Src="~/UserControls/ucItemDetail.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlSearch" runat="server">
<asp:DropDownList ID="ddlFindFile" runat="server" />
<asp:DropDownList ID="ddlLimitSearch" runat="server">
  <asp:ListItem Value="100" /><asp:ListItem Value="500" Selected="True" /><asp:ListItem Value="1000" /><asp:ListItem Value="5000" />
</asp:DropDownList>
<table><tr id="statusFilter" runat="server"><td>
<asp:RadioButtonList ID="rblStatus" runat="server" RepeatDirection="Horizontal">
  <asp:ListItem Value="5" Text="All" Selected="True" /><asp:ListItem Value="3" Text="Waiting Review" /><asp:ListItem Value="1" Text="Marked For Return" /><asp:ListItem Value="2" Text="Returned" />
</asp:RadioButtonList></td></tr></table>
<table><tr id="rowByReturnReferenceNumber" runat="server"><td>
<asp:Button ID="btnFindReturnReferenceNumber" runat="server" OnClick="btnFindReturnReferenceNumber_Click" Text="FindReturnReferenceNumber" />
<asp:TextBox ID="txtReturnReferenceNumberLow" runat="server" />
<asp:TextBox ID="txtReturnReferenceNumberHigh" runat="server" />
<asp:CheckBox ID="cbxReturnReferenceNumberSortBy" runat="server" /></td></tr></table>
<asp:Button ID="btnFindReturnCode" runat="server" OnClick="btnFindReturnCode_Click" Text="FindReturnCode" />
<asp:TextBox ID="txtReturnCodeLow" runat="server" />
<asp:CheckBox ID="cbxReturnCodeSortBy" runat="server" />
<table><tr id="rowByDepositChannel" runat="server"><td>
<asp:Button ID="btnFindDepositChannel" runat="server" OnClick="btnFindDepositChannel_Click" Text="FindDepositChannel" />
<asp:DropDownList ID="ddlFindDepositChannel" runat="server" />
<asp:CheckBox ID="cbxDepositChannelSortBy" runat="server" /></td></tr></table>
<asp:Button ID="btnFindPayorEndorseDate" runat="server" OnClick="btnFindPayorEndorseDate_Click" Text="FindPayorEndorseDate" />
<asp:TextBox ID="txtFindPayorEndorseDateLow" runat="server" />
<asp:CompareValidator ID="cmpEndorseDateLow" runat="server" ControlToValidate="txtFindPayorEndorseDateLow" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindPayorEndorseDateHigh" runat="server" />
<asp:CompareValidator ID="cmpEndorseDateHigh" runat="server" ControlToValidate="txtFindPayorEndorseDateHigh" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFindPayorEndorseDateSortBy" runat="server" />
<asp:Button ID="btnFindPayorSeqNum" runat="server" OnClick="btnFindPayorSeqNum_Click" Text="FindPayorSeqNum" />
<asp:TextBox ID="txtFindPayorSeqNumLow" runat="server" />
<asp:CompareValidator ID="cmpPayorSeqNumLow" runat="server" ControlToValidate="txtFindPayorSeqNumLow" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindPayorSeqNumHigh" runat="server" />
<asp:CompareValidator ID="cmpPayorSeqNumHigh" runat="server" ControlToValidate="txtFindPayorSeqNumHigh" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFindPayorSeqNumSortBy" runat="server" />
<table><tr id="rowByDepositAccountNumber" runat="server"><td>
<asp:Button ID="btnFindDepositAccountNum" runat="server" OnClick="btnFindDepositAccountNum_Click" Text="FindDepositAccountNum" />
<asp:TextBox ID="txtFindDepositAccountNumLow" runat="server" />
<asp:TextBox ID="txtFindDepositAccountNumHigh" runat="server" />
<asp:CheckBox ID="cbxFindDepositAccountNumSortBy" runat="server" /></td></tr></table>
<asp:Button ID="Button1" runat="server" Text="Button1" />
<table><tr id="rowByCheckAccountNumber" runat="server"><td></td></tr></table>
<asp:Button ID="btnFindAccountNum" runat="server" OnClick="btnFindAccountNum_Click" Text="FindAccountNum" />
<table><tr><td id="tdCheckAccountNumber" runat="server"></td></tr></table>
<asp:TextBox ID="txtFindAccountNumLow" runat="server" />
<asp:TextBox ID="txtFindAccountNumHigh" runat="server" />
<asp:CheckBox ID="cbxFindAccountNumSortBy" runat="server" />
<asp:Button ID="btnFindCheckNum" runat="server" OnClick="btnFindCheckNum_Click" Text="FindCheckNum" />
<asp:TextBox ID="txtFindCheckNumLow" runat="server" />
<asp:TextBox ID="txtFindCheckNumHigh" runat="server" />
<asp:CheckBox ID="cbxFindCheckNumSortBy" runat="server" />
<asp:Button ID="btnFindAmount" runat="server" OnClick="btnFindAmount_Click" Text="FindAmount" />
<asp:TextBox ID="txtFindAmountLow" runat="server" />
<asp:CompareValidator ID="cmpFindAmountLow" runat="server" ControlToValidate="txtFindAmountLow" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Amount must be a number" Display="Dynamic" />
<asp:TextBox ID="txtFindAmountHigh" runat="server" />
<asp:CompareValidator ID="cmpFindAmountHigh" runat="server" ControlToValidate="txtFindAmountHigh" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Amount must be a number" Display="Dynamic" />
<asp:CheckBox ID="cbxFindAmountSortBy" runat="server" />
<asp:Button ID="btnFindFRBDIN" runat="server" OnClick="btnFindFRBDIN_Click" Text="FindFRBDIN" />
<asp:TextBox ID="txtFindFRBDINLow" runat="server" />
<asp:CompareValidator ID="cmpFindFRBDINLow" runat="server" ControlToValidate="txtFindFRBDINLow" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindFRBDINHigh" runat="server" />
<asp:CompareValidator ID="cmpFindFRBDINHigh" runat="server" ControlToValidate="txtFindFRBDINHigh" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFRBDINSortBy" runat="server" />
<asp:Button ID="btnFindFRBDINDate" runat="server" OnClick="btnFindFRBDINDate_Click" Text="FindFRBDINDate" />
<asp:TextBox ID="txtFindFRBDINDateLow" runat="server" />
<asp:CompareValidator ID="cmpFindFRBDINDateLow" runat="server" ControlToValidate="txtFindFRBDINDateLow" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindFRBDINDateHigh" runat="server" />
<asp:CompareValidator ID="cmpFindFRBDINDateHigh" runat="server" ControlToValidate="txtFindFRBDINDateHigh" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:CompareValidator ID="cmpFindFRBDINDate" runat="server" ControlToValidate="txtFindFRBDINDateLow" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFRBDINDateSortBy" runat="server" />
<asp:Button ID="btnFindDate" runat="server" OnClick="btnFindDate_Click" Text="FindDate" />
<asp:TextBox ID="txtFindDateLow" runat="server" />
<asp:CompareValidator ID="cmpValidDateLow" runat="server" ControlToValidate="txtFindDateLow" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindDateHigh" runat="server" />
<asp:CompareValidator ID="cmpValidDateHigh" runat="server" ControlToValidate="txtFindDateHigh" Operator="DataTypeCheck" Type="Date" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFindDateSortBy" runat="server" />
<asp:Button ID="btnFindRoutingNum" runat="server" OnClick="btnFindRoutingNum_Click" Text="FindRoutingNum" />
<asp:TextBox ID="txtFindRoutingNumLow" runat="server" />
<asp:CompareValidator ID="cmpRoutingNumLow" runat="server" ControlToValidate="txtFindRoutingNumLow" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindRoutingNumHigh" runat="server" />
<asp:CompareValidator ID="cmpRoutingNumHigh" runat="server" ControlToValidate="txtFindRoutingNumHigh" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFindRoutingNumSortBy" runat="server" />
<asp:Button ID="btnFindSeqNum" runat="server" OnClick="btnFindSeqNum_Click" Text="FindSeqNum" />
<asp:TextBox ID="txtFindSeqNumLow" runat="server" />
<asp:CompareValidator ID="cmpFindSeqNumLow" runat="server" ControlToValidate="txtFindSeqNumLow" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindSeqNumHigh" runat="server" />
<asp:CompareValidator ID="cmpFindSeqNumHigh" runat="server" ControlToValidate="txtFindSeqNumHigh" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxFindSeqNumSortBy" runat="server" />
<asp:Button ID="btnFindUser" runat="server" OnClick="btnFindUser_Click" Text="FindUser" />
<asp:DropDownList ID="ddlFindUserType" runat="server">
  <asp:ListItem Value="" Text="" /><asp:ListItem Value="User" Text="Item User" /><asp:ListItem Value="AuditUser" Text="Audit User" />
</asp:DropDownList>
<asp:DropDownList ID="ddlFindUser" runat="server" />
<asp:CheckBox ID="cbxUserSortBy" runat="server" />
<asp:Button ID="btnFindReservedItems" runat="server" OnClick="btnFindReservedItems_Click" Text="FindReservedItems" />
<asp:CheckBox ID="cbxFindReservedItems" runat="server" />
<table><tr id="rowBySplitItems" runat="server"><td>
<asp:Button ID="btnFindSplitItems" runat="server" OnClick="btnFindSplitItems_Click" Text="FindSplitItems" />
<asp:CheckBox ID="cbxFindSplitItems" runat="server" /></td></tr></table>
<table><tr id="rowByStatus" runat="server"><td>
<asp:Button ID="btnFindStatus" runat="server" OnClick="btnFindStatus_Click" Text="FindStatus" />
<asp:DropDownList ID="ddlFindStatusType" runat="server" OnSelectedIndexChanged="ddlFindStatusType_OnSelectedIndexChanged" AutoPostBack="true" />
<asp:DropDownList ID="ddlFindStatus" runat="server" />
<asp:CheckBox ID="cbxStatusSortBy" runat="server" /></td></tr></table>
<table><tr id="rowFindById" runat="server"><td>
<asp:Button ID="btnFindId" runat="server" OnClick="btnFindId_Click" Text="FindId" />
<asp:DropDownList ID="ddlFindIdType" runat="server">
  <asp:ListItem Value="" Text="" /><asp:ListItem Value="FileID" Text="File ID" /><asp:ListItem Value="FileReference" Text="File Reference" /><asp:ListItem Value="ItemID" Text="Item ID" /><asp:ListItem Value="ReturnItemID" Text="Return Item ID" />
</asp:DropDownList>
<asp:TextBox ID="txtFindIdLow" runat="server" />
<asp:CompareValidator ID="cmpFindIdLow" runat="server" ControlToValidate="txtFindIdLow" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:TextBox ID="txtFindIdHigh" runat="server" />
<asp:CompareValidator ID="cmpFindIdHigh" runat="server" ControlToValidate="txtFindIdHigh" Operator="DataTypeCheck" Type="Double" ErrorMessage="*" Display="Dynamic" />
<asp:CheckBox ID="cbxIdSortBy" runat="server" /></td></tr></table>
<asp:Button ID="btnSearch" runat="server" OnClick="btnSearch_Click" Text="Search" />
<asp:Button ID="btnClearSearch" runat="server" OnClick="btnClearSearch_Click" Text="ClearSearch" />
<asp:DropDownList ID="ddlFindReturnCode" runat="server" />
<table><tr id="rowByFRBDIN" runat="server"><td></td></tr></table>
<table><tr id="rowByFRBDINDate" runat="server"><td></td></tr></table>
<table><tr><td id="tdPayorSequenceNum" runat="server"></td></tr></table>
</asp:Panel>
<asp:Panel ID="pnlMatches" runat="server">
<asp:Button ID="btnSearchMatchesBack" runat="server" OnClick="btnSearchMatchesBack_Click" Text="SearchMatchesBack" />
<uc:ucCriteriaSummary ID="criteriaSummary" runat="server" />
<uc:ucBrowseItems ID="ucBrowseItems1" runat="server" ShowReturnFiles="true" />
</asp:Panel>
<asp:Panel ID="pnlSelectedItem" runat="server">
<asp:Button ID="ButtonReturnToList" runat="server" OnClick="ButtonReturnToList_Click" Text="ButtonReturnToList" />
<asp:Button ID="btnAccept" runat="server" OnClick="btnAccept_Click" Text="Accept" />
<asp:Button ID="btnPrint" runat="server" Text="Print" />
<uc:ucItemDetail ID="itemDetailControl" runat="server" OnControlErrorHandler="OnControlErrorHandler" />
<uc:ucBusinessQueueItem ID="businessQueueItemControl" runat="server" OnNavigateBack="ButtonReturnToList_Click" />
</asp:Panel>
</asp:Content>
