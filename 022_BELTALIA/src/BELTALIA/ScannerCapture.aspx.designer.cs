namespace BELTALIA {
    
    
    public partial class ScannerCapture {
        
        /// <summary>
        /// btnScanImage control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnScanImage;
        
        /// <summary>
        /// btnChangeScanner control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnChangeScanner;
        
        /// <summary>
        /// txtScannerAddress control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox txtScannerAddress;
        
        /// <summary>
        /// ddlScannerType control.
        /// </summary>
        protected global::System.Web.UI.WebControls.DropDownList ddlScannerType;
        
        /// <summary>
        /// btnSaveScanner control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSaveScanner;
        
        /// <summary>
        /// btnCancelScanner control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnCancelScanner;
        
        /// <summary>
        /// pnlScanner control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Panel pnlScanner;
        
        /// <summary>
        /// pnlWorkflowButtons control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Panel pnlWorkflowButtons;
        
        /// <summary>
        /// hdnScannerURL control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnScannerURL;
        
        /// <summary>
        /// hdnScannerType control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnScannerType;
        
        /// <summary>
        /// hdnResponseText control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnResponseText;
        
        /// <summary>
        /// hdnResponseStatus control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnResponseStatus;
        
        /// <summary>
        /// hdnMicr control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnMicr;
        
        /// <summary>
        /// hdnFront control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnFront;
        
        /// <summary>
        /// hdnRear control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnRear;
        
        /// <summary>
        /// hdnScanStatus control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField hdnScanStatus;
        
        /// <summary>
        /// lblScanStatus control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lblScanStatus;
        
        /// <summary>
        /// lblFront control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lblFront;
        
        /// <summary>
        /// lblScannerURL control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lblScannerURL;
        
        /// <summary>
        /// lblScannerType control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lblScannerType;
        
        /// <summary>
        /// lblMICR control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lblMICR;
        
        /// <summary>
        /// ucItemMicrLine control.
        /// </summary>
        protected global::ucItemMicrLine ucItemMicrLine;
        
        /// <summary>
        /// pnlImageScans control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Panel pnlImageScans;
    }
}
