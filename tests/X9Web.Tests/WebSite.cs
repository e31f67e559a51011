using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;

namespace X9Web.Tests
{
    /// <summary>The started site: its address, its web.config, its database, and a browser signed in as one account.</summary>
    public class WebSite
    {
        public static readonly string Url = (Environment.GetEnvironmentVariable("X9WEB_URL") ?? "http://127.0.0.1:8580/").TrimEnd('/') + "/";
        public static readonly string Conn = $"Data Source=127.0.0.1,{Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "1433"};Initial Catalog=X9ImageClearing;User ID=sa;Password=sa;Encrypt=false";

        public static string SiteFolder
        {
            get
            {
                var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                while (dir != null && !Directory.Exists(Path.Combine(dir.FullName, "031_TalteVia", "site"))) dir = dir.Parent;
                return Path.Combine(dir.FullName, "031_TalteVia", "site");
            }
        }

        /// <summary>
        /// The binding of the tests' in-process WCF hosts: the site's net.tcp without security, less the transaction-flow
        /// element, with a 5 s receive timeout. Mono's net.tcp listener now and then misses the wake-up of a connection that
        /// comes in as it starts waiting for the next one, and serves it only when that wait ends (the receive timeout; a
        /// fixed 10 minutes with the transaction-flow element) or another connection comes in, so nginx answered 504.
        /// </summary>
        public static System.ServiceModel.Channels.Binding ServiceBinding()
        {
            var binding = new System.ServiceModel.Channels.CustomBinding(new System.ServiceModel.NetTcpBinding(System.ServiceModel.SecurityMode.None) { MaxReceivedMessageSize = 67108864 }) { ReceiveTimeout = TimeSpan.FromSeconds(5) };
            binding.Elements.Remove<System.ServiceModel.Channels.TransactionFlowBindingElement>();
            return binding;
        }

        public static string AppSetting(string key)
        {
            return XDocument.Load(Path.Combine(SiteFolder, "web.config")).Descendants("add")
                .First(a => (string)a.Attribute("key") == key).Attribute("value").Value;
        }

        public static void Exec(string sql, params object[] values)
        {
            using (var c = new SqlConnection(Conn))
            using (var cmd = new SqlCommand(sql, c))
            {
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                cmd.ExecuteNonQuery();
            }
        }

        public static object Scalar(string sql, params object[] values)
        {
            using (var c = new SqlConnection(Conn))
            using (var cmd = new SqlCommand(sql, c))
            {
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                return cmd.ExecuteScalar();
            }
        }

        private readonly string _auth;
        private readonly CookieContainer _cookies = new CookieContainer();
        public HttpStatusCode Status;
        public string Location;
        public string Html;

        public WebSite(string user, string password)
        {
            _auth = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
        }

        /// <summary>GET (or POST the form fields) and follow redirects; the page ends in Html and Status.</summary>
        public string Open(string path, IDictionary<string, string> form = null, string contentType = null, string body = null)
        {
            var req = (HttpWebRequest)WebRequest.Create(path.StartsWith("http") ? path : Url + path.TrimStart('/'));
            req.Headers["Authorization"] = _auth;
            req.CookieContainer = _cookies;
            req.AllowAutoRedirect = false;
            req.Timeout = 300000;
            if (form != null || body != null)
            {
                req.Method = "POST";
                req.ContentType = contentType ?? "application/x-www-form-urlencoded";
                var bytes = Encoding.UTF8.GetBytes(body ?? string.Join("&", form.Select(f => HttpUtility.UrlEncode(f.Key) + "=" + HttpUtility.UrlEncode(f.Value))));
                using (var s = req.GetRequestStream()) s.Write(bytes, 0, bytes.Length);
            }
            HttpWebResponse resp;
            try { resp = (HttpWebResponse)req.GetResponse(); }
            catch (WebException e) when (e.Response != null) { resp = (HttpWebResponse)e.Response; }
            using (resp)
            using (var r = new StreamReader(resp.GetResponseStream()))
            {
                Status = resp.StatusCode;
                Location = resp.Headers["Location"];
                Html = r.ReadToEnd();
            }
            if ((int)Status == 302 && form == null && body == null) Location = new Uri(new Uri(Url), Location).AbsoluteUri;
            return Html;
        }

