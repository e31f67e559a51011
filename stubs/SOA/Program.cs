// Stands in for the core-banking accounting SOA that DALSANO_SOA_Class.AccountingServices calls
// (the real service can't be had here). SOAP 1.1 document/literal over HTTP on 127.0.0.1
// (--port=N, default 8087; --seed=FILE, default seed.json beside the program). Accounts, members,
// holds and postings are kept in memory, loaded from the seed file at start; each operation reads
// or changes that state and answers with the JSON reply root (MINEVELResponseHeader + payload) as
// the operation's string result. Unknown operations and missing arguments are SOAP faults.
// GET /state returns the whole state (accounts, holds, postings) as JSON, for inspection.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Xml.Linq;

namespace SoaStandIn
{
    public class Member { public string accessNumber { get; set; } public string fullName { get; set; } public string orgName { get; set; } public JsonObject address { get; set; } }
    public class Account
    {
        public string accountNumber { get; set; } public string accountType { get; set; } public string accountSubType { get; set; }
        public string accessNumber { get; set; } public decimal availableBalance { get; set; } public decimal ledgerBalance { get; set; }
        public string accountStatus { get; set; } public string productId { get; set; } public string nextPaymentDate { get; set; }
    }
    public class Hold
    {
        public string accountHoldId { get; set; } public string accountNumber { get; set; } public decimal holdAmount { get; set; }
        public string holdDescription { get; set; } public string checkNumber { get; set; } public string startDate { get; set; } public string endDate { get; set; }
    }
    public class Posting
    {
        public int postingId { get; set; } public string accountNumber { get; set; } public string accessNumber { get; set; } public decimal amount { get; set; }
        public string description { get; set; } public string ledgerAccount { get; set; } public string costCenter { get; set; } public DateTime posted { get; set; }
    }
    public class State
    {
        public List<Member> members { get; set; } = new();
        public List<Account> accounts { get; set; } = new();
        public List<Hold> holds { get; set; } = new();
        public List<Posting> postings { get; set; } = new();
        public Dictionary<string, string> banks { get; set; } = new();
        public List<string> holidays { get; set; } = new();
    }

    public static class Program
    {
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        static State state;
        static int nextHold = 1, nextPosting = 1;

        public static void Main(string[] args)
        {
            string Arg(string name, string def) => args.Where(a => a.StartsWith("--" + name + "=")).Select(a => a.Substring(name.Length + 3)).FirstOrDefault() ?? def;
            string port = Arg("port", "8087");
            state = JsonSerializer.Deserialize<State>(File.ReadAllText(Arg("seed", Path.Combine(AppContext.BaseDirectory, "seed.json"))));
            foreach (var h in state.holds) h.accountHoldId ??= (nextHold++).ToString(CultureInfo.InvariantCulture);

            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            Console.WriteLine($"SOA stand-in on http://127.0.0.1:{port}/soa ({state.accounts.Count} accounts)");
            while (true)
            {
                var ctx = listener.GetContext();
                try { Handle(ctx); }
                catch (Exception ex) { Console.WriteLine(ex); }
                finally { ctx.Response.Close(); }
            }
        }

        static void Handle(HttpListenerContext ctx)
        {
            if (ctx.Request.HttpMethod == "GET" && ctx.Request.Url.AbsolutePath == "/state")
            {
                lock (state) Reply(ctx, 200, "application/json", JsonSerializer.Serialize(state));
                return;
            }
            XElement op;
            try
            {
                op = XDocument.Load(ctx.Request.InputStream).Root.Element(XName.Get("Body", SoapNs)).Elements().First();
            }
            catch (Exception ex)
            {
                Fault(ctx, "soap:Client", "Bad SOAP request: " + ex.Message);
                return;
            }
            string Get(string name) => op.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value
                ?? throw new ArgumentException($"{op.Name.LocalName}: {name} is required");
            string result;
            try
            {
                lock (state) result = Run(op.Name.LocalName, Get);
            }
            catch (ArgumentException ex)
            {
                Fault(ctx, "soap:Client", ex.Message);
                return;
            }
            XNamespace ns = op.Name.Namespace;
            var envelope = new XElement(XName.Get("Envelope", SoapNs), new XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                new XElement(XName.Get("Body", SoapNs),
                    new XElement(ns + (op.Name.LocalName + "Response"), new XElement(ns + (op.Name.LocalName + "Result"), result))));
            Reply(ctx, 200, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + envelope.ToString(SaveOptions.DisableFormatting));
        }

