<%@ Control Language="C#" Inherits="RefreshButton" %>
<asp:Button ID="btnRefresh" runat="server" OnClick="btnRefresh_Click" Text="Refresh" />
