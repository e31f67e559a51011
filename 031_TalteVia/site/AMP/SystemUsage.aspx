<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="SystemUsage" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Button ID="btnClose" runat="server" Text="Close" />
<asp:CheckBox ID="cbxPaging" runat="server" />
<asp:DataGrid ID="grdUsage" runat="server" />
<asp:Label ID="lblUser" runat="server" />
<asp:Panel ID="pnlDetail" runat="server"></asp:Panel>
<asp:Panel ID="pnlSummary" runat="server"></asp:Panel>
<asp:RadioButtonList ID="rblRange" runat="server" />
<asp:TextBox ID="txtOrderBy" runat="server" />
<asp:TextBox ID="txtPrevOrderBy" runat="server" />
<asp:TextBox ID="txtUpDown" runat="server" />
<uc:ucDateRangeFilter ID="ucDateRangeFilter1" runat="server" />
</asp:Content>
