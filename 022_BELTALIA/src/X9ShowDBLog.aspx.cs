/*
 * Sets the shared master page's title and page name for the activity log view, and wraps any
 * failure in an exception naming this page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using GaltaVia;

using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL;

public partial class X9ShowDBLog : AuthorizedPageBase
{
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            // The as cast leaves myMP null under any other master, and the title step is then
            // skipped.
            myMP = this.Master as X9MasterPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Show Activity Log";
                myMP.PageName = "X9ShowDBLog";
            }
        }

        catch (Exception exc)
        {
            throw (new Exception("Error loading page for activity log", exc));
        }
    }
}
