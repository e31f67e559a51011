<%@ Control Language="C#" Inherits="ucItemReturnsResearch" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Returns Research</HeaderTemplate>
<ContentTemplate>
<asp:FormView ID="frmReturnsResearch" runat="server"><ItemTemplate></ItemTemplate></asp:FormView>
<asp:DropDownList ID="ddlReturnReasons" runat="server" OnDataBinding="ddlReturnReasons_OnDataBinding" />
<asp:DropDownList ID="ddlReturnStatus" runat="server" OnDataBinding="ddlReturnStatus_OnDataBinding" />
<asp:LinkButton ID="lnkDownloadPaperCapturePdf" runat="server" OnClick="lnkDownloadPaperCapturePdf_OnClick" OnInit="lnkDownloadPaperCapturePdf_OnInit" Text="DownloadPaperCapturePdf" />
<asp:LinkButton ID="lnkReturnReferenceNumber" runat="server" OnClick="lnkReturnReferenceNumber_OnClick" OnInit="lnkReturnReferenceNumber_OnInit" Text="ReturnReferenceNumber" />
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
