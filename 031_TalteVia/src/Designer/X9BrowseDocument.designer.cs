// Controls of the X9BrowseDocument markup (declared nowhere in the code-behind parts).
public partial class X9BrowseDocument
{
    protected global::System.Web.UI.WebControls.Button btnAccept;
    protected global::System.Web.UI.WebControls.Button btnBack;
    protected global::System.Web.UI.WebControls.Button btnNext;
    protected global::System.Web.UI.WebControls.Button btnPrint;
    protected global::System.Web.UI.WebControls.Label lblFileReceivedDateRange;
    protected global::System.Web.UI.WebControls.Label lblNoFilesFound;
    protected global::System.Web.UI.WebControls.MultiView mviewRecordTypes;
    protected global::System.Web.UI.WebControls.Panel pnlBreadCrumb;
    protected global::System.Web.UI.WebControls.Panel pnlBrowseFiles;
    protected global::UserControls_ucBreadCrumb ucBreadCrumb1;
    protected global::ucBrowseBundles ucBrowseBundles1;
    protected global::ucBrowseCashLetters ucBrowseCashLetters1;
    protected global::ucBrowseDups ucBrowseDups1;
    protected global::ucBrowseItems ucBrowseItems1;
    protected global::ucBusinessQueueItem ucBusinessQueueItem1;
    protected global::ucDateRangeFilter ucFileReceivedDateRange;
    protected global::ucItemDetail ucItemDetail1;
}
