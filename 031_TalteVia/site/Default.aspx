<%@ Page Language="C#" Inherits="_Default" %>
<!DOCTYPE html>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:Panel ID="pnlLogin" runat="server"></asp:Panel>
<asp:Panel ID="pnlNotAuthorized" runat="server"></asp:Panel>
</form>
</body></html>
