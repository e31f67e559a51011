<%@ Control Language="C#" Inherits="ucItemImageAndMicr" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageView" Src="~/UserControls/ucItemImageView.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemMicrLine" Src="~/UserControls/ucItemMicrLine.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Image and MICR</HeaderTemplate>
<ContentTemplate>
<uc:ucItemImageView ID="ucItemImageView" runat="server" OnControlErrorHandler="ucItemImageView_OnControlErrorHandler" />
<uc:ucItemMicrLine ID="ucItemMicrLine" runat="server" />
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
