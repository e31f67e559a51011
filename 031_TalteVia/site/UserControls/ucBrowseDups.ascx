<%@ Control Language="C#" Inherits="ucBrowseDups" %>
<%@ Register TagPrefix="uc" TagName="RefreshButton" Src="~/UserControls/RefreshButton.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<script type="text/javascript" src="<%= ResolveUrl("~/js/ItemRows.js") %>"></script>
<h3>Duplicates <asp:Label ID="lblHeader" runat="server" /></h3>
<asp:Panel ID="pnlMarkAll" runat="server">
  Reason: <asp:DropDownList ID="ddlReturnReasonAll" runat="server" />
  <asp:Button ID="btnMark" runat="server" OnClick="btnMark_Click" Text="Mark All for Return" />
  <asp:Button ID="btnUnMark" runat="server" OnClick="btnUnMark_Click" Text="Unmark All" />
</asp:Panel>
<asp:UpdatePanel ID="upanelProgress" runat="server" UpdateMode="Conditional" OnLoad="upanelProgress_Load"><ContentTemplate>
  <asp:Timer ID="timerProgress" runat="server" Interval="1000" Enabled="false" />
  <asp:Label ID="lblProgress" runat="server" />
  <asp:Button ID="btnCancel" runat="server" OnClick="btnCancel_Click" Text="Cancel" />
</ContentTemplate></asp:UpdatePanel>
Page size: <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPageSize_SelectedIndexChanged">
  <asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
</asp:DropDownList>
<uc:RefreshButton ID="btnRefresh" runat="server" OnRefreshButtonClicked="btnRefresh_RefreshButtonClicked" />
<x9:PagingGridView ID="grdMatches" runat="server" AllowPaging="true" AutoGenerateColumns="false" DataKeyNames="ItemID"
    OnRowCommand="grdMatches_OnRowCommand" OnPageIndexChanging="grdMatches_PageIndexChanging"
    OnRowDataBound="grdMatches_RowDataBound" OnSelectedIndexChanged="grdMatches_SelectedIndexChanged">
  <Columns>
    <asp:CommandField ShowSelectButton="true" SelectText="View" />
    <asp:BoundField DataField="PayorSequenceNum" HeaderText="DIN" />
    <asp:TemplateField HeaderText="Type"><ItemTemplate>
      <asp:Label ID="lblDupType" runat="server" Text='<%# (bool?)Eval("IsTheDuplicate") == true ? "Duplicate" : "Original" %>' />
      <asp:Label ID="lblItemID" runat="server" Text='<%# Eval("ItemID") %>' />
    </ItemTemplate></asp:TemplateField>
    <asp:BoundField DataField="ItemAmount" HeaderText="Amount" DataFormatString="{0:C}" />
    <asp:BoundField DataField="RoutingNum" HeaderText="Routing" />
    <asp:BoundField DataField="AccountNumber" HeaderText="Account" />
    <asp:BoundField DataField="CheckNumber" HeaderText="Check #" />
    <asp:BoundField DataField="RecordedDateTime" HeaderText="Received" />
    <asp:TemplateField HeaderText="Status"><ItemTemplate>
      <asp:TextBox ID="hdnID" runat="server" style="display:none" Text='<%# Eval("ItemID") %>' />
      <input type="button" id="btnStatus" runat="server" />
      <asp:Label ID="lblStatus" runat="server" Visible="false" />
      <asp:Label ID="lblDupStatus" runat="server" />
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
