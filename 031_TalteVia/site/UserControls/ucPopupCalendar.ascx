<%@ Control Language="C#" Inherits="GaltaVia.ucPopupCalendar" %>
<asp:Calendar ID="Calendar" runat="server" OnSelectionChanged="Calendar_SelectionChanged" />
<asp:Calendar ID="CalendarContent" runat="server" />
<asp:TextBox ID="TextBoxDate" runat="server" />
