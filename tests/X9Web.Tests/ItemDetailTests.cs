/*
 * Seeds forward item 9631 of file 9631, marked for return to 123456780, with real front and rear
 * image bytes inside an ICL file written next to the test binaries. The tests then use Find
 * Document over HTTP to open the item, print it, fetch its two images, and have a bad routing
 * number refused. OpenItem searches by the exact amount 63.31 and selects the first grid row, so
 * it relies on no other loaded item having that amount. A second class uses
 * ItemAccountsTests.WithSoaStandIn to add two accounts in one edit to return item 9202 of the
 * shared ReturnsSite, then checks both are stored and shown.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;
using MelsaRia.X9SQL;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// The item detail of Find Document (X9 Returns mode): forward item 9631 of file 9631, marked for return to
    /// 123456780, its front and rear images (the blank TIFF placeholders) in the file the test writes.
    /// </summary>
    public class ItemDetailTests
    {
        private const string Page = "AMP/AMP_X9FindDocument.aspx";

        static ItemDetailTests()
        {
            // The folder is stored as the file's FileURL further down, so the site looks for
            // web9631.icl here.
            var folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web9631");
            Directory.CreateDirectory(folder);
            var front = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "front61.tif"));
            var rear = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "back61.tif"));
            // Layout: 80 zero bytes, then the front TIFF, then the rear. With a 1,000-byte front,
            // the front spans offsets 80 to 1079 and the rear starts at 1080. The item row's index
            // and length columns are computed the same way.
            File.WriteAllBytes(Path.Combine(folder, "web9631.icl"), new byte[80].Concat(front).Concat(rear).ToArray()); // images at offset 0 would be read from the archive
            // Removes a file row 9631 left by an earlier run before the fixed ids are inserted
            // again.
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9631");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef, FileURL) VALUES (9631, 'web9631.icl', @p0, 1, 0, 1, 9631, @p1)", DateTime.Now.AddMinutes(-5), folder);
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9631, 9631, @p0, 'CL9631')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9631, 9631, @p0, 'B9631')", DateTime.Today);
            // The image columns repeat the layout written above: front at index 80 with the
            // front's length, rear at 80 plus the front's length, with the rear's length.
            WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, ItemStatus, MarkedForReturnReason, ManualReturnRoutingNum, ItemCategoryID, RecordedDateTime, " +
                         "FrontImageDataIndex, FrontImageDataLength, RearImageDataIndex, RearImageDataLength) VALUES (9631, 9631, '12345678', '0', '555123/', 63.31, '9631', 1, 'A', '123456780', 1, @p0, 80, @p1, @p2, @p3)",
                         DateTime.Now, front.Length, 80 + front.Length, rear.Length);
        }

        /// <summary>Finds the item by its amount and selects it in the list.</summary>
        private static WebSite OpenItem()
        {
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            w.Open(Page);
            // Equal low and high bounds make this an exact-amount search for 63.31.
            w.PostBack(Page, null, new Dictionary<string, string> { { w.Name("txtFindAmountLow"), "63.31" }, { w.Name("txtFindAmountHigh"), "63.31" }, { w.Name("btnFindAmount"), "Find" } });
            // Posts the grid's Select command for row 0, the first match. That row is item 9631
            // only while 63.31 is unique among the loaded items.
            w.PostBack(Page, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            return w;
        }

        [Fact]
        public void SelectedItemOpensAndPrintsItsImages()
        {
            // Takes the first endpoint element of the site's web.config, the address the site
            // calls for images. Hosting the service at that same address in this process makes
            // those calls land here.
            var address = XDocument.Load(Path.Combine(WebSite.SiteFolder, "web.config")).Descendants("endpoint").First().Attribute("address").Value;
            // Points the in-process service at the same database the site and the seed rows use.
            X9Settings.ConnectionString = WebSite.Conn;
            // The host must be open before the print page's images are requested, and it stays
            // open until the finally block.
            var host = new ServiceHost(typeof(X9SQL.WcfService.X9ImageClearing));
            host.AddServiceEndpoint(typeof(X9SQL.WcfService.IX9ImageClearing), WebSite.ServiceBinding(), address);
            host.Open();
            // Clears any ambient transaction on this thread, both before the steps and again in
            // finally.
            System.Transactions.Transaction.Current = null;
            try
            {
                var w = OpenItem();
                Assert.Contains("Item ID 9631", Regex.Replace(w.Text, "\\s+", " "));
                // Pulls the URL out of the Print button's window.open('...') onclick. The pattern
                // lets &amp; sequences appear inside the URL, and HtmlDecode turns them back into
                // &.
                var print = HttpUtility.HtmlDecode(Regex.Match(w.Html, "btnPrint\" value=\"Print\" onclick=\"javascript:window.open\\(&#39;([^&]*(&amp;[^&]*)*)&#39;").Groups[1].Value);
                w.Open(print);
                Assert.Contains("File: web9631.icl", w.Text);
                // Collects the ImageFront and ImageRear tags whose src ends in .png. Each src is
                // resolved against the print page's URL, because relative paths would not open on
                // their own.
                var images = Regex.Matches(w.Html, "<img id=\"Image(Front|Rear)\" src=\"([^\"]+\\.png)\"").Cast<Match>().Select(m => new Uri(new Uri(print), m.Groups[2].Value).AbsoluteUri).ToList();
                // Exactly two are expected, front and rear; a missing or extra tag fails here
                // rather than in the loop.
                Assert.Equal(2, images.Count);
                foreach (var image in images)
                {
                    w.Open(image);
                    Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
                }
            }
            finally
            {
                // Closing the host frees the endpoint address for anything else that hosts the
                // service later.
                host.Close();
                System.Transactions.Transaction.Current = null;
            }
        }

        [Fact]
        public void BadReturnRoutingNumberIsRefusedWithTheMessageOnTheScreen()
        {
            var w = OpenItem();
            // "12AB" contains letters, so the Accept must fail. The next assertion shows the
            // stored 123456780 stays unchanged.
            w.PostBack(Page, "", new Dictionary<string, string> { { w.Name("txtRouting"), "12AB" }, { w.Name("btnAccept"), "Accept" } });
            Assert.Contains("Error saving changes.", w.Text);
            Assert.Equal("123456780", WebSite.Scalar("SELECT ManualReturnRoutingNum FROM _X937_25_Item WHERE ItemID = 9631"));
        }
    }

    /// <summary>
    /// The accounts panel of return item 9202 (60.25) of ReturnsSite, which opens with no accounts: two accounts added
    /// in one edit (the first typed before the second row is added) are stored and shown, through the WCF service and the
    /// accounting SOA stand-in, as ItemAccountsTests runs them.
    /// </summary>
    public class ItemAccountsSplitTests : IClassFixture<ReturnsSite>
    {
        [Fact]
        public void TwoAccountsAddedInOneEditAreStoredAndShown()
        {
            ItemAccountsTests.WithSoaStandIn(() =>
            {
                // Clears earlier accounts of 9202 so the sum asserted at the end counts only the
                // two rows added here.
                WebSite.Exec("DELETE FROM _ItemAccount WHERE ReturnItemID = 9202");
                const string page = "AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9202&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=11";
                var w = ReturnsSite.Admin();
                w.Open(page);
                w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemAccounts$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
                w.PostBack(page, w.LinkTarget("lnkEdit"));
                w.PostBack(page, w.LinkTarget("lnkAddAccount"));
                // Adding the second row posts the first row's typed fields (prefix ctl01) along
                // with it. Without them, the first row's values would be lost when the row list is
                // rebuilt.
                w.PostBack(page, w.LinkTarget("lnkAddAccount"), new Dictionary<string, string>
                {
                    { w.Name("ctl01$cmbAccountNumber"), "1234567890" }, { w.Name("ctl01$hdnAccountType"), "DDA" }, { w.Name("ctl01$txtDebitAmount"), "40.25" }
                });
                // The second row's fields carry prefix ctl02 and are posted together with Save.
                w.PostBack(page, null, new Dictionary<string, string>
                {
                    { w.Name("ctl02$cmbAccountNumber"), "1234567891" }, { w.Name("ctl02$hdnAccountType"), "SDA" }, { w.Name("ctl02$txtDebitAmount"), "20.00" },
                    { w.Name("ucItemAccounts$ucAjaxCollapsiblePanel$ctl03$btnSave"), "Save" }
                });
                Assert.DoesNotContain("ucItemAccounts_ucAjaxCollapsiblePanel_pnlErrorMessage", w.Html);
                Assert.Contains("value=\"1234567890\"", w.Html);
                Assert.Contains("value=\"1234567891\"", w.Html);
                // 40.25 + 20.00 = 60.25, the amount of item 9202.
                Assert.Equal(60.25m, Convert.ToDecimal(WebSite.Scalar("SELECT SUM(DebitAmount) FROM _ItemAccount WHERE ReturnItemID = 9202 AND AccountNum IN ('1234567890', '1234567891')")));
            });
        }
    }
}
