<%@ Control Language="C#" Inherits="ucItemDetail" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageView" Src="~/UserControls/ucItemImageView.ascx" %>
<script type="text/javascript" src="<%= ResolveUrl("~/js/ItemRows.js") %>"></script>
<uc:ucItemImageView ID="ucItemImageView" runat="server" OnControlErrorHandler="ucItemImageView_OnControlErrorHandler" />
<asp:Panel ID="pnlReturnInfo" runat="server">
  <table>
    <tr><td>Status</td><td><input type="button" id="btnStatus" runat="server" /><input type="hidden" id="hdnStatus" runat="server" /></td></tr>
    <tr><td>Reason for Return</td><td><asp:DropDownList ID="ddlReturnReason" runat="server" /><asp:Image ID="imgReasonError" runat="server" ImageUrl="~/Images/Clear.gif" /></td></tr>
    <tr><td>Return Routing #</td><td><input type="text" id="txtRouting" runat="server" maxlength="9" /><asp:Image ID="imgRoutingError" runat="server" ImageUrl="~/Images/Clear.gif" /></td></tr>
  </table>
</asp:Panel>
<asp:Panel ID="pnlDetailView" runat="server">
  <asp:FormView ID="frmDetailView" runat="server">
    <ItemTemplate>
      <table class="detail">
        <tr><td>Item ID</td><td><%# Eval("ItemID") %></td><td>Return Item ID</td><td><%# Eval("ReturnItemID") %></td></tr>
        <tr><td>Recorded</td><td><%# Eval("RecordedDateTime") %></td><td>Amount</td><td><%# Eval("ItemAmount", "{0:C}") %></td></tr>
        <tr><td>Routing</td><td><%# Eval("RoutingNum") %></td><td>Account</td><td><%# Eval("AccountNumber") %></td></tr>
        <tr><td>Check #</td><td><%# Eval("CheckNumber") %></td><td>On Us</td><td><%# Eval("OnUs") %></td></tr>
        <tr><td>Aux On Us</td><td><%# Eval("AuxOnUs") %></td><td>EPC</td><td><%# Eval("EPC") %></td></tr>
        <tr><td>Sequence #</td><td><%# Eval("SequenceNum") %></td><td>DIN</td><td><%# Eval("PayorSequenceNum") %></td></tr>
        <tr><td>Business Date</td><td><%# Eval("BusinessDate", "{0:d}") %></td><td>File</td><td><%# Eval("FileName") %></td></tr>
        <tr><td>Cash Letter</td><td><%# Eval("CLID") %></td><td>Bundle</td><td><%# Eval("BundleID") %></td></tr>
      </table>
      <asp:Button ID="btnPrint" runat="server" Text="Print" Visible="false" />
    </ItemTemplate>
  </asp:FormView>
</asp:Panel>
<asp:Panel ID="pnlEndorsements" runat="server">
  <asp:Label ID="lblAddendumA" runat="server" Text="Addendum A" />
  <asp:GridView ID="gvwRecordA" runat="server" AutoGenerateColumns="true" />
  <asp:Label ID="lblAddendumCD" runat="server" Text="Addendum C/D" />
  <asp:GridView ID="gvwRecordCD" runat="server" AutoGenerateColumns="true" />
</asp:Panel>
