<%@ Page Language="C#" Inherits="AMP_RoleTest" %>
<!DOCTYPE html>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:Label ID="lblCurrentUser" runat="server" />
<asp:RadioButtonList ID="RadioButtonList1" runat="server" OnSelectedIndexChanged="RadioButtonList1_SelectedIndexChanged" AutoPostBack="true" />
<asp:TextBox ID="TextBox1" runat="server" />
<asp:Button ID="btnCheck" runat="server" OnClick="btnCheck_Click" Text="Check" />
<asp:Label ID="lblResults" runat="server" />
</form>
</body></html>
