/*
 * On the first request only, this page ends the user's session. It sets the master page title when
 * the master is an X9MasterAuthPage and releases items held by the current user through
 * GaltaVia.Globals. It then clears and abandons the session, expires the session cookie and logs
 * the logout. Any failure is logged instead and hides the button that otherwise redirects to
 * Default.aspx.
 */
using System;
using System.Web;
using MelsaRia.X9SQL;

public partial class Logout : AuthorizedPageBase
{
    X9MasterAuthPage myMP = null;

    protected void Page_Load(object sender, EventArgs e)
    {
        if (Page.IsPostBack)
            return;

        try
        {
            myMP = Master as X9MasterAuthPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Logout";
                myMP.PageName = "Logout";
            }

            GaltaVia.Globals.ReleaseItemsByCurrentUser();

            Session.Clear();
            Session.Abandon();

            if (Request.Cookies["ASP.NET_SessionId"] != null)
            {
                // Sending the cookie back with an expiry one year in the past tells the browser to
                // delete it, so the abandoned session id is not reused.
                Response.Cookies["ASP.NET_SessionId"].Expires = DateTime.Now.AddYears(-1);
            }

            DBLogger dbLogger = new DBLogger("User Logout");
            dbLogger.LogInformationMessage("Logout successful.");
        }
        catch (Exception ex)
        {
            DBLogger dbLogger = new DBLogger("Authentication");
            dbLogger.LogErrorMessage(ex, "Error logging out.");
            // Hiding the button keeps the user on this page after a failed logout.
            btnLoginAgain.Visible = false;
        }
    }

    protected void btnLoginAgain_Click(object sender, EventArgs e)
    {
        Response.Redirect("~/Default.aspx");
    }
}
