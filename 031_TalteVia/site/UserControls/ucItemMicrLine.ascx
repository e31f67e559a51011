<%@ Control Language="C#" Inherits="ucItemMicrLine" %>
<asp:FormView ID="frmMicr" runat="server" DefaultMode="Edit"><EditItemTemplate>
  <table class="micr"><tr><th>Aux On-Us</th><th>EPC</th><th>Routing</th><th>On-Us</th><th>Amount</th></tr>
  <tr><td><asp:TextBox ID="txtAuxOnUs" runat="server" Text='<%# Eval("AuxOnUs") %>' ReadOnly="<%# IsReadOnly %>" /></td>
    <td><asp:TextBox ID="txtEPC" runat="server" Text='<%# Eval("EPC") %>' ReadOnly="<%# IsReadOnly %>" Columns="2" /></td>
    <td><asp:TextBox ID="txtRoutingNum" runat="server" Text='<%# Eval("RoutingNum") %>' ReadOnly="<%# IsReadOnly %>" Columns="9" />
      <asp:RequiredFieldValidator ID="rfvRoutingNum" runat="server" ControlToValidate="txtRoutingNum" Enabled="<%# EnabledRequiredFieldValidation %>" ErrorMessage="Routing number is required" Display="Dynamic" /></td>
    <td><asp:TextBox ID="txtOnUs" runat="server" Text='<%# Eval("OnUs") %>' ReadOnly="<%# IsReadOnly %>" />
      <asp:RequiredFieldValidator ID="rfvOnUs" runat="server" ControlToValidate="txtOnUs" Enabled="<%# EnabledRequiredFieldValidation %>" ErrorMessage="On-Us is required" Display="Dynamic" /></td>
    <td><asp:TextBox ID="txtItemAmountNoDecimal" runat="server" Text='<%# Eval("ItemAmount", DisplayAmountWithDecimal ? "{0:0.00}" : "{0}") %>' ReadOnly="<%# IsAmountReadOnly %>" Columns="12" />
      <asp:RequiredFieldValidator ID="rfvAmount" runat="server" ControlToValidate="txtItemAmountNoDecimal" Enabled="<%# EnabledRequiredFieldValidation %>" ErrorMessage="Amount is required" Display="Dynamic" /></td></tr>
  </table>
</EditItemTemplate></asp:FormView>
