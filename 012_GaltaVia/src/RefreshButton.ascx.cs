/*
 * Raises RefreshButtonClicked each time the button's click handler runs, so a hosting page can
 * react; handlers receive this control as sender and null in place of EventArgs.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

public partial class RefreshButton : System.Web.UI.UserControl
{
    protected void Page_Load(object sender, EventArgs e)
    {

    }

    public event EventHandler RefreshButtonClicked;
    protected void OnRefreshButtonClicked()
    {
        //Only raise the event if someone has registered to handle it
        if (RefreshButtonClicked != null)
            RefreshButtonClicked(this, null);
    }
    protected void btnRefresh_Click(object sender, EventArgs e)
    {
        OnRefreshButtonClicked();
    }
}