        static string Run(string operation, Func<string, string> arg)
        {
            switch (operation)
            {
                case "GetAccount":
                {
                    var a = FindAccount(arg("accountNumber"));
                    if (a == null) return Root(NotFound("Account"));
                    return Root(Ok(), ("CCAccount", new JsonObject
                    {
                        ["accountNumber"] = a.accountNumber, ["accountType"] = a.accountType, ["accessNumber"] = a.accessNumber,
                        ["availableBalance"] = Amount(a.availableBalance), ["ledgerBalance"] = Amount(a.ledgerBalance),
                        ["accountStatus"] = a.accountStatus, ["productId"] = a.productId, ["nextPaymentDate"] = a.nextPaymentDate,
                    }));
                }
                case "GetPartyAccounts":
                {
                    string access = arg("accessNumber");
                    var list = new JsonArray(state.accounts.Where(a => a.accessNumber == access).Select(a => (JsonNode)new JsonObject
                    {
                        ["accountNumber"] = a.accountNumber, ["accountType"] = a.accountType, ["accountSubType"] = a.accountSubType,
                        ["Members"] = new JsonArray(new JsonObject { ["accessNumber"] = access, ["accountOwnershipCode"] = "PRIMARY" }),
                    }).ToArray());
                    return list.Count == 0 ? Root(NotFound("Access number")) : Root(Ok(), ("Accounts", list));
                }
                case "GetMember":
                {
                    string access = arg("accessNumber");
                    var m = state.members.FirstOrDefault(x => x.accessNumber == access);
                    if (m == null) return Root(NotFound("Member"));
                    return Root(Ok(), ("member", new JsonObject
                    {
                        ["floatName"] = m.fullName ?? m.orgName,
                        ["personData"] = m.fullName == null ? null : new JsonObject { ["fullName"] = m.fullName },
                        ["organizationData"] = m.orgName == null ? null : new JsonObject { ["orgName"] = m.orgName },
                        ["postalAddress"] = m.address == null ? new JsonArray() : new JsonArray(m.address.DeepClone()),
                    }));
                }
                case "GetAccountHolds":
                {
                    var a = FindAccount(arg("accountNumber"));
                    if (a == null) return Root(NotFound("Account"));
                    return Root(Ok(), ("accountHoldRecords", new JsonArray(state.holds.Where(h => h.accountNumber == a.accountNumber).Select(h => (JsonNode)new JsonObject
                    {
                        ["holdAmount"] = Amount(h.holdAmount), ["startDate"] = h.startDate, ["holdDescription"] = h.holdDescription,
                        ["checkNumber"] = h.checkNumber, ["accountHoldId"] = h.accountHoldId,
                    }).ToArray())));
                }
                case "PlaceHold":
                {
                    var a = FindAccount(arg("accountNumber"));
                    if (a == null) return Root(NotFound("Account"));
                    if (IsClosed(a)) return Root(Error("20", "Account is closed"));
                    decimal amount = ParseAmount(arg("holdAmount"));
                    int days = int.Parse(arg("holdDays"), CultureInfo.InvariantCulture);
                    state.holds.Add(new Hold
                    {
                        accountHoldId = (nextHold++).ToString(CultureInfo.InvariantCulture), accountNumber = a.accountNumber, holdAmount = amount,
                        holdDescription = arg("holdDescription"), startDate = DateTime.Today.ToString("yyyy-MM-dd"), endDate = DateTime.Today.AddDays(days).ToString("yyyy-MM-dd"),
                    });
                    a.availableBalance -= amount;
                    return Root(Ok());
                }
                case "CancelHold":
                {
                    var a = FindAccount(arg("accountNumber"));
                    string id = arg("accountHoldId");
                    var h = a == null ? null : state.holds.FirstOrDefault(x => x.accountNumber == a.accountNumber && x.accountHoldId == id);
                    if (h == null) return Root(NotFound("Hold"));
                    state.holds.Remove(h);
                    a.availableBalance += h.holdAmount;
                    return Root(Ok());
                }
                case "PostTransaction":
                {
                    var a = FindAccount(arg("accountNumber"));
                    if (a == null) return Root(NotFound("Account"));
                    decimal amount = ParseAmount(arg("amount"));
                    if (amount != 0 && IsClosed(a)) return Root(Error("20", "Account is closed"));
                    var p = new Posting
                    {
                        postingId = nextPosting++, accountNumber = a.accountNumber, accessNumber = arg("accessNumber"), amount = amount,
                        description = arg("description"), ledgerAccount = arg("ledgerAccount"), costCenter = arg("costCenter"), posted = DateTime.Now,
                    };
                    state.postings.Add(p);
                    a.availableBalance += amount;
                    a.ledgerBalance += amount;
                    return Root(Ok(), ("transactions", new JsonArray(new JsonObject
                    {
                        ["transactionAmount"] = Amount(amount), ["transactionAccountType"] = a.accountType,
                        ["transactionSubType"] = amount < 0 ? "DR" : amount > 0 ? "CR" : "MEMO",
                    })));
                }
                case "IsBusinessDay":
                {
                    var d = DateTime.ParseExact(arg("date"), "yyyy-MM-dd", CultureInfo.InvariantCulture);
                    bool business = d.DayOfWeek != DayOfWeek.Saturday && d.DayOfWeek != DayOfWeek.Sunday && !state.holidays.Contains(d.ToString("yyyy-MM-dd"));
                    return business ? "true" : "false";
                }
                case "BankLookUp":
                    return state.banks.TryGetValue(arg("routingNumber"), out var name) ? name : "";
                default:
                    throw new ArgumentException("Unknown operation " + operation);
            }
        }

