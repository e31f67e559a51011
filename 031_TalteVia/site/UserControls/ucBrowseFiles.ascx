<%@ Control Language="C#" Inherits="ucBrowseFiles" %>
<asp:Repeater ID="rptFiles" runat="server" OnItemCommand="rptFiles_ItemCommand" OnItemDataBound="rptFiles_ItemDataBound"><ItemTemplate>
    <asp:LinkButton ID="hylFile" runat="server" Text="hylFile" />
    <asp:LinkButton ID="hylFileDeposited" runat="server" Text="hylFileDeposited" />
    <asp:LinkButton ID="hylFileDuplicates" runat="server" Text="hylFileDuplicates" />
    <asp:LinkButton ID="hylFileDupsDeposited" runat="server" Text="hylFileDupsDeposited" />
    <asp:LinkButton ID="hylFileDupsReturned" runat="server" Text="hylFileDupsReturned" />
    <asp:LinkButton ID="hylFileMarkedDeposit" runat="server" Text="hylFileMarkedDeposit" />
    <asp:LinkButton ID="hylFileMarkedReturn" runat="server" Text="hylFileMarkedReturn" />
    <asp:LinkButton ID="hylFileRemove" runat="server" Text="hylFileRemove" />
    <asp:LinkButton ID="hylFileReturned" runat="server" Text="hylFileReturned" />
    <asp:LinkButton ID="hylFileWaitingReview" runat="server" Text="hylFileWaitingReview" />
    <asp:LinkButton ID="hylNumItems" runat="server" Text="hylNumItems" />
    <asp:Label ID="lblAmount" runat="server" />
    <asp:Label ID="lblDate" runat="server" />
    <asp:Label ID="lblFile" runat="server" />
    <asp:Label ID="lblFileDeposited" runat="server" />
    <asp:Label ID="lblFileDuplicates" runat="server" />
    <asp:Label ID="lblFileDupsDeposited" runat="server" />
    <asp:Label ID="lblFileDupsReturned" runat="server" />
    <asp:Label ID="lblFileMarkedDeposit" runat="server" />
    <asp:Label ID="lblFileMarkedReturn" runat="server" />
    <asp:Label ID="lblFileReturned" runat="server" />
    <asp:Label ID="lblFileWaitingReview" runat="server" />
    <asp:Label ID="lblNumItems" runat="server" />
    <asp:Label ID="lblTotalReturnedItemAmount" runat="server" />
</ItemTemplate></asp:Repeater>
<asp:Label ID="lblNoneFound" runat="server" />
<asp:ObjectDataSource ID="odsFiles" runat="server" OnSelecting="odsFiles_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="odsItemCategories" runat="server" TypeName="X9Wrapper" />
