/*
 * Base page for signed-in areas: it redirects non-users to Default.aspx, releases abandoned items
 * on first load, and applies Globals.SubmitOnlyOnce after pre-render.
 */
using GaltaVia;

public class AuthorizedPageBase : System.Web.UI.Page
{
    protected override void OnLoad(System.EventArgs e)
    {
        if (!Globals.IsUser())
        {
            Response.Redirect("~/Default.aspx");
        }

        base.OnLoad(e);

        if (!Page.IsPostBack)
        {
            AbandonedItemsTracker.Current.OnPagePreLoad();
        }
    }

    protected override void OnPreRenderComplete(System.EventArgs e)
    {
        base.OnPreRenderComplete(e);
        Globals.SubmitOnlyOnce(this);
    }
}
