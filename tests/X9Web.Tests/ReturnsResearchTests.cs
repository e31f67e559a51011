using System;
using System.Collections.Generic;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Returns research (X9FindReturn) on return file 9201 of ReturnsSite: each search type finds item 9201 (240.50) and
    /// not 9202 (60.25); the search, its matches and a found item show one at a time, the item's Back returning to the
    /// matches (Find Document's too); the clearing history of 9202, matched to forward item 9501, is built for the
    /// endorsing bank; paper capture shows the images it hands to the imaging library.
    /// </summary>
    public class ReturnsResearchTests : IClassFixture<ReturnsSite>
    {
        private const string Page = "AMP/X9FindReturn.aspx";

        private static long AdminID
        {
            get { return Convert.ToInt64(WebSite.Scalar("SELECT UserID FROM _User WHERE UserName = 'admin'")); }
        }

        public ReturnsResearchTests()
        {
            // what 9201 carries for the searches: a BOFD addendum with its deposit account, two accounts (a split
            // item) and its user; 9202 matched to a forward item of its own file
            WebSite.Exec("DELETE FROM _X937_32_ReturnAddendumA WHERE ReturnItemID = 9201");
            WebSite.Exec("INSERT INTO _X937_32_ReturnAddendumA (ReturnItemID, RetAddendARecordNum, BOFDRoutingNum, BOFDBusinessDate, BOFDSequenceNum, BOFDDepAccountNum) VALUES (9201, 1, '123456780', '20240102', '2001', '55009201')");
            WebSite.Exec("DELETE FROM _ItemAccount WHERE ReturnItemID = 9201");
            foreach (var a in new[] { new object[] { "1234567890", 200.50m }, new object[] { "1234567891", 40.00m } })
                WebSite.Exec("INSERT INTO _ItemAccount (ReturnItemID, AccountNum, AccountType, DebitAmount) VALUES (9201, @p0, 'DDA', @p1)", a[0], a[1]);
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET UserID = @p0 WHERE ReturnItemID = 9201", AdminID);
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9501");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9501, 'web9501.icl', @p0, 1, 0, 1, 9501)", DateTime.Now.AddDays(-3));
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9501, 9501, @p0, 'CL9501')", DateTime.Today.AddDays(-3));
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9501, 9501, @p0, 'B9501')", DateTime.Today.AddDays(-3));
            WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, ItemStatus, RecordedDateTime) VALUES (9501, 9501, '12345678', '0', '555123/', 60.25, '9501', 0, @p0)", DateTime.Now.AddDays(-3));
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET MatchItemID = 9501 WHERE ReturnItemID = 9202");
        }

        private static WebSite Find(string button, IDictionary<string, string> fields)
        {
            var byId = fields.ContainsKey("ddlFindIdType"); // the Id search row shows only while SQL tracing is on
            if (byId) TraceSQL(true);
            try
            {
                var w = ReturnsSite.Admin();
                w.Open(Page);
                var form = new Dictionary<string, string> { { w.Name(button), "Find" } };
                foreach (var f in fields) form[w.Name(f.Key)] = f.Value;
                w.PostBack(Page, null, form);
                return w;
            }
            finally { if (byId) TraceSQL(false); }
        }

        private static void TraceSQL(bool on)
        {
            WebSite.Exec("UPDATE _DBVersion SET TraceSQL = @p0", on);
            ReturnsSite.Reload();
        }

        [Theory]
        [InlineData("btnFindDepositAccountNum", "txtFindDepositAccountNumLow", "55009201", null, null)]
        [InlineData("btnFindSplitItems", "cbxFindSplitItems", "on", null, null)]
        [InlineData("btnFindReturnReferenceNumber", "txtReturnReferenceNumberLow", "9201", null, null)]
        [InlineData("btnFindId", "txtFindIdLow", "9201", "ddlFindIdType", "ReturnItemID")]
        [InlineData("btnFindUser", "ddlFindUser", "admin", "ddlFindUserType", "User")]
        public void EachSearchTypeFindsTheItem(string button, string field, string value, string typeList, string type)
        {
            var fields = new Dictionary<string, string> { { field, value == "admin" ? AdminID.ToString() : value } };
            if (typeList != null) fields[typeList] = type;
            var w = Find(button, fields);
            Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            Assert.Contains("240.50", w.Text);
            Assert.DoesNotContain("60.25", w.Text);
        }

        [Fact]
        public void AuditUserSearchFindsTheItemTheUserWorked()
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9201&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=11"); // logs the viewing for admin
            // with the Id criterion, which narrows every search: the item's log rows, not other items', fill the page
            w = Find("btnFindUser", new Dictionary<string, string> { { "ddlFindUserType", "AuditUser" }, { "ddlFindUser", AdminID.ToString() }, { "ddlFindIdType", "ReturnItemID" }, { "txtFindIdLow", "9201" } });
            Assert.Contains("240.50", w.Text);
        }

        [Fact]
        public void SearchThenMatchesThenTheSelectedItemOpens()
        {
            var w = ReturnsSite.Admin();
            w.Open(Page);
            Assert.DoesNotContain("btnSearchMatchesBack", w.Html); // the search alone, its status filter hidden outside X9 Returns mode
            Assert.DoesNotContain("ContentPlaceHolder1$rblStatus", w.Html);
            Assert.DoesNotContain("txtFindIdLow", w.Html); // the Id search row, shown only while SQL tracing is on
            w = Find("btnFindAmount", new Dictionary<string, string> { { "txtFindAmountLow", "240.50" } });
            Assert.DoesNotContain("txtFindAmountLow", w.Html); // the matches alone
            Func<long> views = () => Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _DBLog WHERE ReturnItemID = 9201 AND Message LIKE 'Viewing Item%'"));
            var before = views();
            w.PostBack(Page, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            Assert.Contains("Assign - Research", w.Text); // the opened item's actions, without the matches
            Assert.DoesNotContain("grdMatches", w.Html);
            Assert.Equal(before + 1, views());
            Func<long> reserved = () => Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _InUse WHERE ReturnItemID = 9201"));
            Assert.Equal(1L, reserved());
            w.PostBack(Page, null, new Dictionary<string, string> { { w.Name("businessQueueItemControl$btnBack"), "Back" } }); // the item control's Back
            Assert.Contains("grdMatches", w.Html); // the matches again, the item released
            Assert.DoesNotContain("Assign - Research", w.Text);
            Assert.Equal(0L, reserved());
            // Find Document opens the item in the same control; its Back returns to its matches (it does not release the item)
            const string doc = "AMP/AMP_X9FindDocument.aspx";
            w.Open(doc);
            w.PostBack(doc, null, new Dictionary<string, string> { { w.Name("txtFindAmountLow"), "240.50" }, { w.Name("txtFindAmountHigh"), "240.50" }, { w.Name("btnFindAmount"), "Find" } });
            w.PostBack(doc, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            Assert.Contains("Assign - Research", w.Text);
            w.PostBack(doc, null, new Dictionary<string, string> { { w.Name("businessQueueItemControl$btnBack"), "Back" } });
            Assert.Contains("grdMatches", w.Html);
            Assert.DoesNotContain("Assign - Research", w.Text);
        }

        [Fact]
        public void ClearingHistoryIsBuiltForTheEndorsingBank()
        {
            const string page = "AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9202&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=11";
            var w = ReturnsSite.Admin();
            w.Open(page);
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemClearingHistory$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
            Assert.Equal(WebSite.AppSetting("EndorsingBankRoutingNum"), WebSite.Scalar("SELECT BankRT FROM _ItemHistory WHERE ReturnItemID = 9202 AND MatchItemID = 9501"));
            // routing mode reads the history with its biller-trace (68) columns: the grid shows the deposit's row and the return's own
            var grid = System.Text.RegularExpressions.Regex.Match(w.Html, "<table[^>]*grdClearingHistory.*?</table>", System.Text.RegularExpressions.RegexOptions.Singleline).Value;
            Assert.Contains("<td>9501</td>", grid);
            Assert.Contains("<td>Deposit</td>", grid); // the forward item's row, which has no return match
            Assert.Contains("<td>Return*</td>", grid); // the viewed return's own row, marked as the one viewed
        }

        [Fact]
        public void PaperCaptureShowsThePlaceholderImages()
        {
            const string page = "AMP/DALSANOCapture.aspx";
            var shared = System.IO.Path.Combine(WebSite.SiteFolder, WebSite.AppSetting("PaperCaptureSharedFolder"));
            System.IO.File.WriteAllBytes(System.IO.Path.Combine(shared, "web9402.pdf"), ReturnsTests.Pdf());
            var w = ReturnsSite.Admin();
            w.Open(page);
            w.PostBack(page, w.LinkTarget("lnkSelectFile", "web9402.pdf"));
            Assert.Matches("id=\"[^\"]*ucSelectImagesItemImageView_imgFront\" src=\"[^\"]*\\.png\"", w.Html); // the colour placeholder, as the image view writes it
            Assert.DoesNotContain("No front image", w.Text);
        }
    }
}
