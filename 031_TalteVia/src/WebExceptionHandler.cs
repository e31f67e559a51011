/*
 * Builds a text report of the last unhandled request error and writes it to the database log, and
 * can also mail the same report. The report collects in one StringBuilder per instance.
 * LogException fills it with exception details and then request details before logging.
 * EmailException sends whatever has been built so far, so its body has content only after
 * LogException has run on the same instance.
 */
using System;
using System.Collections;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;
using System.Text;
using System.Web;
using MelsaRia.X9SQL;

public class WebExceptionHandler
{
    public string NewLine;
    StringBuilder errorText = new StringBuilder();

    public WebExceptionHandler()
    {
        // The separator between report lines comes from the NewLine app setting and falls back to
        // a single space when that setting is missing.
        NewLine = ConfigurationManager.AppSettings["NewLine"];

        if (NewLine == null)
        {
            NewLine = " ";
        }

    }

    public void LogException()
    {
        // GetBaseException unwraps to the innermost exception, whose message becomes the message
        // of the log entry.
        var ex = HttpContext.Current.Server.GetLastError().GetBaseException();

        BuildExceptionDetail(ex);
        BuildWebDetail();

        var connString = GaltaVia.Globals.ConnectionString;
        var log = new DBLogger("Website");
        log.LogMessage(ELogType.Error, ex.Message, errorText.ToString());
    }

    public void EmailException(string fromAddress, string toAddress, Exception ex)
    {
        MailMessage msg = new MailMessage();
        msg.From = new MailAddress(fromAddress);
        msg.To.Add(new MailAddress(toAddress));
        msg.Subject = ex.Message;
        msg.Body = errorText.ToString();
        // The body is sent as HTML, so the layout of the report depends on the configured NewLine
        // value.
        msg.IsBodyHtml = true;

        SmtpClient smtp = new SmtpClient(ConfigurationManager.AppSettings["SMTPServer"]);
        smtp.Send(msg);
    }

    void BuildExceptionDetail(Exception ex)
    {

        errorText.Append("Type: " + ex.GetType().ToString() + NewLine + NewLine);

        errorText.Append("Data: " + NewLine + NewLine);
        foreach (DictionaryEntry de in ex.Data)
        {
            errorText.Append(string.Format("{0} = [{1}]{2}", de.Key, de.Value.ToString(), NewLine));
        }

        errorText.Append("Source: " + ex.Source + NewLine + NewLine);

        errorText.Append("TargetSite: " + (ex.TargetSite != null ? ex.TargetSite.ToString() : string.Empty) + NewLine + NewLine);

        if (ex.InnerException != null)
        {
            errorText.Append("InnerException:" + NewLine + NewLine);
            // The recursion appends each inner exception's details after those of its outer
            // exception.
            BuildExceptionDetail(ex.InnerException);
        }

    }

    void BuildWebDetail()
    {
        HttpContext ctx = HttpContext.Current;

        errorText.Append("FullUrl: " + HttpContext.Current.Request.Url.OriginalString + NewLine + NewLine);

        errorText.Append("Referer: ");
        if (ctx.Request.ServerVariables["HTTP_REFERER"] != null)
        {
            errorText.Append(ctx.Request.ServerVariables["HTTP_REFERER"]);
        }
        errorText.Append(NewLine + NewLine);

        string strHostAddress = ctx.Request.ServerVariables["LOCAL_ADDR"];
        // The host name comes from a DNS lookup of the server's local address.
        string strHostName = Dns.GetHostEntry(strHostAddress).HostName;

        string strClientAddress = ctx.Request.UserHostAddress;
        string strClientName;
        try
        {
            strClientName = Dns.GetHostEntry(strClientAddress).HostName;
        }
        catch (SocketException)
        {
            // A client address that cannot be resolved is shown as itself in place of a name.
            strClientName = strClientAddress;
        }

        errorText.Append("Host Address: " + strHostName + " [" + strHostAddress + "]" + NewLine);
        errorText.Append("Client Address: " + strClientName + " [" + strClientAddress + "]" + NewLine + NewLine);

    }
}
