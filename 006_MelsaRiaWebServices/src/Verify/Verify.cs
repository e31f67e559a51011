/*
 * Each network operation builds its body with Request, which puts the licence element first, sends
 * it through Post, and turns the XML answer into a result with Code, ParseContext or ParseResult.
 * Failures come back inside the returned value rather than as exceptions: a VerifyException goes
 * to its own HandleException with the result passed by ref, and any other exception becomes
 * ServerIsDown, false or an error string. The instance is also its own logger, forwarding to a
 * supplied IVerifyLogger or else to a file logger. ServerUrl has to be set first, or every request
 * ends in that failure path.
 */
using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using AmpVerifer.Interfaces;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;

namespace MelsaRia.WebServices.Verify
{
  // HTTP client of the Verify CAR/LAR service. Each call is a POST of an XML <request> to
  // ServerUrl/<action> (ping, health, test, license, verify, start, result, results, cancel,
  // cancelbatch); the answer is one XML element whose "code" attribute is a VerifyReturnCode name.
  // Result fields are elements carrying "result" and "confidence" attributes (see VerifyResult).
  public class Verify : IVerify
  {
    /// <summary>
    /// The Log methods use _logger when it is set, else _fileLogger, and otherwise drop the
    /// message; UseFileLogger clears _logger so the file logger takes over.
    /// </summary>
    private IVerifyLogger _logger;
    private FileLogger _fileLogger;
    private string _serverUrl;
    /// <summary>
    /// Request reads CustomerID and AMPWEBLicenseFeatures from this on every call, so it is kept
    /// non-null; the setter swaps a null for a fresh VerifyLicense.
    /// </summary>
    private VerifyLicense _license = new VerifyLicense();

    public IVerifyLogger Logger { set { _logger = value; } }
    public VerifyLicense License { set { _license = value ?? new VerifyLicense(); } }
    /// <summary>
    /// Counts the attempts after the first in Post; with the constructor's value of 2, a connection
    /// that keeps failing is tried three times, with WaitBetweenRetriesMs of sleep between tries.
    /// </summary>
    public int MaxRetries { get; set; }
    public int WaitBetweenRetriesMs { get; set; }
    /// <summary>
    /// Trailing slashes are trimmed so Post can join the URL and the action with exactly one slash;
    /// a value ending in "//" loses both before "/ping" is appended.
    /// </summary>
    public string ServerUrl { set { _serverUrl = value == null ? null : value.TrimEnd('/'); } }
    public string PrimaryDistributedLicenseFolder { get; set; }
    public string SecondaryDistributedLicenseFolder { get; set; }

    /// <summary>
    /// This reads and writes the static ServicePointManager limit, so it affects every HTTP
    /// connection in the AppDomain, not only this client.
    /// </summary>
    public int DefaultConnectionLimit
    {
      get { return ServicePointManager.DefaultConnectionLimit; }
      set { ServicePointManager.DefaultConnectionLimit = value; }
    }

    // a new batch name per call; starts with a letter, as item identifiers built from it must
    public string NewItemBatch
    {
      // The letter, 17 digits of local time down to the millisecond and four hex digits of a new
      // GUID together make a 22-character name.
      get { return "B" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + Guid.NewGuid().ToString("N").Substring(0, 4); }
    }

    // asks the server whether this customer's licence allows the SDK
    public bool SDKIsLicensed
    {
      get
      {
        try
        {
          // An exception is logged and reads as unlicensed, and a missing licensed attribute falls
          // back to false.
          return Post("license", Request()).AttributeAsBool("licensed", false);
        }
        catch (Exception ex)
        {
          LogErrorMessage(ex, new LogMessage("Verify licence check failed."));
          return false;
        }
      }
    }

    public Verify()
    {
      MaxRetries = 2;
      WaitBetweenRetriesMs = 500;
    }

    public void OverrideCertificateErrors()
    {
      ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
    }

