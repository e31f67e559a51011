// Controls of the ucFolderBrowser markup (declared nowhere in the code-behind parts).
public partial class ucFolderBrowser
{
    protected global::System.Web.UI.WebControls.GridView grdFiles;
}
