<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9BusinessQueueItem" %>
<%@ Register TagPrefix="uc" TagName="ucBusinessQueueItem" Src="~/UserControls/ucBusinessQueueItem.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<uc:ucBusinessQueueItem ID="itemDetailControl" runat="server" OnControlErrorHandler="itemDetailControl_OnControlErrorHandler" OnNavigateBack="btnBack_Click" />
</asp:Content>
