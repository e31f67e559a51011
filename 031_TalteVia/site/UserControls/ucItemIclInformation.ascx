<%@ Control Language="C#" Inherits="ucItemIclInformation" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>ICL Information</HeaderTemplate>
<ContentTemplate>
<asp:FormView ID="frmIclInformation" runat="server"><ItemTemplate></ItemTemplate></asp:FormView>
<asp:LinkButton ID="lnkReturnReferenceNumber" runat="server" OnClick="lnkReturnReferenceNumber_OnClick" OnInit="lnkReturnReferenceNumber_OnInit" Text="ReturnReferenceNumber" />
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
