<%@ Control Language="C#" Inherits="ucItemMicrLine" %>
<asp:FormView ID="frmMicr" runat="server"><ItemTemplate>
    <asp:TextBox ID="txtItemAmountNoDecimal" runat="server" />
</ItemTemplate></asp:FormView>