    public PingResult Ping()
    {
      var result = new PingResult();
      try
      {
        result.Pinged = Code(Post("ping", Request())) == VerifyReturnCode.Success;
      }
      catch (Exception ex)
      {
        LogErrorMessage(ex, new LogMessage("Verify server did not answer the ping."));
      }
      return result;
    }

    public string Health()
    {
      try
      {
        // Returns the answer's text; on failure, the exception message goes into the returned
        // string and nothing is logged.
        return Post("health", Request()).Value;
      }
      catch (Exception ex)
      {
        return "Verify server is down (" + ex.Message + ")";
      }
    }

    public bool IsHealthy()
    {
      try
      {
        return Post("health", Request()).AttributeAsBool("healthy", false);
      }
      catch (Exception ex)
      {
        LogErrorMessage(ex, new LogMessage("Verify server health check failed."));
        return false;
      }
    }

    public TestResult Test(TestParms p)
    {
      var result = new TestResult();
      try
      {
        result.Stringvalue = Post("test", Request(new XElement("test", p.Stringvalue))).Value;
      }
      catch (Exception ex)
      {
        result.Stringvalue = "error: " + ex.Message;
      }
      return result;
    }

    public VerifyResult VerifyItem(VerifyItemData item, VerifyOptions options)
    {
      // RawResult starts as an empty string so that a failure before parsing still returns ""
      // rather than null.
      var result = new VerifyResult() { RawResult = "" };
      try
      {
        // Validate runs before any network traffic, so a VerifyException thrown here reaches
        // HandleException without any request being sent.
        item.Validate();
        result = ParseResult(Post("verify", Request(ItemElement(item), new XElement("options", options.OptionsString))));
      }
      catch (VerifyException vex)
      {
        vex.HandleException(this, "Cannot verify item", ref result);
      }
      catch (Exception ex)
      {
        result.ReturnCode = VerifyReturnCode.ServerIsDown;
        result.Message = "Verify server cannot be reached";
        result.TechyMessage = ex.Message;
        LogErrorMessage(ex, new LogMessage(result.Message));
      }
      return result;
    }

    public VerifyContext StartVerifyItem(VerifyItemData item, VerifyOptions options)
    {
      var context = new VerifyContext();
      try
      {
        item.Validate();
        // Sends the same request as VerifyItem but to the start action; the returned context is
        // what ItemResult, ItemsResults and the cancel calls send back later.
        context = ParseContext(Post("start", Request(ItemElement(item), new XElement("options", options.OptionsString))));
      }
      catch (VerifyException vex)
      {
        vex.HandleException(this, "Cannot start verify of item", ref context);
      }
      catch (Exception ex)
      {
        context.ReturnCode = VerifyReturnCode.ServerIsDown;
        context.Message = "Verify server cannot be reached";
        context.TechyMessage = ex.Message;
        LogErrorMessage(ex, new LogMessage(context.Message));
      }
      return context;
    }

    public VerifyReturnCode CancelItem(VerifyContext context)
    {
      // Passes true as Validate's first argument, as ItemResult does; CancelItems and ItemsResults
      // pass false.
      return Cancel("cancel", context, true);
    }

    public VerifyReturnCode CancelItems(VerifyContext context)
    {
      return Cancel("cancelbatch", context, false);
    }

    public VerifyResult ItemResult(VerifyContext context)
    {
      // Context is preset so that a failed call still returns the caller's context; a parsed
      // answer replaces it with the server's.
      var result = new VerifyResult() { RawResult = "", Context = context };
      try
      {
        context.Validate(true, false);
        result = ParseResult(Post("result", Request(ContextElement(context))));
      }
      catch (VerifyException vex)
      {
        vex.HandleException(this, "Cannot get item result", ref result);
      }
      catch (Exception ex)
      {
        result.ReturnCode = VerifyReturnCode.ServerIsDown;
        result.TechyMessage = ex.Message;
      }
      return result;
    }