        /// <summary>Posts the current page back as the browser would: its fields, the given changes, and the event target.</summary>
        public string PostBack(string path, string eventTarget, IDictionary<string, string> changes = null, string eventArgument = "")
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(Html, "<input[^>]*>"))
            {
                string Attr(string n) { var a = Regex.Match(m.Value, n + "=\"([^\"]*)\""); return a.Success ? HttpUtility.HtmlDecode(a.Groups[1].Value) : null; }
                var type = Attr("type") ?? "text";
                var name = Attr("name");
                if (name == null || type == "submit" || type == "image" || type == "button") continue;
                if ((type == "checkbox" || type == "radio") && !m.Value.Contains("checked")) continue;
                form[name] = Attr("value") ?? (type == "checkbox" ? "on" : "");
            }
            foreach (Match m in Regex.Matches(Html, "<select[^>]*name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                var sel = Regex.Match(m.Groups[2].Value, "<option[^>]*selected=\"selected\"[^>]*value=\"([^\"]*)\"");
                var first = Regex.Match(m.Groups[2].Value, "<option[^>]*value=\"([^\"]*)\"");
                if (sel.Success || first.Success) form[HttpUtility.HtmlDecode(m.Groups[1].Value)] = HttpUtility.HtmlDecode((sel.Success ? sel : first).Groups[1].Value);
            }
            form["__EVENTTARGET"] = eventTarget ?? "";
            form["__EVENTARGUMENT"] = eventArgument;
            if (changes != null) foreach (var c in changes) { if (c.Value == null) form.Remove(c.Key); else form[c.Key] = c.Value; }
            return Open(path, form);
        }

        /// <summary>The postback target of the first link whose control name ends in the given ID and whose text matches.</summary>
        public string LinkTarget(string idEnd, string text = null)
        {
            foreach (Match m in Regex.Matches(Html, "<a[^>]*href=\"javascript:__doPostBack\\(&#39;([^&]*" + idEnd + ")&#39;[^>]*>([^<]*)</a>"))
                if (text == null || m.Groups[2].Value.Contains(text)) return m.Groups[1].Value;
            throw new Exception("No link " + idEnd + " " + text + " in the page");
        }

        /// <summary>The control that posts the given argument back (a grid's Select$0).</summary>
        public string PostBackTarget(string idEnd, string argument)
        {
            var m = Regex.Match(Html, "__doPostBack\\(&#39;([^&]*" + idEnd + ")&#39;,&#39;" + Regex.Escape(argument) + "&#39;\\)");
            if (!m.Success) throw new Exception("No postback " + idEnd + " " + argument + " in the page");
            return m.Groups[1].Value;
        }

        /// <summary>The value of the first option of a drop-down list other than the empty one.</summary>
        public string FirstOption(string idEnd)
        {
            var list = Regex.Match(Html, "<select[^>]*name=\"[^\"]*" + Regex.Escape(idEnd) + "\"[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups[1].Value;
            return Regex.Matches(list, "value=\"([^\"]+)\"").Cast<Match>().First().Groups[1].Value;
        }

        /// <summary>The form name of the first control whose name ends in the given ID.</summary>
        public string Name(string idEnd)
        {
            var m = Regex.Match(Html, "name=\"([^\"]*" + Regex.Escape(idEnd) + ")\"");
            if (!m.Success) throw new Exception("No control " + idEnd + " in the page");
            return m.Groups[1].Value;
        }

        public string Text
        {
            get { return HttpUtility.HtmlDecode(Regex.Replace(Regex.Replace(Html, "<script.*?</script>", " ", RegexOptions.Singleline), "<[^>]*>", " ")); }
        }
    }
}
