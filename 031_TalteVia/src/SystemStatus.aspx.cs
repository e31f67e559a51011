/*
 * Answers a status poll with a plain-text body: "OK" when the image-clearing service reports
 * success, otherwise a short reason. OnPreRender either replies from the cached
 * Globals.SystemIsRunning flag or, when Globals.IsTimeToCheckStatus allows, runs CheckStatus on a
 * separate thread with a three-second limit and stores the outcome in that flag. CheckStatus calls
 * the service's SystemStatus and, if that call throws, picks a return code and message, logs, and
 * lets an ongoing maintenance run take precedence.
 */
using System;
using System.Threading;
using System.Web;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.Internal.Extensions;
using GaltaVia;
using X9ImageClearing.Website.X9ImageClearingRef;

public partial class SystemStatus : System.Web.UI.Page
{
    /// <summary>
    /// Does not throw: failures of the service call become a return code and message, and any other
    /// exception sets ServerIsDown, leaving the message as it was.
    /// </summary>
    public ClrResult CheckStatus()
    {
        var Result = new ClrResult();
        try
        {
            DBLogger logger = new DBLogger();

            try
            {
                IX9ImageClearing im = Globals.GetService();
                Result = im.SystemStatus();
            }
            catch (Exception e)
            {

                // The logged ServerIsDown branch is taken unless the message contains both
                // phrases; only then is ServerIsDownOrSlow used.
                if (!e.Message.Contains("No connection") || !e.Message.Contains("actively refused")) // WCF Service not accessible
                {
                    Result.ReturnCode = ClrReturnCode.ServerIsDown;
                    Result.Message = "Cannot access the " + X9Settings.SystemShortName + " server";
                    logger.AddExceptionToErrorMsg = false; // Don't include errors in Async requests
                    logger.TechyInfo = DBLogger.ExceptionMsg(e);
                    logger.ForceTechyInfo = true;

                    logger.LogErrorMessage(e, "Server is down");
                }
                else
                {
                    Result.ReturnCode = ClrReturnCode.ServerIsDownOrSlow;  // Suppress message in Async calls
                    Result.Message = "System may be doing maintenance";
                }

                // Checked after either branch, so an ongoing maintenance run replaces both codes
                // with DatabaseIsDown.
                if (X9Maintain.IsDoingMaintenance())
                {
                    Result.ReturnCode = ClrReturnCode.DatabaseIsDown; // Suppress message in Async calls
                    Result.Message = "System is doing maintenance";
                }
            }
            if (X9Settings.TraceSQL && Result.ReturnCode != ClrReturnCode.Success)
            {
                logger.LogTechyMessage("Service is not running. " + Result.ReturnCode.ToString());
            }
        }
        catch
        {
            Result.ReturnCode = ClrReturnCode.ServerIsDown;
        }
        return Result;
    }

    protected override void OnPreRender(EventArgs e)
    {
        // Response results are used by javascript in the master pages to disable various controls when the server or database are down.
        Response.Cache.SetCacheability(HttpCacheability.NoCache);
        try
        {
            // Between scheduled checks the reply comes from the cached flag, so those polls make
            // no service call.
            if (!Globals.IsTimeToCheckStatus())
            {
                if (Globals.SystemIsRunning)
                {
                    Response.Write("OK");
                }
                else
                {
                    Response.Write("Server is down");
                }
                return;
            }

            ClrResult Result = new ClrResult();
            Result = new ClrResult();
            var thread = new Thread(() => { Result = CheckStatus(); });
            thread.Start();
            // Waits at most 3000 ms; if the thread has not finished by then, the code is set to
            // ServerIsDown.
            bool threadResult = thread.Join(3000);
            if (!threadResult)
            {
                Result.ReturnCode = ClrReturnCode.ServerIsDown;
                thread.Abort();
            }

            // Stored for the polls that reply from the cache until the next scheduled check.
            Globals.SystemIsRunning = Result.ReturnCode == ClrReturnCode.Success;

            if (Result.ReturnCode == ClrReturnCode.Success)
            {
                Response.Write("OK");
            }
            else
            {
                // Write the return code description, but add some spaces at the caps. "CantConnectToDatabase" ==> "Cant Connect To Database"
                if (string.IsNullOrWhiteSpace(Result.Message))
                {
                    // A message set by CheckStatus is written as is; only an empty or whitespace
                    // message falls back to the spaced-out return code name.
                    Response.Write(Result.ReturnCode.ToString().InsertSpacesBeforeCaps());
                }
                else
                {
                    Response.Write(Result.Message);
                }
            }
        }
        catch
        {
            Response.Write("System status check failed");
        }
    }
}
