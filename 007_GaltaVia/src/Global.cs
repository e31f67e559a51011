using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using GaltaVia;
using MelsaRia.X9SQL;

public class Global : System.Web.HttpApplication
{
    private IContainer components;

    #region Component Designer generated code

    private void InitializeComponent()
    {
        components = new System.ComponentModel.Container();
    }
    #endregion

    public Global()
    {
        InitializeComponent();
    }

    /// <summary>
    /// The connection string must be set before LoadSettingsFromDb. The website values are assigned
    /// afterwards so they override the values loaded from the database. An exception is logged, and
    /// every assignment after the failing step is skipped.
    /// </summary>
    protected void Application_Start(Object sender, System.EventArgs e)
    {
        try
        {
            // Loads settings from Db into memory.
            X9Settings.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings["AX9SQLConnect"].ToString();
            X9Settings.LoadSettingsFromDb();

            // Tell this assembly what the default user id is to user when logging
            X9User user = new X9User(X9Settings.ConnectionString); 
            user.SetWebsiteUser(Globals.CurrentUser.UserID);

            // Tell X9SQL if the website should autogenerate forward ICL files
            X9Settings.ScheduleReturnICL = !Globals.BuildReturnICLFileOnWebsite;

            // Overwrite X9SQL's settings with website versions (if set)
            X9Settings.DestinationRoutingNum = Globals.DestinationRoutingNum;
            X9Settings.UseWorkaroundForIsInRole = Globals.UseWorkaroundForIsInRole;
            X9Settings.WorkaroundPrincipalContextType = Globals.WorkaroundPrincipalContextType;
            X9Settings.DomainTraceOn = Globals.DomainTraceOn;
            X9Settings.ArchiveImagesAfterFileLoad = Globals.ArchiveImagesAfterFileLoad;
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger("Website startup", Globals.CurrentUser.UserID);
            logger.LogErrorMessage(ex, "Error loading settings from database");
        }
    }

    protected void Session_Start(Object sender, EventArgs e)
    {

    }

    protected void Application_BeginRequest(Object sender, EventArgs e)
    {
        // Under Mono the WCF client leaves an ambient transaction on the pool threads it uses;
        // a request served by such a thread would enlist its SQL connections in it.
        System.Transactions.Transaction.Current = null;
    }

    protected void Application_EndRequest(Object sender, EventArgs e)
    {

    }

    protected void Application_AuthenticateRequest(Object sender, EventArgs e)
    {

    }

    protected void Session_End(Object sender, EventArgs e)
    {

    }

    protected void Application_End(Object sender, EventArgs e)
    {
    }

    /// <summary>
    /// Logs each unhandled request exception together with request details.
    /// </summary>
    protected void Application_Error(Object sender, EventArgs e)
    {
        WebExceptionHandler eh = new WebExceptionHandler();
        eh.LogException();
    }
}