    public VerifyResults ItemsResults(VerifyContext context)
    {
      var results = new VerifyResults();
      try
      {
        context.Validate(false, false);
        // Each direct result child is parsed like a single-item answer; an answer with no such
        // children gives an empty array.
        XElement answer = Post("results", Request(ContextElement(context)));
        results.ReturnCode = Code(answer);
        results.Message = (string)answer.Attribute("message");
        var list = new System.Collections.Generic.List<VerifyResult>();
        foreach (XElement e in answer.Elements("result"))
          list.Add(ParseResult(e));
        results.Results = list.ToArray();
      }
      catch (VerifyException vex)
      {
        vex.HandleException(this, "Cannot get item batch results", ref results);
      }
      catch (Exception ex)
      {
        results.ReturnCode = VerifyReturnCode.ServerIsDown;
        results.Message = "Verify server cannot be reached";
        results.TechyMessage = ex.Message;
      }
      return results;
    }

    public IVerifyLogger UseFileLogger(string folder)
    {
      _fileLogger = new FileLogger(folder, "Verify");
      _logger = null;
      return this;
    }

    public void LogInformationMessage(LogMessage msg)
    {
      if (_logger != null) _logger.LogInformationMessage(msg);
      else if (_fileLogger != null) _fileLogger.LogInformationMessage(msg.Message);
    }

    public void LogWarningMessage(LogMessage msg)
    {
      if (_logger != null) _logger.LogWarningMessage(msg);
      else if (_fileLogger != null) _fileLogger.LogWarningMessage(msg.Message);
    }

    public void LogErrorMessage(LogMessage msg)
    {
      if (_logger != null) _logger.LogErrorMessage(msg);
      else if (_fileLogger != null) _fileLogger.LogErrorMessage(msg.Message, msg.TechyInfo);
    }

    public void LogErrorMessage(Exception ex, LogMessage msg)
    {
      if (_logger != null) _logger.LogErrorMessage(ex, msg);
      else if (_fileLogger != null) _fileLogger.LogErrorMessage(ex, msg.Message);
    }

    private VerifyReturnCode Cancel(string action, VerifyContext context, bool requireItem)
    {
      var rc = VerifyReturnCode.Error;
      try
      {
        context.Validate(requireItem, false);
        rc = Code(Post(action, Request(ContextElement(context))));
      }
      catch (VerifyException vex)
      {
        vex.HandleException(this, "Cannot cancel", ref rc);
      }
      catch (Exception ex)
      {
        rc = VerifyReturnCode.ServerIsDown;
        LogErrorMessage(ex, new LogMessage("Verify server cannot be reached to cancel"));
      }
      return rc;
    }

    private XElement Request(params XElement[] content)
    {
      // The licence element comes first, null strings become empty attributes, and the call's own
      // elements follow in the order given.
      return new XElement("request",
        new XElement("license", new XAttribute("customer", _license.CustomerID ?? ""), new XAttribute("features", _license.AMPWEBLicenseFeatures),
          new XAttribute("primary", PrimaryDistributedLicenseFolder ?? ""), new XAttribute("secondary", SecondaryDistributedLicenseFolder ?? "")),
        content);
    }

    private static XElement ItemElement(VerifyItemData item)
    {
      // The image travels as the base64 text of the item element; a null image sends empty text.
      return new XElement("item", new XAttribute("batch", item.ItemBatch ?? ""), new XAttribute("identifier", item.ItemIdentifier),
        Convert.ToBase64String(item.Image ?? new byte[0]));
    }

    private static XElement ContextElement(VerifyContext context)
    {
      return new XElement("context", new XAttribute("handle", context.ItemHandle), new XAttribute("batch", context.ItemBatch ?? ""),
        new XAttribute("identifier", context.ItemIdentifier ?? ""), new XAttribute("context", context.Context ?? ""));
    }

    private static VerifyReturnCode Code(XElement e)
    {
      VerifyReturnCode rc;
      // A missing attribute casts to null, and TryParse then fails, so a missing or unknown code
      // reads as Error.
      return Enum.TryParse((string)e.Attribute("code"), out rc) ? rc : VerifyReturnCode.Error;
    }

