<%@ Control Language="C#" Inherits="ucItemIclInformation" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<asp:FormView ID="frmIclInformation" runat="server"><ItemTemplate></ItemTemplate></asp:FormView>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent" />
<asp:LinkButton ID="lnkReturnReferenceNumber" runat="server" OnClick="lnkReturnReferenceNumber_OnClick" OnInit="lnkReturnReferenceNumber_OnInit" Text="ReturnReferenceNumber" />
