<%@ Control Language="C#" Inherits="ucBrowseBundles" %>
<asp:ObjectDataSource ID="odsBundles" runat="server" TypeName="X9Wrapper" SelectMethod="SummaryByBundle" OnSelecting="odsBundles_Selecting" OnSelected="odsBundles_Selected" />
<asp:ObjectDataSource ID="odsItemCategories" runat="server" TypeName="X9Wrapper" />
<asp:Repeater ID="rptBundles" runat="server" DataSourceID="odsBundles" OnItemCommand="rptBundles_ItemCommand" OnItemDataBound="rptBundles_ItemDataBound">
<HeaderTemplate><table class="grid"><tr><th>Bundle</th><th>Items</th><th>Amount</th><th>Duplicates</th><th>Dups Returned</th><th>Waiting Review</th><th>Marked for Return</th><th>Returned</th><th>Dups Deposited</th><th>Marked for Deposit</th><th>Deposited</th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:LinkButton ID="hylBundle" runat="server" CommandName="Select" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("X9BundleID") %>' /></td>
<td><asp:Label ID="lblNumItems" runat="server" Text='<%# Eval("NumItems") ?? 0 %>' /></td><td><%# Eval("TotalItemAmount", "{0:C}") %></td>
<td><asp:LinkButton ID="hylDuplicates" runat="server" CommandName="ShowDuplicates" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumDuplicateItemsDetected") %>' /><asp:Label ID="lblDuplicates" runat="server" Text='<%# Eval("NumDuplicateItemsDetected") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylDupsReturned" runat="server" CommandName="ShowDupsReturned" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumDuplicateItemsReturned") %>' /><asp:Label ID="lblDupsReturned" runat="server" Text='<%# Eval("NumDuplicateItemsReturned") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylWaitingReview" runat="server" CommandName="ShowWaitingReview" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumItemsWaitingReview") %>' /><asp:Label ID="lblWaitingReview" runat="server" Text='<%# Eval("NumItemsWaitingReview") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylMarkedReturn" runat="server" CommandName="ShowMarkedReturn" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumItemsMarkedForReturn") %>' /><asp:Label ID="lblMarkedReturn" runat="server" Text='<%# Eval("NumItemsMarkedForReturn") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylReturned" runat="server" CommandName="ShowReturned" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumItemsReturned") %>' /><asp:Label ID="lblReturned" runat="server" Text='<%# Eval("NumItemsReturned") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylDupsDeposited" runat="server" CommandName="ShowDupsDeposited" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumDuplicateItemsDeposited") %>' /><asp:Label ID="lblDupsDeposited" runat="server" Text='<%# Eval("NumDuplicateItemsDeposited") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylMarkedDeposit" runat="server" CommandName="ShowMarkedDeposit" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumItemsMarkedForDeposit") %>' /><asp:Label ID="lblMarkedDeposit" runat="server" Text='<%# Eval("NumItemsMarkedForDeposit") ?? 0 %>' /></td>
<td><asp:LinkButton ID="hylDeposited" runat="server" CommandName="ShowDeposited" CommandArgument='<%# Eval("BundleID") %>' Text='<%# Eval("NumItemsDeposited") %>' /><asp:Label ID="lblDeposited" runat="server" Text='<%# Eval("NumItemsDeposited") ?? 0 %>' /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:Label ID="lblNoneFound" runat="server" Text="None found." Visible="false" />
