<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="DALSANOCapture" %>
<%@ Register TagPrefix="uc" TagName="ucFolderBrowser" Src="~/UserControls/ucFolderBrowser.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucImageRegionSelector" Src="~/UserControls/ucImageRegionSelector.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageView" Src="~/UserControls/ucItemImageView.ascx" %>
<%@ Register TagPrefix="uc" TagName="ucItemMicrLine" Src="~/UserControls/ucItemMicrLine.ascx" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Button ID="btnBack" runat="server" OnClick="btnBack_OnClick" Text="Back" />
<asp:Button ID="btnDone" runat="server" OnClick="btnDone_OnClick" Text="Done" />
<asp:Button ID="btnSelectImagesNext" runat="server" OnClick="btnSelectImagesNext_OnClick" Text="SelectImagesNext" />
<asp:DropDownList ID="ddlActions" runat="server" />
<asp:RequiredFieldValidator ID="rfvAction" runat="server" ControlToValidate="ddlActions" ErrorMessage="*" Display="Dynamic" />
<asp:Button ID="btnSubmit" runat="server" OnClick="btnSubmit_OnClick" Text="Submit" />
<asp:Panel ID="pnlWorkflowButtons" runat="server"></asp:Panel>
<uc:ucFolderBrowser ID="ucFolderBrowser" runat="server" OnFileSelected="ucFolderBrowser_OnFileSelected" />
<asp:Panel ID="pnlSelectPdf" runat="server"></asp:Panel>
<asp:Literal ID="ltlSelectImagesRRN" runat="server" />
<uc:ucItemImageView ID="ucSelectImagesItemImageView" runat="server" />
<asp:Label ID="lblPdfFilename" runat="server" />
<uc:ucImageRegionSelector ID="ucImageRegionSelector" runat="server" />
<asp:ImageButton ID="btnPreviousPage" runat="server" OnClick="btnPreviousPage_OnClick" />
<asp:ImageButton ID="btnNextPage" runat="server" OnClick="btnNextPage_OnClick" />
<asp:Button ID="btnSetFrontImage" runat="server" OnClick="btnSetFrontImage_OnClick" Text="SetFrontImage" />
<asp:Button ID="btnSetRearImage" runat="server" OnClick="btnSetRearImage_OnClick" Text="SetRearImage" />
<asp:Panel ID="pnlSelectImages" runat="server"></asp:Panel>
<asp:Literal ID="ltlItemDetailsRRN" runat="server" />
<uc:ucItemImageView ID="ucItemDetailsItemImageView" runat="server" />
<uc:ucItemMicrLine ID="ucItemMicrLine" runat="server" />
<asp:FormView ID="frmItemDetails" runat="server" OnItemCreated="frmItemDetails_OnItemCreated"><ItemTemplate>
    <asp:DropDownList ID="ddlReturnReason" runat="server" />
</ItemTemplate></asp:FormView>
<asp:Panel ID="pnlItemDetails" runat="server"></asp:Panel>
<asp:Button ID="btnSaveImageRotation" runat="server" OnClick="btnSaveImageRotation_OnClick" Text="SaveImageRotation" />
</asp:Content>