        static Account FindAccount(string number)
        {
            string n = number.TrimStart('0');
            return state.accounts.FirstOrDefault(a => a.accountNumber.TrimStart('0') == n);
        }

        static bool IsClosed(Account a) => string.Equals(a.accountStatus, "Closed", StringComparison.OrdinalIgnoreCase);
        static decimal ParseAmount(string s) => decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : throw new ArgumentException("Bad amount " + s);
        static string Amount(decimal d) => d.ToString("0.00", CultureInfo.InvariantCulture);
        static JsonObject Ok() => new() { ["statusCode"] = "0", ["statusDesc"] = "Success" };
        static JsonObject NotFound(string what) => Error("10", what + " not found");
        static JsonObject Error(string code, string desc) => new() { ["statusCode"] = code, ["statusDesc"] = desc };

        static string Root(JsonObject status, params (string name, JsonNode value)[] payload)
        {
            var root = new JsonObject { ["MINEVELResponseHeader"] = new JsonObject { ["Status"] = status } };
            foreach (var (name, value) in payload) root[name] = value;
            return root.ToJsonString();
        }

        static void Fault(HttpListenerContext ctx, string code, string message)
        {
            var envelope = new XElement(XName.Get("Envelope", SoapNs), new XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                new XElement(XName.Get("Body", SoapNs), new XElement(XName.Get("Fault", SoapNs),
                    new XElement("faultcode", code), new XElement("faultstring", message))));
            Reply(ctx, 500, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + envelope.ToString(SaveOptions.DisableFormatting));
        }

        static void Reply(HttpListenerContext ctx, int status, string contentType, string body)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(body);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes);
        }
    }
}