    private static VerifyContext ParseContext(XElement e)
    {
      // The context is the answer itself when it is named context, else its first context child;
      // when there is neither, only the code and the messages are filled in.
      var c = e.Name == "context" ? e : e.Element("context");
      var context = new VerifyContext();
      if (c != null)
      {
        // A missing handle becomes 0.
        context.ItemHandle = (long?)c.Attribute("handle") ?? 0;
        context.ItemBatch = (string)c.Attribute("batch");
        context.ItemIdentifier = (string)c.Attribute("identifier");
        context.Context = (string)c.Attribute("context");
      }
      context.ReturnCode = Code(e);
      context.Message = (string)e.Attribute("message");
      context.TechyMessage = (string)e.Attribute("techy");
      return context;
    }

    // Fields are read by their lower-case property names (car, lar, checkdate, payeename, serial,
    // signatureexists, the image quality flags; micrline, routing, account, checknum, amount, transcode and payor* for the nested groups).
    private static VerifyResult ParseResult(XElement e)
    {
      // The copy is wrapped in a new XDocument, which is the form Populate passes to each field's
      // constructor.
      var x = new XDocument(new XElement(e));
      var result = new VerifyResult()
      {
        RawResult = e.HasElements ? e.ToString() : "",
        ReturnCode = Code(e),
        Message = (string)e.Attribute("message"),
        TechyMessage = (string)e.Attribute("techy"),
        Context = ParseContext(e),
        Micr = new VerifyResult.MicrFields(),
        Payor = new VerifyResult.PayorFields()
      };
      // Top-level and Micr fields use the bare lower-cased property name, and Payor fields use the
      // payor prefix; a Payor property called Name, for example, would be read as payorname.
      Populate(result, x, "");
      Populate(result.Micr, x, "");
      Populate(result.Payor, x, "payor");
      return result;
    }

    private static void Populate(object target, XDocument x, string prefix)
    {
      foreach (PropertyInfo p in target.GetType().GetProperties())
      {
        // Only public properties whose type is VerifyField or derives from it are set, each with a
        // new instance built by the constructor that takes the document and the name.
        if (typeof(VerifyField).IsAssignableFrom(p.PropertyType))
          p.SetValue(target, Activator.CreateInstance(p.PropertyType, x, prefix + p.Name.ToLowerInvariant()));
      }
    }

    // POSTs the request to ServerUrl/action, retrying failed connections MaxRetries times
    private XElement Post(string action, XElement request)
    {
      // The URL is checked before the loop, so an unset URL fails at once without any retries.
      if (string.IsNullOrEmpty(_serverUrl))
        throw new InvalidOperationException("The Verify server URL is not set.");
      // The compact UTF-8 body is built once and written again on every attempt.
      byte[] body = Encoding.UTF8.GetBytes(request.ToString(SaveOptions.DisableFormatting));
      for (int attempt = 0; ; attempt++)
      {
        try
        {
          var web = (HttpWebRequest)WebRequest.Create(_serverUrl + "/" + action);
          web.Method = "POST";
          web.ContentType = "text/xml; charset=utf-8";
          // The timeout applies per attempt; with the default retries, a silent server can hold
          // the caller about 91 seconds, that is three 30-second tries plus two 0.5-second sleeps.
          web.Timeout = 30000;
          using (Stream s = web.GetRequestStream())
            s.Write(body, 0, body.Length);
          using (var response = (HttpWebResponse)web.GetResponse())
          using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            return XElement.Parse(reader.ReadToEnd());
        }
        catch (WebException) when (attempt < MaxRetries)
        {
          // Reached only for a WebException while attempts remain; the final WebException, XML
          // parse errors and any other exception pass up to the public method's catch.
          Thread.Sleep(WaitBetweenRetriesMs);
        }
      }
    }
  }
}
