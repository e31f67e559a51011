<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ReturnDeposits" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Literal ID="_ltlOldestRecordedDateTime" runat="server" />
<asp:Literal ID="ltlCashLetterName" runat="server" />
<asp:Panel ID="pnlBreadCrumb" runat="server"></asp:Panel>
<asp:Repeater ID="rptMainGrid" runat="server" OnItemCommand="rptMainGrid_OnItemCommand" OnItemDataBound="rptMainGrid_OnRowDataBound"><ItemTemplate>
    <asp:HiddenField ID="hdnCashLetterDate" runat="server" />
    <asp:HiddenField ID="hdnRecordId" runat="server" />
    <asp:HiddenField ID="hdnRecordName" runat="server" />
    <asp:LinkButton ID="hylItemCategory" runat="server" Text="hylItemCategory" />
    <asp:Label ID="lblItemCategory" runat="server" />
    <asp:Literal ID="ltlOldestRecordedDateTime" runat="server" />
    <table><tr id="rowDateHeader" runat="server"><td></td></tr></table>
    <table><tr id="rowDateHeaderSpacer" runat="server"><td></td></tr></table>
</ItemTemplate></asp:Repeater>
<asp:ObjectDataSource ID="odsActiveCashLetters" runat="server" SelectMethod="SummaryByCashLetter" OnSelected="odsActiveCashLetters_OnSelected" OnSelecting="odsActiveCashLetters_Selecting" TypeName="X9Wrapper" ><SelectParameters><asp:Parameter Name="pageCount" Direction="Output" Type="Int32" /></SelectParameters></asp:ObjectDataSource>
<asp:ObjectDataSource ID="odsBundles" runat="server" SelectMethod="SummaryByBundle" OnSelecting="odsBundles_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="odsActiveCashLettersSummary" runat="server" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="odsItemCategories" runat="server" TypeName="X9Wrapper" />
<asp:Repeater ID="rptPager" runat="server"><ItemTemplate></ItemTemplate></asp:Repeater>
<table><tr id="rowPager" runat="server"><td></td></tr></table>
<asp:Button ID="btnReturnToHome" runat="server" OnClick="btnReturnToHome_OnClick" Text="ReturnToHome" />
<asp:LinkButton ID="lnkPage" runat="server" OnClick="lnkPage_Click" Text="Page" />
<asp:Repeater ID="rptActiveCashLetterSummary" runat="server" OnItemDataBound="rptActiveCashLetterSummary_OnItemDataBound"><ItemTemplate></ItemTemplate></asp:Repeater>
</asp:Content>
