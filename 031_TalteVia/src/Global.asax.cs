/*
 * Application lifecycle handlers for the site. At startup it reads the database connection string
 * from configuration, loads settings from the database and registers the website's user. Any
 * unhandled request error is passed to WebExceptionHandler for logging.
 */
using System;
using System.Configuration;
using System.ServiceModel;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public class Global : System.Web.HttpApplication
{
    private System.ComponentModel.IContainer components;

    public Global()
    {
        InitializeComponent();
    }

    private void InitializeComponent()
    {
        components = new System.ComponentModel.Container();
    }

    protected void Application_Start(object sender, EventArgs e)
    {
        try
        {
            // The connection string is assigned first, and the X9User below is built from it.
            X9Settings.ConnectionString = ConfigurationManager.ConnectionStrings["AX9SQLConnect"].ToString();
            X9Settings.LoadSettingsFromDb();
            var user = new X9User(X9Settings.ConnectionString);
            user.SetWebsiteUser(GaltaVia.Globals.CurrentUser.UserID);
        }
        catch (Exception ex)
        {
            // Startup failures are logged and not rethrown, so the application still starts.
            var log = new DBLogger("Website startup", GaltaVia.Globals.CurrentUser.UserID);
            log.LogErrorMessage(ex, "Error loading settings from database");
        }
    }

    protected void Session_Start(object sender, EventArgs e)
    {

    }

    protected void Application_BeginRequest(object sender, EventArgs e)
    {

    }

    protected void Application_EndRequest(object sender, EventArgs e)
    {
    }

    protected void Application_AuthenticateRequest(object sender, EventArgs e)
    {

    }

    protected void Session_End(object sender, EventArgs e)
    {

    }

    protected void Application_End(object sender, EventArgs e)
    {

    }

    protected void Application_Error(object sender, EventArgs e)
    {
        // Logs the last server error together with details of the request.
        var LogError = new WebExceptionHandler();
        LogError.LogException();
       
    }
}
