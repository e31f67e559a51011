<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9BusinessQueue" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:LinkButton ID="btnReturnToCashLetter" runat="server" OnClick="btnReturnToCashLetter_OnClick" Text="ReturnToCashLetter" />
<asp:Literal ID="ltlCashLetterName" runat="server" />
<table><tr id="rowBreadCrumbCashLetter" runat="server"><td></td></tr></table>
<asp:Literal ID="ltlBundleName" runat="server" />
<table><tr id="rowBreadCrumbBundle" runat="server"><td></td></tr></table>
<asp:Label ID="ltlQueueName" runat="server" />
<asp:Label ID="lblType" runat="server" />
<asp:Label ID="lblItemCount" runat="server" />
<asp:Label ID="ltlTotalAmount" runat="server" />
<asp:Repeater ID="rptSubQueues" runat="server" OnItemCommand="rptSubQueues_OnItemCommand"><ItemTemplate></ItemTemplate></asp:Repeater>
<asp:DropDownList ID="ddlPageSize" runat="server" OnSelectedIndexChanged="ddlPageSize_OnSelectedIndexChanged" AutoPostBack="true" />
<x9:PagingGridView ID="grdBusinessQueue" runat="server" OnPageIndexChanging="grdBusinessQueue_OnPageIndexChanging" OnRowCommand="grdBusinessQueue_OnRowCommand" OnRowDataBound="grdBusinessQueue_OnRowDataBound" OnSelectedIndexChanged="grdBusinessQueue_OnSelectedIndexChanged" AutoPostBack="true" OnSorting="grdBusinessQueue_OnSorting" AllowPaging="true" AutoGenerateColumns="true"></x9:PagingGridView>
<asp:Button ID="btnReturnToHome" runat="server" OnClick="btnReturnToHome_OnClick" Text="ReturnToHome" />
</asp:Content>
