using System;
using System.Security;
using System.Security.Permissions;
using GaltaVia;
using MelsaRia.X9SQL;

/// <summary>
/// Forces authentication on a given page.
/// If the session has been lost, the user will be redirected to the default page.
/// </summary>
public class AuthorizedPageBase : System.Web.UI.Page
{
    protected override void OnLoad(EventArgs e)
    {
        // Response.Redirect(string) ends the response, so the page's own load handlers and the
        // tracker check below run only for logged-in users.
        if (!Globals.IsLoginUser())
        {
            // If the user does not have a valid for this page, 
            // cause the application to redirect to the login page.
            Response.Redirect("~/Default.aspx");
        }

        base.OnLoad(e);

        // Only called on first load.
        if (!this.Page.IsPostBack)
        {
            // Notify the AbandonedItemsTracker of the new page event.
            AbandonedItemsTracker.Current.OnPagePreLoad();
        }

    }

    protected override void OnPreRenderComplete(EventArgs e)
    {
        base.OnPreRenderComplete(e);
        Globals.SubmitOnlyOnce(this);
    }
}
