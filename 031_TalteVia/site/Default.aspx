<%@ Page Language="C#" Inherits="_Default" %>
<!DOCTYPE html>
<html>
<head runat="server"><title><%= OrganizationName %></title></head>
<body>
<form id="form1" runat="server">
  <img src="<%= WebSiteLogo %>" alt="" />
  <h1><%= OrganizationName %></h1>
  <asp:Panel ID="pnlLogin" runat="server">
    Signing in...
  </asp:Panel>
  <asp:Panel ID="pnlNotAuthorized" runat="server" Visible="false">
    You are not authorized to use this site. Ask your administrator to add your account to one of the site's groups.
  </asp:Panel>
</form>
</body>
</html>
