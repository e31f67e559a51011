<%@ Control Language="C#" Inherits="ucBrowseBundles" %>
<asp:Repeater ID="rptBundles" runat="server" OnItemCommand="rptBundles_ItemCommand" OnItemDataBound="rptBundles_ItemDataBound"><ItemTemplate>
    <asp:LinkButton ID="hylBundle" runat="server" Text="hylBundle" />
    <asp:LinkButton ID="hylDeposited" runat="server" Text="hylDeposited" />
    <asp:LinkButton ID="hylDuplicates" runat="server" Text="hylDuplicates" />
    <asp:LinkButton ID="hylDupsDeposited" runat="server" Text="hylDupsDeposited" />
    <asp:LinkButton ID="hylDupsReturned" runat="server" Text="hylDupsReturned" />
    <asp:LinkButton ID="hylMarkedDeposit" runat="server" Text="hylMarkedDeposit" />
    <asp:LinkButton ID="hylMarkedReturn" runat="server" Text="hylMarkedReturn" />
    <asp:LinkButton ID="hylReturned" runat="server" Text="hylReturned" />
    <asp:LinkButton ID="hylWaitingReview" runat="server" Text="hylWaitingReview" />
    <asp:Label ID="lblDeposited" runat="server" />
    <asp:Label ID="lblDuplicates" runat="server" />
    <asp:Label ID="lblDupsDeposited" runat="server" />
    <asp:Label ID="lblDupsReturned" runat="server" />
    <asp:Label ID="lblMarkedDeposit" runat="server" />
    <asp:Label ID="lblMarkedReturn" runat="server" />
    <asp:Label ID="lblNumItems" runat="server" />
    <asp:Label ID="lblReturned" runat="server" />
    <asp:Label ID="lblWaitingReview" runat="server" />
</ItemTemplate></asp:Repeater>
<asp:Label ID="lblNoneFound" runat="server" />
<asp:ObjectDataSource ID="odsBundles" runat="server" OnSelected="odsBundles_Selected" OnSelecting="odsBundles_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="odsItemCategories" runat="server" TypeName="X9Wrapper" />
