// Controls of the DownLoadFiles markup (declared nowhere in the code-behind parts).
namespace BELTALIA
{
    public partial class DownLoadFiles
    {
        protected global::System.Web.UI.WebControls.GridView grdFiles;
        protected global::System.Web.UI.HtmlControls.HtmlAnchor lnkFileDownload;
        protected global::System.Web.UI.WebControls.Panel pnlFileDownload;
    }
}
