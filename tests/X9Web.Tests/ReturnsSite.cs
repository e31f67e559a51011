using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;
using MelsaRia.X9SQL;

namespace X9Web.Tests
{
    /// <summary>
    /// The site in return-deposits (routing) mode with the WCF service hosted in the test process, as the
    /// service's tests host it, at the endpoint the site's web.config names. Loads return file 9201 (marked exported:
    /// the business-queue grid lists items of exported files only; cash letter, bundle, return items 9201-9202 where
    /// routing leaves unmatched returns: Unmatched queue and sub-queue), then
    /// saves the shipped settings in routing mode as the service does at its start and has the site reload its
    /// settings; Dispose puts the X9 Returns mode back.
    /// </summary>
    public class ReturnsSite : IDisposable
    {
        private readonly ServiceHost _host;

        public ReturnsSite()
        {
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9201");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef, FileExported) VALUES (9201, 'web9201.icl', @p0, 1, 0, 1, 9201, 1)", DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _x937_99_FileControl (FileID, CashLetterCount, TotalItemCount, FileTotalAmt) VALUES (9201, 1, 2, 300.75)");
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9201, 9201, @p0, 'CL9201')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9201, 9201, @p0, 'B9201')", DateTime.Today);
            foreach (var i in new[] { new object[] { 9201, 240.50m, "2001" }, new object[] { 9202, 60.25m, "2002" } })
                WebSite.Exec("INSERT INTO _X937_31_ReturnItem (ReturnItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, ItemCategoryID, ReturnReason, ReturnRef, RecordedDateTime) " +
                             "VALUES (@p0, 9201, '12345678', '0', '555123/', @p1, @p2, '555123', @p2, 11, 2, 'A', @p0, @p3)", i[0], i[1], i[2], DateTime.Now);

            X9Settings.ConnectionString = WebSite.Conn;
            X9Settings.ConfigDir = X9Settings.XsdDir = Path.Combine(WebSite.SiteFolder, "App_Data", "config");
            X9Settings.SaveSettingsToDb(X9Settings.ConfigDir, new VersionAndSettings { SystemMode = ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards, DoingMaintenance = false });
            WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9201");
            X9Settings.LoadSettingsFromDb();
            // the service's archive folder, where StartMe's settings put paper items' images
            var archive = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "archive");
            Directory.CreateDirectory(archive);
            MelsaRia.X9SQL.ICL.X9Archive.SystemArchiveDir = archive;
            X9SQL.Service.ServiceSettings.m_LoadOptions.FinalFileRestingDirectory = archive;
            var address = XDocument.Load(Path.Combine(WebSite.SiteFolder, "web.config")).Descendants("endpoint").First().Attribute("address").Value;
            _host = new ServiceHost(typeof(X9SQL.WcfService.X9ImageClearing));
            _host.AddServiceEndpoint(typeof(X9SQL.WcfService.IX9ImageClearing), WebSite.ServiceBinding(), address);
            _host.Open();
            System.Transactions.Transaction.Current = null; // Mono's ServiceHost.Open leaves one on this thread
            Reload();
        }

        /// <summary>The admin settings page's Reload Configuration: the service, then the site, reload from the database.</summary>
        internal static void Reload()
        {
            var w = Admin();
            w.Open("TalteVia/X9Settings.aspx");
            var btn = w.Name("btnReloadConfiguration");
            w.PostBack("TalteVia/X9Settings.aspx", null, new Dictionary<string, string> { { btn, "Reload" } });
            if (!w.Text.Contains("Configuration reloaded")) throw new Exception("The site did not reload its settings: " + w.Text);
        }

        public static WebSite Admin() { return new WebSite("X9DOMAIN\\admin", "admin"); }

        public void Dispose()
        {
            WebSite.Exec("UPDATE _DBVersion SET SystemMode = @p0", (int)ESystemMode.X9Returns_InForwards_OutReturns);
            try { Reload(); }
            finally { _host.Close(); }
        }
    }
}
