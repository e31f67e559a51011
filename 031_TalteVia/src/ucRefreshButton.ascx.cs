/*
 * Turns a click on the refresh button into a RefreshButtonClicked event for the hosting page,
 * raised with this control as sender and null event data.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class RefreshButton : System.Web.UI.UserControl
{
    protected void Page_Load(object sender, EventArgs e)
    {

    }

    public event EventHandler RefreshButtonClicked;

    protected void OnRefreshButtonClicked()
    {
        if (RefreshButtonClicked != null)
        {
            RefreshButtonClicked(this, null);
        }
    }

    protected void btnRefresh_Click(object sender, EventArgs e)
    {
        this.OnRefreshButtonClicked();
    }

}
