<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="DALSANOCapture" %>
<%@ Register TagPrefix="uc" TagName="ucFolderBrowser" Src="~/UserControls/ucFolderBrowser.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucImageRegionSelector" Src="~/UserControls/ucImageRegionSelector.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageView" Src="~/UserControls/ucItemImageView.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemMicrLine" Src="~/UserControls/ucItemMicrLine.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Panel ID="pnlSelectPdf" runat="server">
  <h3>Select a scanned PDF</h3>
  <uc:ucFolderBrowser ID="ucFolderBrowser" runat="server" OnFileSelected="ucFolderBrowser_OnFileSelected" />
</asp:Panel>
<asp:Panel ID="pnlSelectImages" runat="server" Visible="false">
  Return reference number: <asp:Literal ID="ltlSelectImagesRRN" runat="server" /> &nbsp; PDF: <asp:Label ID="lblPdfFilename" runat="server" />
  <div>
    <asp:ImageButton ID="btnPreviousPage" runat="server" OnClick="btnPreviousPage_OnClick" AlternateText="Previous page" CausesValidation="false" />
    <asp:ImageButton ID="btnNextPage" runat="server" OnClick="btnNextPage_OnClick" AlternateText="Next page" CausesValidation="false" />
    <asp:Button ID="btnSetFrontImage" runat="server" OnClick="btnSetFrontImage_OnClick" Text="Set Front Image" CausesValidation="false" />
    <asp:Button ID="btnSetRearImage" runat="server" OnClick="btnSetRearImage_OnClick" Text="Set Rear Image" CausesValidation="false" />
    <asp:Button ID="btnSaveImageRotation" runat="server" OnClick="btnSaveImageRotation_OnClick" Text="Save Image Rotation" CausesValidation="false" />
  </div>
  <uc:ucImageRegionSelector ID="ucImageRegionSelector" runat="server" />
  <uc:ucItemImageView ID="ucSelectImagesItemImageView" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlItemDetails" runat="server" Visible="false">
  Return reference number: <asp:Literal ID="ltlItemDetailsRRN" runat="server" />
  <uc:ucItemImageView ID="ucItemDetailsItemImageView" runat="server" />
  <uc:ucItemMicrLine ID="ucItemMicrLine" runat="server" />
  <asp:FormView ID="frmItemDetails" runat="server" OnItemCreated="frmItemDetails_OnItemCreated"><ItemTemplate>
    <table>
      <tr><td>Return reason</td><td><asp:DropDownList ID="ddlReturnReason" runat="server" /></td></tr>
      <tr><td>Business date</td><td><asp:TextBox ID="txtBusinessDate" runat="server" Text='<%# Eval("BusinessDate", "{0:MM/dd/yyyy}") %>' />
        <asp:CustomValidator ID="cvBusinessDate" runat="server" ControlToValidate="txtBusinessDate" OnServerValidate="DateField_OnServerValidate" ErrorMessage="Business date is not a date" Display="Dynamic" /></td></tr>
      <tr><td>Endorsing sequence #</td><td><asp:TextBox ID="txtEndorsingSequenceNum" runat="server" Text='<%# Eval("EndoringSeqNum") %>' /></td></tr>
      <tr><td>BOFD sequence #</td><td><asp:TextBox ID="txtBOFDSequenceNum" runat="server" Text='<%# Eval("BOFDSeqNum") %>' /></td></tr>
      <tr><td>Deposit account #</td><td><asp:TextBox ID="txtDepositAccountNumber" runat="server" Text='<%# Eval("DepositAccountNum") %>' /></td></tr>
      <tr><td>Source general ledger</td><td><asp:TextBox ID="txtSourceGeneralLedger" runat="server" Text='<%# Eval("SourceGeneralLedger") %>' /></td></tr>
      <tr><td></td><td><asp:CheckBox ID="cbxGeneralLedgerAdjustment" runat="server" Text="General ledger adjustment" Checked='<%# Eval("DoGLAdjustment") as bool? == true %>' />
        <asp:CheckBox ID="cbxGenerateNotificationLetter" runat="server" Text="Generate notification letter" Checked='<%# Eval("GenerateLetter") as bool? == true %>' /></td></tr>
      <tr><td>Information note</td><td><asp:TextBox ID="txtInformationNote" runat="server" TextMode="MultiLine" Text='<%# Eval("InformationNote") %>' />
        <asp:CustomValidator ID="cvInformationNote" runat="server" ControlToValidate="txtInformationNote" OnServerValidate="SqlSafeField_OnServerValidate" ErrorMessage="The note holds text that is not allowed" Display="Dynamic" /></td></tr>
    </table>
  </ItemTemplate></asp:FormView>
</asp:Panel>
<asp:Panel ID="pnlWorkflowButtons" runat="server" Visible="false">
  <asp:Button ID="btnBack" runat="server" OnClick="btnBack_OnClick" Text="Back" CausesValidation="false" />
  <asp:Button ID="btnSelectImagesNext" runat="server" OnClick="btnSelectImagesNext_OnClick" Text="Next" CausesValidation="false" />
  <asp:DropDownList ID="ddlActions" runat="server" />
  <asp:RequiredFieldValidator ID="rfvAction" runat="server" ControlToValidate="ddlActions" ErrorMessage="Choose an action" Display="Dynamic" />
  <asp:Button ID="btnSubmit" runat="server" OnClick="btnSubmit_OnClick" Text="Submit" />
  <asp:Button ID="btnDone" runat="server" OnClick="btnDone_OnClick" Text="Done" CausesValidation="false" />
</asp:Panel>
</asp:Content>
