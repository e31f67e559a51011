/*
 * Shows an error page that reads the server's last error, clears connection info, and decides from
 * keywords in the error text whether to log the error to the database and what message to show the
 * user.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MelsaRia.X9SQL;

public partial class Exceptions : System.Web.UI.Page
{
    public new X9MasterPage Master { get { return (X9MasterPage)base.Master; } }

    protected void Page_Load(object sender, EventArgs e)
    {
        Master.PageName = "Exception";
        Master.PageTitle = "Exception";

        try
        {
            LabelMessage.Text = "";
            Exception lastErrorException = Server.GetLastError();

            // This runs before the null check, so connection info is cleared even when no error is
            // pending.
            ConnectionInfo.ClearAll();

            if (lastErrorException != null)
            {
                bool LogError = true;
                String errorText = lastErrorException.Message.ToLower();
                // The inner message is appended without a separator, so keywords from either
                // message are matched.
                if (lastErrorException.InnerException != null)
                    errorText = errorText + lastErrorException.InnerException.Message.ToLower();
                if (errorText.ToLower().Contains("client disconnected") || errorText.ToLower().Contains("invalid viewstate"))
                {
                    LogError = false;
                    LabelMessage.Text = "The system has logged you off.  Please return to the Home page";
                }
                // Errors containing "dangerous" are not logged, and the message stays empty.
                if (errorText.ToLower().Contains("dangerous"))
                    LogError = false;
                if (LogError)
                    new DBLogger().LogErrorMessage(lastErrorException, "Error in the website.");
                // This check runs last, so a database match overrides the logged-off text.
                if (errorText.Contains("database") || errorText.Contains("sql server"))
                    LabelMessage.Text = "The database is down.";
            }
        }
        catch (Exception ex)
        {
            // A failure during logging lands here and replaces any friendly message with a generic
            // notice.
            LabelMessage.Text = "Unable to log error.";
        }
    }
}
