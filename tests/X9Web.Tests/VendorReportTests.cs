/*
 * Switches the site to Vendor mode for one test and checks the vendor report PDF for file 9401. A
 * WCF service is hosted in the test process so the settings page can reload. The file rows are
 * written and summarized first, and the current mode and vendors.xml are read. The database then
 * gets Vendor mode and the vendor list. After the report is read, the finally block writes the old
 * mode back and reloads before closing the host.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using MelsaRia.X9SQL;
using UglyToad.PdfPig;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// The vendor report page in Vendor mode: forward file 9401 of vendor V001 (site/App_Data/config/vendors.xml,
    /// "Vendor One") with two items, 120.25 in all. The site reloads its settings through the settings page (the WCF
    /// service hosted here, as in AdminTests); the mode it had is put back at the end.
    /// </summary>
    public class VendorReportTests
    {
        [Fact]
        public void VendorReportRendersTheVendorRowOfTheLoadedFile()
        {
            // Deleting the file row first lets a rerun insert the same ids again.
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9401");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef, VendorIdentifier) VALUES (9401, 'web9401.icl', @p0, 1, 0, 1, 9401, 'V001')", DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _x937_99_FileControl (FileID, CashLetterCount, TotalItemCount, FileTotalAmt) VALUES (9401, 1, 2, 120.25)");
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9401, 9401, @p0, 'CL9401')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9401, 9401, @p0, 'B9401')", DateTime.Today);
            // The two items, 100.25 and 20, add up to the 120.25 that the file control row holds
            // and the report must show.
            foreach (var i in new[] { new object[] { 9401, 100.25m }, new object[] { 9402, 20m } })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, ItemAmt, SequenceNum, RecordedDateTime) VALUES (@p0, 9401, '12345678', '0', @p1, @p0, @p2)", i[0], i[1], DateTime.Now);
            WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9401");

            var mode = Convert.ToInt32(WebSite.Scalar("SELECT SystemMode FROM _DBVersion"));
            // The vendor list is stored as the text of vendors.xml in _DBVersion.Vendors, next to
            // the mode.
            var vendors = XDocument.Load(Path.Combine(WebSite.SiteFolder, "App_Data", "config", "vendors.xml")).ToString();
            var address = XDocument.Load(Path.Combine(WebSite.SiteFolder, "web.config")).Descendants("endpoint").First().Attribute("address").Value;
            X9Settings.ConnectionString = WebSite.Conn;
            var host = new ServiceHost(typeof(X9SQL.WcfService.X9ImageClearing));
            host.AddServiceEndpoint(typeof(X9SQL.WcfService.IX9ImageClearing), WebSite.ServiceBinding(), address);
            host.Open();
            // Clears the ambient transaction that Mono's ServiceHost.Open leaves on this thread,
            // as ReturnsSite does.
            System.Transactions.Transaction.Current = null;
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            // Shares the admin browser w and asserts the reload message, so the test stops here if
            // the service cannot be reached.
            void Reload()
            {
                w.Open("TalteVia/X9Settings.aspx");
                w.PostBack("TalteVia/X9Settings.aspx", null, new Dictionary<string, string> { { w.Name("btnReloadConfiguration"), "Reload" } });
                Assert.Contains("Configuration reloaded from xml.", w.Text);
            }
            try
            {
                WebSite.Exec("UPDATE _DBVersion SET SystemMode = @p0, Vendors = @p1", (int)ESystemMode.Vendor, vendors);
                Reload();
                w.Open("AMP/AMP_VendorReport.aspx");
                // The page embeds the report as a base64 PDF data URI. If there is no match, the
                // page text is the failure message.
                var pdf = Regex.Match(w.Html, "data:application/pdf;base64,([^\"]+)");
                Assert.True(pdf.Success, w.Text);
                using (var doc = PdfDocument.Open(Convert.FromBase64String(pdf.Groups[1].Value)))
                {
                    // The text of all pages is joined, so the checks hold whichever page a value
                    // lands on.
                    var text = string.Concat(doc.GetPages().Select(p => p.Text));
                    Assert.Contains("Vendor Summary Report", text);
                    Assert.Contains("V001", text);
                    Assert.Contains("Vendor One", text);
                    Assert.Contains("120.25", text);
                }
            }
            finally
            {
                WebSite.Exec("UPDATE _DBVersion SET SystemMode = @p0", mode);
                // The host is closed and the ambient transaction cleared even when this reload
                // fails.
                try { Reload(); }
                finally
                {
                    host.Close();
                    System.Transactions.Transaction.Current = null;
                }
            }
        }
    }
}
