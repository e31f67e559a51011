/*
 * Sets the master page's title and name for the activity log page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using GaltaVia;

public partial class X9ShowDBLog : AuthorizedPageBase
{
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            // The as cast yields null for any other master type, and in that case the title is
            // left unset.
            myMP = Master as X9MasterPage;

            if (myMP != null)
            {
                myMP.PageTitle = @"Show Activity Log";
                myMP.PageName = @"X9ShowDBLog";
            }
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for activity log", ex);
        }
    }
}
