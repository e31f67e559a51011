<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ReturnDeposits" %>
<%@ Import Namespace="MelsaRia.X9SQL" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlBreadCrumb" runat="server">
  <asp:Button ID="btnReturnToHome" runat="server" OnClick="btnReturnToHome_OnClick" Text="Home" /> &gt; <asp:Literal ID="ltlCashLetterName" runat="server" />
</asp:Panel>
<asp:Repeater ID="rptActiveCashLetterSummary" runat="server" DataSourceID="odsActiveCashLettersSummary" OnItemDataBound="rptActiveCashLetterSummary_OnItemDataBound"><ItemTemplate>
  Oldest: <asp:Literal ID="ltlOldestRecordedDateTime" runat="server" />
</ItemTemplate></asp:Repeater>
<table class="grid">
<asp:Repeater ID="rptMainGrid" runat="server" OnItemCommand="rptMainGrid_OnItemCommand" OnItemDataBound="rptMainGrid_OnRowDataBound"><HeaderTemplate>
  <tr><th>Cash Letter</th><th>Items</th><th>Amount</th>
    <asp:Repeater ID="rptCategoryHeaders" runat="server" DataSource="<%# X9Settings.ItemCategories %>"><ItemTemplate><th><%# Eval("FullName") %></th></ItemTemplate></asp:Repeater></tr>
</HeaderTemplate><ItemTemplate>
  <tr id="rowDateHeaderSpacer" runat="server"><td colspan="3">&nbsp;</td></tr>
  <tr id="rowDateHeader" runat="server"><th colspan="3"><%# Eval("RecordedDateTime", "{0:dddd, MM/dd/yyyy}") %></th></tr>
  <tr>
    <td><asp:HiddenField ID="hdnCashLetterDate" runat="server" Value='<%# Eval("RecordedDateTime") %>' />
      <asp:HiddenField ID="hdnRecordName" runat="server" Value='<%# Eval(Eval("BundleID") == null ? "X9CashLetterID" : "X9BundleID") %>' />
      <asp:LinkButton ID="lnkSelect" runat="server" CommandName="Select" CommandArgument='<%# Eval(Eval("BundleID") == null ? "CLID" : "BundleID") %>' Text='<%# Eval(Eval("BundleID") == null ? "X9CashLetterID" : "X9BundleID") %>' /></td>
    <td><%# Eval("NumItems") %></td><td><%# Eval("TotalItemAmount", "{0:C}") %></td>
    <asp:Repeater ID="rptItemCategories" runat="server" DataSource="<%# X9Settings.ItemCategories %>" OnItemDataBound="OnBindItemCategoryTotal" OnItemCommand="OnItemCategoryCommand"><ItemTemplate>
      <td><asp:HiddenField ID="hdnRecordId" runat="server" Value='<%# DataBinder.Eval(((RepeaterItem)Container.Parent.Parent).DataItem, DataBinder.Eval(((RepeaterItem)Container.Parent.Parent).DataItem, "BundleID") == null ? "CLID" : "BundleID") %>' />
        <asp:HiddenField ID="hdnRecordName" runat="server" Value='<%# DataBinder.Eval(((RepeaterItem)Container.Parent.Parent).DataItem, DataBinder.Eval(((RepeaterItem)Container.Parent.Parent).DataItem, "BundleID") == null ? "X9CashLetterID" : "X9BundleID") %>' />
        <asp:LinkButton ID="hylItemCategory" runat="server" CommandName="ShowItemCategory" CommandArgument='<%# Eval("ItemCategoryID") %>' />
        <asp:Label ID="lblItemCategory" runat="server" /></td>
    </ItemTemplate></asp:Repeater>
  </tr>
</ItemTemplate></asp:Repeater>
  <tr id="rowPager" runat="server"><td colspan="3">Page:
    <asp:Repeater ID="rptPager" runat="server"><ItemTemplate>
      <asp:LinkButton ID="lnkPage" runat="server" OnClick="lnkPage_Click" CommandArgument="<%# Container.DataItem %>" Text="<%# (int)Container.DataItem + 1 %>" />
    </ItemTemplate></asp:Repeater></td></tr>
</table>
<asp:ObjectDataSource ID="odsActiveCashLetters" runat="server" SelectMethod="SummaryByCashLetter" OnSelected="odsActiveCashLetters_OnSelected" OnSelecting="odsActiveCashLetters_Selecting" TypeName="X9Wrapper"><SelectParameters><asp:Parameter Name="pageCount" Direction="Output" Type="Int32" /></SelectParameters></asp:ObjectDataSource>
<asp:ObjectDataSource ID="odsBundles" runat="server" SelectMethod="SummaryByBundle" OnSelecting="odsBundles_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="odsActiveCashLettersSummary" runat="server" TypeName="X9Wrapper" SelectMethod="GetActiveCashLettersGrandItemSummary" />
<asp:ObjectDataSource ID="odsItemCategories" runat="server" TypeName="X9Wrapper" />
</asp:Content>
