<%@ Control Language="C#" Inherits="ucItemIclInformation" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>ICL Information</HeaderTemplate>
<ContentTemplate>
<asp:FormView ID="frmIclInformation" runat="server"><ItemTemplate>
  <table class="detail">
  <tr><td>Cash Letter</td><td><%# Eval("X9CashLetterID") %></td><td>Business Date</td><td><%# Eval("CashLetterBusinessDate", "{0:d}") %></td></tr>
  <tr><td>ECE Sequence #</td><td><%# Eval("SequenceNum") %></td><td>BOFD Sequence #</td><td><%# Eval("BOFDSequenceNum") %></td></tr>
  <tr><td>Payor Routing #</td><td><%# Eval("PayorRoutingNum") %></td><td>DIN</td><td><%# Eval("PayorSequenceNum") %></td></tr>
  <tr><td>Return Reference #</td><td colspan="3"><asp:LinkButton ID="lnkReturnReferenceNumber" runat="server" OnClick="lnkReturnReferenceNumber_OnClick" OnInit="lnkReturnReferenceNumber_OnInit" Text='<%# Eval("ReturnRef") %>' CausesValidation="false" /></td></tr>
  </table>
</ItemTemplate></asp:FormView>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
