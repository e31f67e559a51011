<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9BusinessQueue" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:LinkButton ID="btnReturnToCashLetter" runat="server" OnClick="btnReturnToCashLetter_OnClick" Text="ReturnToCashLetter" />
<asp:Literal ID="ltlCashLetterName" runat="server" />
<table><tr id="rowBreadCrumbCashLetter" runat="server"><td></td></tr></table>
<asp:Literal ID="ltlBundleName" runat="server" />
<table><tr id="rowBreadCrumbBundle" runat="server"><td></td></tr></table>
<asp:Label ID="ltlQueueName" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:Label ID="lblItemCount" runat="server" />
<asp:Label ID="ltlTotalAmount" runat="server" />
<asp:Repeater ID="rptSubQueues" runat="server" OnItemCommand="rptSubQueues_OnItemCommand"><ItemTemplate>
  <asp:LinkButton ID="lnkSubQueue" runat="server" CommandName="SelectSubQueue" CommandArgument='<%# Eval("ItemStatus.id") %>' Text='<%# Eval("ItemStatus.name") + " (" + Eval("Count") + ")" %>' />
</ItemTemplate></asp:Repeater>
<asp:DropDownList ID="ddlPageSize" runat="server" OnSelectedIndexChanged="ddlPageSize_OnSelectedIndexChanged" AutoPostBack="true">
  <asp:ListItem Value="10" /><asp:ListItem Value="25" Selected="True" /><asp:ListItem Value="50" /><asp:ListItem Value="100" />
</asp:DropDownList>
<x9:PagingGridView ID="grdBusinessQueue" runat="server" OnPageIndexChanging="grdBusinessQueue_OnPageIndexChanging" OnRowCommand="grdBusinessQueue_OnRowCommand" OnRowDataBound="grdBusinessQueue_OnRowDataBound" OnSelectedIndexChanged="grdBusinessQueue_OnSelectedIndexChanged" AutoPostBack="true" OnSorting="grdBusinessQueue_OnSorting" AllowPaging="true" AllowSorting="true" AutoGenerateColumns="false" DataKeyNames="ItemID,ReturnItemID,CreditItemID">
  <Columns>
    <asp:CommandField ShowSelectButton="true" SelectText="Open" />
    <asp:BoundField HeaderText="Return Item ID" DataField="ReturnItemID" SortExpression="ReturnItemID" />
    <asp:BoundField HeaderText="Amount" DataField="ItemAmount" SortExpression="ItemAmount" DataFormatString="{0:C}" />
    <asp:BoundField HeaderText="Routing" DataField="RoutingNum" SortExpression="RoutingNum" />
    <asp:BoundField HeaderText="Account #" DataField="AccountNumber" SortExpression="AccountNum" />
    <asp:BoundField HeaderText="Check #" DataField="CheckNumber" SortExpression="CheckNum" />
    <asp:BoundField HeaderText="ECE Sequence" DataField="SequenceNum" SortExpression="SequenceNum" />
    <asp:BoundField HeaderText="DIN" DataField="PayorSequenceNum" SortExpression="PayorSequenceNum" />
    <asp:BoundField HeaderText="Recorded" DataField="RecordedDateTime" SortExpression="RecordedDateTime" />
    <asp:BoundField HeaderText="Reserved By" DataField="ReservedUserName" SortExpression="ReservedUserName" />
    <asp:ButtonField CommandName="Release" Text="Release" />
  </Columns>
</x9:PagingGridView>
<asp:Button ID="btnReturnToHome" runat="server" OnClick="btnReturnToHome_OnClick" Text="ReturnToHome" />
</asp:Content>
