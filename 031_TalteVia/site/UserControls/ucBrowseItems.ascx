<%@ Control Language="C#" Inherits="ucBrowseItems" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<script type="text/javascript" src="<%= ResolveUrl("~/js/ItemRows.js") %>"></script>
<asp:Panel ID="pnlStatusFilter" runat="server">
  <asp:RadioButtonList ID="rblStatus" runat="server" RepeatDirection="Horizontal" AutoPostBack="true" OnSelectedIndexChanged="rblStatus_SelectedIndexChanged" />
</asp:Panel>
<asp:Panel ID="pnlPageSizeSelector" runat="server">
  Page size: <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPageSize_SelectedIndexChanged">
    <asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
  </asp:DropDownList>
  <asp:Button ID="btnRefresh" runat="server" Text="Refresh" OnClick="btnRefresh_RefreshButtonClicked" />
</asp:Panel>
<x9:PagingGridView ID="grdMatches" runat="server" AllowPaging="true" AutoGenerateColumns="false" DataKeyNames="ItemID,ReturnItemID,CreditItemID"
    OnSelectedIndexChanged="grdMatches_SelectedIndexChanged" OnPageIndexChanging="grdMatches_PageIndexChanging"
    OnRowDataBound="grdMatches_RowDataBound" OnRowCommand="grdMatches_OnRowCommand">
  <Columns>
    <asp:CommandField ShowSelectButton="true" SelectText="View" />
    <asp:TemplateField HeaderText="Item Status"><ItemTemplate>
      <asp:Image ID="imgStatus" runat="server" />
      <asp:Label ID="lblStatus" runat="server" Visible="false" Text='<%# Eval("ItemStatusText") %>' />
    </ItemTemplate></asp:TemplateField>
    <asp:BoundField DataField="PayorSequenceNum" HeaderText="DIN" />
    <asp:BoundField DataField="SequenceNum" HeaderText="Sequence #" />
    <asp:BoundField DataField="ItemAmount" HeaderText="Amount" DataFormatString="{0:C}" />
    <asp:BoundField DataField="RoutingNum" HeaderText="Routing" />
    <asp:BoundField DataField="AccountNumber" HeaderText="MICR Account" />
    <asp:BoundField DataField="OnUs" HeaderText="On Us" />
    <asp:BoundField DataField="CheckNumber" HeaderText="Check #" />
    <asp:BoundField DataField="ItemCategoryName" HeaderText="Queue" />
    <asp:BoundField DataField="RoutingRule" HeaderText="Routing Rule" />
    <asp:BoundField DataField="ReturnRef" HeaderText="Return Reference" />
    <asp:BoundField DataField="IsSplit" HeaderText="Split" />
    <asp:BoundField DataField="RecordedDateTime" HeaderText="Recorded" />
    <asp:BoundField DataField="IsIncoming" HeaderText="I/O" />
    <asp:TemplateField HeaderText="Status"><ItemTemplate>
      <asp:TextBox ID="hdnID" runat="server" style="display:none" />
      <input type="button" id="btnStatus" runat="server" />
      <asp:DropDownList ID="ddlStatus" runat="server" Visible="false" />
    </ItemTemplate></asp:TemplateField>
    <asp:TemplateField HeaderText="Reason for Return"><ItemTemplate>
      <asp:DropDownList ID="ddlReasons" runat="server" />
      <asp:Label ID="lblReason" runat="server" Visible="false" />
      <asp:Image ID="imgReasonError" runat="server" ImageUrl="~/Images/Clear.gif" />
    </ItemTemplate></asp:TemplateField>
    <asp:TemplateField HeaderText="Return Routing #"><ItemTemplate>
      <asp:TextBox ID="txtRoutingNum" runat="server" Text='<%# Eval("ReturnRoutingNum") %>' />
      <asp:Label ID="lblRoutingNum" runat="server" Visible="false" Text='<%# Eval("ReturnRoutingNum") %>' />
      <asp:Image ID="imgRoutingError" runat="server" ImageUrl="~/Images/Clear.gif" />
    </ItemTemplate></asp:TemplateField>
    <asp:TemplateField><ItemTemplate>
      <input type="button" id="btnSave" runat="server" value="Save" />
      <asp:LinkButton runat="server" CommandName="Release" CommandArgument='<%# Container.DisplayIndex %>' Text="Release" />
    </ItemTemplate></asp:TemplateField>
  </Columns>
</x9:PagingGridView>
