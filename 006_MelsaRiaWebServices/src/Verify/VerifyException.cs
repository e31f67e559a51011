/*
 * Exception carrying a VerifyReturnCode and a short reason, plus handlers that turn it into an
 * error result. Each HandleException overload copies the code into the caller's result object and
 * logs msg. All but the return-code overload also set Message to msg followed by the reason in
 * parentheses.
 */
using System;
using AmpVerifer.Interfaces;

namespace MelsaRia.WebServices.Verify
{
  public class VerifyException : Exception
  {
    public VerifyReturnCode ReturnCode { get; set; }
    public string VerifyMessage { get; set; }

    public VerifyException(VerifyReturnCode rc, string msg)
    {
      ReturnCode = rc;
      VerifyMessage = msg;
    }

    public void HandleException(IVerifyLogger log, string msg, ref VerifyResult result)
    {
      result.ReturnCode = ReturnCode;
      // For msg "Verify failed" and VerifyMessage "Context is empty", Message becomes "Verify
      // failed (Context is empty)".
      result.Message =
          string.Format("{0} ({1})", msg, VerifyMessage);
      log.LogErrorMessage(this, new LogMessage(msg));
    }

    public void HandleException(IVerifyLogger log, string msg, ref VerifyResults result)
    {
      result.ReturnCode = ReturnCode;
      result.Message =
          string.Format("{0} ({1})", msg, VerifyMessage);
      log.LogErrorMessage(this, new LogMessage(msg));
    }

    public void HandleException(IVerifyLogger log, string msg, ref VerifyContext result)
    {
      result.ReturnCode = ReturnCode;
      result.Message =
          string.Format("{0} ({1})", msg, VerifyMessage);
      log.LogErrorMessage(this, new LogMessage(msg));
    }

    public void HandleException(IVerifyLogger log, string msg, ref VerifyReturnCode result)
    {
      result = ReturnCode;
      log.LogErrorMessage(this, new LogMessage(msg));
    }
  }
}
