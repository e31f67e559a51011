/*
 * Sets the master page's name and title for the change password page, then runs the base load.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class ChangeMyPassword : AuthorizedPageBase
{
    protected override void OnLoad(EventArgs e)
    {
        Trace.Write("Loading Change Password Page");

        Master.PageName = "Change Password";
        Master.PageTitle = "Change Password";

        base.OnLoad(e);
    }

    public X9MasterPage Master
    {
        // A page hosted on any other master type throws InvalidCastException here.
        get { return (X9MasterPage)base.Master; }
    }
}
