<%@ Control Language="C#" Inherits="ucCalendar" %>
<asp:Calendar ID="Calendar" runat="server" OnSelectionChanged="Calendar_SelectionChanged" />
<asp:Button ID="btnClose" runat="server" OnClick="btnClose_Click" Text="Close" />
<asp:TextBox ID="txtDateName" runat="server" />
