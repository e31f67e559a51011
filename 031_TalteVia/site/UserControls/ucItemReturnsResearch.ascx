<%@ Control Language="C#" Inherits="ucItemReturnsResearch" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Returns Research</HeaderTemplate>
<ContentTemplate>
<asp:FormView ID="frmReturnsResearch" runat="server" DefaultMode="Edit"><EditItemTemplate>
  <table class="detail">
  <tr><td>Payee</td><td><asp:TextBox ID="txtPayeeName" runat="server" Text='<%# Eval("PayeeName") %>' Enabled="<%# !IsReadOnly %>" />
      <asp:CustomValidator ID="cvPayeeName" runat="server" ControlToValidate="txtPayeeName" ValidationGroup="<%# ValidationGroup %>" OnServerValidate="SqlSafeField_OnServerValidate" ErrorMessage="The payee holds text that is not allowed" Display="Dynamic" /></td>
    <td>Maker</td><td><asp:TextBox ID="txtMakerName" runat="server" Text='<%# Eval("MakerName") %>' Enabled="<%# !IsReadOnly %>" />
      <asp:CustomValidator ID="cvMakerName" runat="server" ControlToValidate="txtMakerName" ValidationGroup="<%# ValidationGroup %>" OnServerValidate="SqlSafeField_OnServerValidate" ErrorMessage="The maker holds text that is not allowed" Display="Dynamic" /></td></tr>
  <tr><td>Deposit Date</td><td><asp:TextBox ID="txtDepositDate" runat="server" Text='<%# Eval("DepositDate", "{0:d}") %>' Enabled="<%# !IsReadOnly %>" />
      <asp:CustomValidator ID="cvDepositDate" runat="server" ControlToValidate="txtDepositDate" ValidationGroup="<%# ValidationGroup %>" OnServerValidate="DateField_OnServerValidate" ErrorMessage="Deposit date is not a date" Display="Dynamic" /></td>
    <td>Check Date</td><td><asp:TextBox ID="txtCheckDate" runat="server" Text='<%# Eval("CheckDate", "{0:d}") %>' Enabled="<%# !IsReadOnly %>" />
      <asp:CustomValidator ID="cvCheckDate" runat="server" ControlToValidate="txtCheckDate" ValidationGroup="<%# ValidationGroup %>" OnServerValidate="DateField_OnServerValidate" ErrorMessage="Check date is not a date" Display="Dynamic" /></td></tr>
  <tr><td>Return Status</td><td><asp:DropDownList ID="ddlReturnStatus" runat="server" OnDataBinding="ddlReturnStatus_OnDataBinding" SelectedValue='<%# Eval("ReturnStatusText") %>' Enabled="<%# !IsReadOnly %>" /></td>
    <td>Return Reason</td><td><asp:DropDownList ID="ddlReturnReasons" runat="server" OnDataBinding="ddlReturnReasons_OnDataBinding" AppendDataBoundItems="true" SelectedValue='<%# Convert.ToString(Eval("ReturnReasonChar")).Trim() %>' Enabled="false"><asp:ListItem Value="" /></asp:DropDownList></td></tr>
  <tr><td>Return Routing #</td><td><asp:TextBox ID="txtReturnRoutingNum" runat="server" Text='<%# Eval("ReturnRoutingNum") %>' Enabled="false" /></td>
    <td>Return Reference #</td><td><asp:LinkButton ID="lnkReturnReferenceNumber" runat="server" OnClick="lnkReturnReferenceNumber_OnClick" OnInit="lnkReturnReferenceNumber_OnInit" Text='<%# Eval("ReturnRef") %>' CausesValidation="false" /></td></tr>
  </table>
  <asp:LinkButton ID="lnkDownloadPaperCapturePdf" runat="server" OnClick="lnkDownloadPaperCapturePdf_OnClick" OnInit="lnkDownloadPaperCapturePdf_OnInit" Text="Paper capture PDF"
    Visible='<%# true.Equals(Eval("IsPaperCapture")) %>' CausesValidation="false" />
</EditItemTemplate></asp:FormView>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
