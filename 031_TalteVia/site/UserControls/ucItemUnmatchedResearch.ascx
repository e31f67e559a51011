<%@ Control Language="C#" Inherits="ucItemUnmatchedResearch" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Unmatched Research</HeaderTemplate>
<ContentTemplate>
<asp:FormView ID="frmUnmatchedResearch" runat="server"><ItemTemplate>
    <asp:Button ID="btnEditDepositAccountNumber" runat="server" Text="EditDepositAccountNumber" />
    <asp:TextBox ID="txtDepositAccountNumber" runat="server" />
</ItemTemplate></asp:FormView>
<asp:Button ID="btnEditDepositAccountNumber" runat="server" OnClick="btnEditDepositAccountNumber_OnClick" Text="EditDepositAccountNumber" />
<asp:LinkButton ID="lnkDownloadPaperCapturePdf" runat="server" OnClick="lnkDownloadPaperCapturePdf_OnClick" OnInit="lnkDownloadPaperCapturePdf_OnInit" Text="DownloadPaperCapturePdf" />
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
