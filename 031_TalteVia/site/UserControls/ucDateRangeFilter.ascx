<%@ Control Language="C#" Inherits="ucDateRangeFilter" %>
<%@ Register TagPrefix="uc" TagName="RefreshButton" Src="~/UserControls/RefreshButton.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucCalendar" Src="~/UserControls/ucCalendar.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:TextBox ID="txtFromDate" runat="server" OnTextChanged="txtFromDate_TextChanged" AutoPostBack="true" />
<asp:ImageButton ID="imgFromDate" runat="server" OnClick="imgFromDate_Click" />
<x9:DJDropDownList ID="ddlRange" runat="server" OnSelectedIndexChanged="ddlRange_SelectedIndexChanged" AutoPostBack="true" />
<uc:RefreshButton ID="btnRefresh" runat="server" OnRefreshButtonClicked="btnRefresh_RefreshButtonClicked" />
<asp:TextBox ID="txtToDate" runat="server" OnTextChanged="txtToDate_TextChanged" AutoPostBack="true" />
<asp:ImageButton ID="imgToDate" runat="server" OnClick="imgToDate_Click" />
<uc:ucCalendar ID="ucCalendar1" runat="server" />
