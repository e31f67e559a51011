/*
 * Exposes the master page typed as X9MasterPage; the cast throws if the page uses a different
 * master.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls.WebParts;


public partial class ReportLetterViewer : AuthorizedPageBase
{
    public X9MasterPage Master
    {
        get { return (X9MasterPage)base.Master; }
    }
}
