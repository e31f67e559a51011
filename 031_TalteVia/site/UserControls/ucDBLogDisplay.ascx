<%@ Control Language="C#" Inherits="ucDBLogDisplay" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<asp:Button ID="btnBack" runat="server" OnClick="btnBack_OnClick" Text="Back" Visible="false" />
<fieldset><legend>Filter</legend>
  <uc:ucDateRangeFilter ID="ucDateRangeFilter1" runat="server" />
  <asp:CheckBox ID="chkShowErrors" runat="server" Text="Errors" Checked="true" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBox ID="chkShowWarnings" runat="server" Text="Warnings" Checked="true" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBox ID="chkShowInformation" runat="server" Text="Information" Checked="true" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBox ID="chkShowTechy" runat="server" Text="Technical" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBox ID="chkShowItemInfo" runat="server" Text="Item Information" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBox ID="chkShowItemAudit" runat="server" Text="Item Audit" AutoPostBack="true" OnCheckedChanged="chkShowItemAudit_OnCheckedChanged" />
  <asp:CheckBox ID="chkShowDetails" runat="server" Text="Details" AutoPostBack="true" OnCheckedChanged="OnFilterChanged" />
  <asp:CheckBoxList ID="chkLstFileTypes" runat="server" RepeatDirection="Horizontal" AutoPostBack="true" OnSelectedIndexChanged="OnFilterChanged">
    <asp:ListItem Value="Incoming">Incoming</asp:ListItem>
    <asp:ListItem Value="Outgoing">Outgoing</asp:ListItem>
  </asp:CheckBoxList>
  User: <asp:DropDownList ID="ddlUsers" runat="server" AutoPostBack="true" OnSelectedIndexChanged="OnFilterChanged" />
  <asp:Panel ID="pnlRRN" runat="server">RRN <asp:TextBox ID="txtRrnLow" runat="server" ValidationGroup="LogFilter" /> to <asp:TextBox ID="txtRrnHigh" runat="server" ValidationGroup="LogFilter" /></asp:Panel>
  <asp:Panel ID="pnlDIN" runat="server"><fieldset><legend id="legendDIN" runat="server">DIN</legend><asp:TextBox ID="txtDinLow" runat="server" ValidationGroup="LogFilter" /> to <asp:TextBox ID="txtDinHigh" runat="server" ValidationGroup="LogFilter" /></fieldset></asp:Panel>
  <asp:Button runat="server" Text="Filter" OnClick="OnFilterChanged" ValidationGroup="LogFilter" />
</fieldset>
<fieldset id="fieldSetAuditTypes" runat="server" visible="false"><legend>Audit Types</legend>
  <asp:Button ID="btnAuditTypesSelectAll" runat="server" OnClick="btnAuditTypesSelectAll_OnClick" Text="Select All" />
  <asp:Button ID="btnAuditTypesDeselectAll" runat="server" OnClick="btnAuditTypesDeselectAll_OnClick" Text="Deselect All" />
  <asp:Button ID="btnAuditTypesDefaultItem" runat="server" OnClick="btnAuditTypesDefaultItem_OnClick" Text="Item Defaults" />
  <asp:Button ID="btnAuditTypesDefaultFile" runat="server" OnClick="btnAuditTypesDefaultFile_OnClick" Text="File Defaults" />
  <asp:Repeater ID="rptAuditTypes" runat="server"><ItemTemplate>
    <asp:CheckBox ID="chkAuditType" runat="server" Text='<%# System.Text.RegularExpressions.Regex.Replace(Container.DataItem.ToString(), "(\\B[A-Z])", " $1") %>' />
  </ItemTemplate></asp:Repeater>
</fieldset>
Page size: <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPageSize_OnSelectedIndexChanged">
  <asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
</asp:DropDownList>
<x9:PagingGridView ID="gvwDBLog" runat="server" AllowPaging="true" AutoGenerateColumns="false" OnPageIndexChanging="gvwDBLog_OnPageIndexChanging">
  <Columns>
    <asp:BoundField DataField="LogDateTime" HeaderText="Date/Time" />
    <asp:BoundField DataField="LogTypeText" HeaderText="Severity" />
    <asp:BoundField DataField="UserName" HeaderText="User" />
    <asp:BoundField DataField="Subject" HeaderText="Subject" />
    <asp:BoundField DataField="MessageWeb" HeaderText="Message" HtmlEncode="false" />
    <asp:BoundField DataField="AuditTypeText" HeaderText="Audit Type" />
    <asp:BoundField DataField="AuditBeforeText" HeaderText="Audit From" />
    <asp:BoundField DataField="AuditAfterText" HeaderText="Audit To" />
    <asp:BoundField DataField="RRN" HeaderText="RRN" />
    <asp:BoundField DataField="PayorSequenceNum" HeaderText="DIN" />
    <asp:BoundField DataField="FileRef" HeaderText="FileRef" />
    <asp:BoundField DataField="ItemID" HeaderText="Item" />
    <asp:BoundField DataField="ReturnItemID" HeaderText="Return Item" />
    <asp:BoundField DataField="ItemCategoryName" HeaderText="Item Category" />
    <asp:BoundField DataField="ItemStatus" HeaderText="Item Status" />
    <asp:BoundField DataField="Benchmark" HeaderText="Benchmark" />
    <asp:BoundField DataField="TechyInfoWeb" HeaderText="Techy Info" HtmlEncode="false" />
    <asp:BoundField DataField="Computer" HeaderText="Computer" />
    <asp:BoundField DataField="Source" HeaderText="Source" />
  </Columns>
</x9:PagingGridView>
