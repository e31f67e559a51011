public partial class X9ImportICLForRecovery
{
    protected global::System.Web.UI.WebControls.Panel pnlSelectFile;

    protected global::System.Web.UI.WebControls.FileUpload fupImport;

    protected global::System.Web.UI.WebControls.Button btnUpload;

    protected global::System.Web.UI.WebControls.Panel pnlDisplayLog;

    protected global::System.Web.UI.WebControls.Button btnReturn;

    protected global::ucDBLogDisplay ucDBLogDisplay1;
}
