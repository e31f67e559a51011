using GaltaVia;

public class AuthorizedPageBase : System.Web.UI.Page
{
    protected override void OnLoad(System.EventArgs e)
    {
        base.OnLoad(e);

        if (!Globals.IsUser())
        {
            Response.Redirect("~/Default.aspx");
        }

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
