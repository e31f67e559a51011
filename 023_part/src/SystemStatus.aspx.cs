/*
 * Answers status polls with a short plain-text reply. OnPreRender reuses the cached running flag
 * from the shared globals unless a fresh check is due; in that case it runs CheckStatus on a
 * separate thread with a time limit, stores whether the check succeeded back into the globals, and
 * writes OK or a failure text. CheckStatus calls the clearing service's SystemStatus and maps
 * exceptions to server-down or maintenance results.
 */
using System;
using System.Threading;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.Internal.Extensions;
using System.Web.SessionState;

public partial class SystemStatus : System.Web.UI.Page
{
    public X9ImageClearingRef.ClrResult CheckStatus()
    {
        X9ImageClearingRef.ClrResult Result = new X9ImageClearingRef.ClrResult();
        try
        {
            DBLogger dbSystemStatus = new DBLogger();
            try
            {
                // Any exception from obtaining or calling the service becomes a failure result
                // instead of propagating.
                X9ImageClearingRef.IX9ImageClearing service = GaltaVia.Globals.GetService();
                Result = service.SystemStatus();
            }
            catch (Exception e)
            {
                if (!e.Message.Contains("No connection") || !e.Message.Contains("actively refused"))
                {
                    Result.ReturnCode = X9ImageClearingRef.ClrReturnCode.ServerIsDown;
                    Result.Message = "Cannot access the " + MelsaRia.X9SQL.X9Settings.SystemShortName + " server";
                    dbSystemStatus.AddExceptionToErrorMsg = false;
                    dbSystemStatus.TechyInfo = DBLogger.ExceptionMsg(e);
                    dbSystemStatus.ForceTechyInfo = true;
                    dbSystemStatus.LogErrorMessage(e, "Server is down");
                }
                else
                {
                    Result.ReturnCode = X9ImageClearingRef.ClrReturnCode.ServerIsDown;
                    Result.Message = "System may be doing maintenance";
                }
                // This check runs after either branch, so during maintenance the result becomes
                // DatabaseIsDown with its own message.
                if (X9Calc.IsDoingMaintenance())
                {
                    Result.ReturnCode = X9ImageClearingRef.ClrReturnCode.DatabaseIsDown;
                    Result.Message = "System is doing maintenance";
                }
            }
            if (MelsaRia.X9SQL.X9Settings.TraceSQL && Result.ReturnCode!=X9ImageClearingRef.ClrReturnCode.Success)
            {
                dbSystemStatus.LogTechyMessage("Service is not running. " + Result.ReturnCode);
            }
        }
        catch
        {
            // Failures outside the service call, such as in logging, still produce ServerIsDown.
            Result.ReturnCode = X9ImageClearingRef.ClrReturnCode.ServerIsDown;
        }
        return Result;
    }

    protected override void OnPreRender(EventArgs e)
    {
        // Caching is turned off so that every poll reaches this code and never gets a stored
        // reply.
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache);
        try
        {
            if (!GaltaVia.Globals.IsTimeToCheckStatus())
            {
                if (GaltaVia.Globals.SystemIsRunning)
                {
                    Response.Write("OK");
                }
                else
                {
                    Response.Write("Server is down");
                }
                return;
            }
            X9ImageClearingRef.ClrResult Result = new X9ImageClearingRef.ClrResult();
            Thread checkThread = new Thread(() => Result = CheckStatus());
            checkThread.Start();
            // Waits at most 3 seconds (3 * 1000 ms); a slower check counts as server down, and its
            // thread is aborted.
            bool joined = checkThread.Join(3 * 1000);
            if (!joined)
            {
                Result.ReturnCode = X9ImageClearingRef.ClrReturnCode.ServerIsDown;
                checkThread.Abort();
            }
            // The outcome is saved so that polls between scheduled checks can reuse it.
            GaltaVia.Globals.SystemIsRunning = Result.ReturnCode == X9ImageClearingRef.ClrReturnCode.Success;
            if (Result.ReturnCode == X9ImageClearingRef.ClrReturnCode.Success)
            {
                Response.Write("OK");
            }
            else
            {
                // When there is no message, the return code's enum name is written through
                // InsertSpacesBeforeCaps.
                if (string.IsNullOrWhiteSpace(Result.Message))
                {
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
            // Any failure in this method still returns a plain-text reply.
            Response.Write("System status check failed");
        }
    }
}
