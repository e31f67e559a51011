// Stand-in for the Panini MIdeal network check scanner (a device) that the scanner capture page's script
// (site js/LowSpeedScanner.js) drives from the browser. It feeds the checks it is given: each is a front
// image, a rear image and the MICR line read from it, given on the command line:
//   mono PaniniScanner.exe [--prefix http://127.0.0.1:8525/] --check <front image> <rear image> <MICR line> [--check ...]
// GET <prefix>scan answers the next check (after the last one, the first again) as JSON:
//   {"micr":"...","front":"<base64>","rear":"<base64>"}; with no checks given it answers 503 "No check in the feeder".
// GET <prefix>status answers {"ready":true|false,"checks":n}. Every answer allows any origin (the page calls it from the browser).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace PaniniScanner
{
  public static class Program
  {
    private class Check { public string Front, Rear, Micr; }

    public static void Main(string[] args)
    {
      string prefix = "http://127.0.0.1:8525/";
      var checks = new List<Check>();
      for (int i = 0; i < args.Length; i++)
      {
        if (args[i] == "--prefix" && i + 1 < args.Length) prefix = args[++i];
        else if (args[i] == "--check" && i + 3 < args.Length)
          checks.Add(new Check { Front = args[++i], Rear = args[++i], Micr = args[++i] });
        else { Console.Error.WriteLine("usage: PaniniScanner.exe [--prefix url] --check <front> <rear> <micr> ..."); Environment.Exit(2); }
      }
      var listener = new HttpListener();
      listener.Prefixes.Add(prefix);
      listener.Start();
      Console.WriteLine("Panini scanner stand-in on " + prefix + " with " + checks.Count + " check(s)");
      int next = 0;
      while (true)
      {
        HttpListenerContext ctx = listener.GetContext();
        string body;
        int status = 200;
        string path = ctx.Request.Url.AbsolutePath.TrimEnd('/');
        try
        {
          if (path.EndsWith("/status"))
            body = "{\"ready\":" + (checks.Count > 0 ? "true" : "false") + ",\"checks\":" + checks.Count + "}";
          else if (path.EndsWith("/scan"))
          {
            if (checks.Count == 0) { status = 503; body = "{\"error\":\"No check in the feeder\"}"; }
            else
            {
              Check c = checks[next];
              next = (next + 1) % checks.Count;
              body = "{\"micr\":\"" + c.Micr.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\",\"front\":\"" + Convert.ToBase64String(File.ReadAllBytes(c.Front)) +
                     "\",\"rear\":\"" + Convert.ToBase64String(File.ReadAllBytes(c.Rear)) + "\"}";
            }
          }
          else { status = 404; body = "{\"error\":\"Unknown call\"}"; }
        }
        catch (Exception ex) { status = 500; body = "{\"error\":\"" + ex.Message.Replace("\"", "'") + "\"}"; }
        byte[] bytes = Encoding.UTF8.GetBytes(body);
        ctx.Response.StatusCode = status;
        ctx.Response.ContentType = "application/json";
        ctx.Response.AddHeader("Access-Control-Allow-Origin", "*");
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
        ctx.Response.Close();
      }
    }
  }
}
