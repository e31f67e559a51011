/*
 * Holds a click handler for the purge button whose body is empty.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class BELTALIA_X9DBMaintenance : AuthorizedPageBase
{
    protected void btnPurge_Click(object sender, EventArgs e)
    {

    }
}
