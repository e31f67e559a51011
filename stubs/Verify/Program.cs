// Stand-in for the Verify CAR/LAR recognition web service that MelsaRia.WebServices.Verify.Verify calls
// (the real service cannot be had). It answers the client's calls on 127.0.0.1 (appSetting Prefix):
// POST <Prefix><action> with an XML <request> (license, item with a base64 image, options, context, test);
// the answer is one XML element whose "code" attribute is a VerifyReturnCode name.
// It decodes each image and measures what a plain program can (size, darkness/brightness); it recognises no
// handwriting or print, so every requested amount, date, payee, payor and serial field comes back
// "not recognised" with confidence 0. It holds no SDK licence to hand out: "license" always answers licensed="false".
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace VerifyServer
{
  public static class Program
  {
    // started items per item batch, answered by "results" until cancelled
    private static readonly Dictionary<string, List<XElement>> Batches = new Dictionary<string, List<XElement>>();
    private static readonly DateTime Started = DateTime.Now;
    private static long _lastHandle;
    private static int _processed;
    private static int _maxImageBytes;

    public static void Main(string[] args)
    {
      string prefix = ConfigurationManager.AppSettings["Prefix"] ?? "http://127.0.0.1:8095/verify/";
      _maxImageBytes = int.Parse(ConfigurationManager.AppSettings["MaxImageBytes"] ?? "1000000");
      var listener = new HttpListener();
      listener.Prefixes.Add(prefix);
      listener.Start();
      Console.WriteLine("Verify stand-in listening on " + prefix);
      while (true)
      {
        HttpListenerContext http = listener.GetContext();
        string answer;
        try
        {
          string action = http.Request.Url.AbsolutePath.TrimEnd('/').Split('/').Last().ToLowerInvariant();
          XElement request;
          using (var reader = new StreamReader(http.Request.InputStream, Encoding.UTF8))
            request = XElement.Parse(reader.ReadToEnd());
          lock (Batches)
            answer = Answer(action, request).ToString(SaveOptions.DisableFormatting);
        }
        catch (Exception ex)
        {
          answer = new XElement("error", new XAttribute("code", "Error"), new XAttribute("message", "Bad request"), new XAttribute("techy", ex.Message)).ToString();
        }
        byte[] body = Encoding.UTF8.GetBytes(answer);
        http.Response.ContentType = "text/xml; charset=utf-8";
        http.Response.ContentLength64 = body.Length;
        http.Response.OutputStream.Write(body, 0, body.Length);
        http.Response.Close();
      }
    }

    private static XElement Answer(string action, XElement request)
    {
      XElement item = request.Element("item");
      XElement context = request.Element("context");
      string options = (string)request.Element("options") ?? "";
      switch (action)
      {
        case "ping":
          return Coded("ping", "Success");
        case "test":
          return Coded("test", "Success", (string)request.Element("test"));
        case "health":
          return new XElement("health", new XAttribute("code", "Success"), new XAttribute("healthy", true),
            string.Format("up {0:0} s, {1} items verified, {2} waiting", (DateTime.Now - Started).TotalSeconds, _processed, Batches.Values.Sum(b => b.Count)));
        case "license":
          return new XElement("license", new XAttribute("code", "Success"), new XAttribute("licensed", false));
        case "verify":
          return Verify(item, options);
        case "start":
          {
            XElement result = Verify(item, options);
            if ((string)result.Attribute("code") != "Success")
              return new XElement("context", result.Attributes());
            string batch = (string)item.Attribute("batch");
            if (!Batches.ContainsKey(batch))
              Batches[batch] = new List<XElement>();
            Batches[batch].Add(result);
            var started = new XElement(result.Element("context"));
            started.Add(new XAttribute("code", "Success"));
            return started;
          }
        case "result":
          {
            List<XElement> list;
            XElement found = Batches.TryGetValue((string)context.Attribute("batch"), out list)
              ? list.FirstOrDefault(r => (string)r.Element("context").Attribute("identifier") == (string)context.Attribute("identifier")) : null;
            if (found == null)
              return Coded("result", "NoItem", null, "Item not found");
            list.Remove(found);
            return found;
          }
        case "results":
          {
            List<XElement> list;
            if (!Batches.TryGetValue((string)context.Attribute("batch"), out list))
              return Coded("results", "NoItemBatch", null, "Item batch not found");
            var answer = Coded("results", "Success", list.ToArray());
            list.Clear();
            return answer;
          }
        case "cancel":
          {
            List<XElement> list;
            if (!Batches.TryGetValue((string)context.Attribute("batch"), out list))
              return Coded("cancel", "NoItemBatch");
            return Coded("cancel", list.RemoveAll(r => (string)r.Element("context").Attribute("identifier") == (string)context.Attribute("identifier")) > 0 ? "Success" : "NoItem");
          }
        case "cancelbatch":
          return Coded("cancel", Batches.Remove((string)context.Attribute("batch")) ? "Success" : "NoItemBatch");
        default:
          return Coded("error", "Error", null, "Unknown action " + action);
      }
    }

    // Reads one check image and answers the requested fields.
    private static XElement Verify(XElement item, string options)
    {
      byte[] image = Convert.FromBase64String((string)item ?? "");
      if (image.Length > _maxImageBytes)
        return Coded("result", "Error", null, "Image Too Large");
      string[] o = options.Split(',');
      Func<int, bool> wanted = i => o.Length > i && o[i] == "1";
      var ctx = new XElement("context", new XAttribute("handle", ++_lastHandle), new XAttribute("batch", (string)item.Attribute("batch")),
        new XAttribute("identifier", (string)item.Attribute("identifier")), new XAttribute("context", "stand-in"));
      Bitmap bmp;
      try
      {
        bmp = new Bitmap(new MemoryStream(image));
      }
      catch (Exception ex)
      {
        return Coded("result", "Error", ctx, "Image cannot be read", ex.Message);
      }
      var result = Coded("result", "Success", ctx);
      using (bmp)
      {
        // option order of VerifyOptions.OptionsString: CAR, LAR, MICR, ImageQuality, SignatureExists, EndorsementExists,
        // RestrictiveEndorsement, Payor, Payee, CheckDate, WrittenToCash, CashEquivalent, Serial
        string[] names = { "car", "lar", "micrline", null, "signatureexists", "endorsementexists", "restrictiveendorsementexists", "payorname", "payeename", "checkdate", "iswrittentocash", null, "serial" };
        for (int i = 0; i < names.Length; i++)
          if (names[i] != null && wanted(i))
            result.Add(new XElement(names[i], new XAttribute("result", ""), new XAttribute("confidence", 0), "not recognised"));
        if (wanted(3))
        {
          double brightness = MeanBrightness(bmp);
          double width = bmp.Width / (bmp.HorizontalResolution > 0 ? bmp.HorizontalResolution : 200);
          double height = bmp.Height / (bmp.VerticalResolution > 0 ? bmp.VerticalResolution : 200);
          result.Add(Flag("istoodark", brightness < 0.25), Flag("istoobright", brightness > 0.97),
            Flag("exceedsmaxsize", width > 9.4 || height > 4.5), Flag("exceedsminsize", width < 2.5 || height < 1.0));
        }
      }
      _processed++;
      return result;
    }

    private static double MeanBrightness(Bitmap bmp)
    {
      double sum = 0;
      int n = 0;
      for (int y = 0; y < bmp.Height; y += Math.Max(1, bmp.Height / 50))
        for (int x = 0; x < bmp.Width; x += Math.Max(1, bmp.Width / 100), n++)
          sum += bmp.GetPixel(x, y).GetBrightness();
      return n == 0 ? 0 : sum / n;
    }

    private static XElement Flag(string name, bool value)
    {
      return new XElement(name, new XAttribute("result", value), new XAttribute("confidence", 90));
    }

    private static XElement Coded(string name, string code, object content = null, string message = null, string techy = null)
    {
      var e = new XElement(name, new XAttribute("code", code), content);
      if (message != null) e.Add(new XAttribute("message", message));
      if (techy != null) e.Add(new XAttribute("techy", techy));
      return e;
    }
  }
}
