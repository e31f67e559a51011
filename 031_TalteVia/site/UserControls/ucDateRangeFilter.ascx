<%@ Control Language="C#" Inherits="ucDateRangeFilter" %>
<%@ Register TagPrefix="uc" TagName="RefreshButton" Src="~/UserControls/RefreshButton.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucCalendar" Src="~/UserControls/ucCalendar.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<x9:DJDropDownList ID="ddlRange" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlRange_SelectedIndexChanged">
  <asp:ListItem Value="Custom">Custom</asp:ListItem>
  <asp:ListItem Value="Today">Today</asp:ListItem>
  <asp:ListItem Value="Yesterday">Yesterday</asp:ListItem>
  <asp:ListItem Value="Week To Date">Week To Date</asp:ListItem>
  <asp:ListItem Value="Last Week">Last Week</asp:ListItem>
  <asp:ListItem Value="Month To Date">Month To Date</asp:ListItem>
  <asp:ListItem Value="Last Month">Last Month</asp:ListItem>
  <asp:ListItem Value="This Month">This Month</asp:ListItem>
  <asp:ListItem Value="Year To Date">Year To Date</asp:ListItem>
  <asp:ListItem Value="Last Year">Last Year</asp:ListItem>
  <asp:ListItem Value="This Year">This Year</asp:ListItem>
  <asp:ListItem Value="AllToDate">All To Date</asp:ListItem>
  <asp:ListItem Value="All">All</asp:ListItem>
</x9:DJDropDownList>
From <asp:TextBox ID="txtFromDate" runat="server" AutoPostBack="true" OnTextChanged="txtFromDate_TextChanged" />
<asp:ImageButton ID="imgFromDate" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="..." OnClick="imgFromDate_Click" />
To <asp:TextBox ID="txtToDate" runat="server" AutoPostBack="true" OnTextChanged="txtToDate_TextChanged" />
<asp:ImageButton ID="imgToDate" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="..." OnClick="imgToDate_Click" />
<uc:RefreshButton ID="btnRefresh" runat="server" OnRefreshButtonClicked="btnRefresh_RefreshButtonClicked" />
<uc:ucCalendar ID="ucCalendar1" runat="server" Visible="false" />
