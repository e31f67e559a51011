public partial class DALSANOCapture {
	protected global::System.Web.UI.WebControls.Button btnBack;
	protected global::System.Web.UI.WebControls.Button btnDone;
	protected global::System.Web.UI.WebControls.Button btnSelectImagesNext;
	protected global::System.Web.UI.WebControls.DropDownList ddlActions;
	protected global::System.Web.UI.WebControls.RequiredFieldValidator rfvAction;
	protected global::System.Web.UI.WebControls.Button btnSubmit;
	protected global::System.Web.UI.WebControls.Panel pnlWorkflowButtons;
	protected global::ucFolderBrowser ucFolderBrowser;
	protected global::System.Web.UI.WebControls.Panel pnlSelectPdf;
	protected global::System.Web.UI.WebControls.Literal ltlSelectImagesRRN;
	protected global::ucItemImageView ucSelectImagesItemImageView;
	protected global::System.Web.UI.WebControls.Label lblPdfFilename;
	protected global::ucImageRegionSelector ucImageRegionSelector;
	protected global::System.Web.UI.WebControls.ImageButton btnPreviousPage;
	protected global::System.Web.UI.WebControls.ImageButton btnNextPage;
	protected global::System.Web.UI.WebControls.Button btnSetFrontImage;
	protected global::System.Web.UI.WebControls.Button btnSetRearImage;
	protected global::System.Web.UI.WebControls.Panel pnlSelectImages;
	protected global::System.Web.UI.WebControls.Literal ltlItemDetailsRRN;
	protected global::ucItemImageView ucItemDetailsItemImageView;
	protected global::ucItemMicrLine ucItemMicrLine;
	protected global::System.Web.UI.WebControls.FormView frmItemDetails;
	protected global::System.Web.UI.WebControls.Panel pnlItemDetails;
}
