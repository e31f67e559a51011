/*
 * Error page: it takes the last server error, clears ConnectionInfo, logs the error, and shows
 * "The database is down." when either message mentions a database. Otherwise the label stays
 * blank.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;

public class Exceptions : System.Web.UI.Page
{
    protected Label LabelMessage;

    public new X9MasterPage Master
    {
        get
        {
            return (X9MasterPage)base.Master;
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        Master.PageName = "Exception";
        Master.PageTitle = "Exception";
        try
        {
            // Retrieve the error.
            LabelMessage.Text = "";
            Exception ex = Server.GetLastError();
            ConnectionInfo.ClearAll();
            if (ex != null)
            {
                new DBLogger().LogErrorMessage(ex, "Error in the website.");
                string messError = ex.Message.ToLower();
                if (ex.InnerException != null)
                {
                    messError += ex.InnerException.Message.ToLower();
                }
                // The match is case-insensitive because both messages were lowercased. The inner
                // message is appended straight after the outer one.
                if (messError.Contains("database") || messError.Contains("sql server"))
                {
                    LabelMessage.Text = "The database is down.";
                }
            }
        }
        catch (Exception lastError)
        {
            // Any failure while reading or logging the error replaces the message with this
            // fallback text.
            LabelMessage.Text = "Unable to log error.";
        }
    }
}
