<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ShowDBLog" %>
<%@ Register TagPrefix="uc" TagName="ucDBLogDisplay" Src="~/UserControls/ucDBLogDisplay.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<uc:ucDBLogDisplay ID="ucDBLogDisplay1" runat="server" />
</asp:Content>
