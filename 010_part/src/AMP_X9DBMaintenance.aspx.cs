/*
 * Code-behind page class derived from AuthorizedPageBase, holding only a click handler for
 * btnPurge.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using ELTEREL_Lib;
using TCC.Lib;

public partial class AMP_X9DBMaintenance : AuthorizedPageBase
{
    /// <summary>
    /// The body is empty, so a click posts back without this handler doing any work.
    /// </summary>
    protected void btnPurge_Click(object sender, EventArgs e)
    {
    }
}
