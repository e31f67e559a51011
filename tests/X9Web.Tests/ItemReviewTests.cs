/*
 * Seeds file 9501 with one cash letter, one bundle and forward items 9501 (31.17) and 9502
 * (42.20). Its file control row records two items totalling 73.37. ItemReviewTests walks the
 * browse page down to the bundle and skips from item to item, finds an item by amount, and
 * recalculates summaries through the recalc page. BusinessQueueItemTests opens return items
 * 9201-9202 of the shared ReturnsSite on the business-queue item page with the information notes
 * panel expanded.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Item review, find document and recalc over HTTP (X9 Returns mode) on file 9501 with cash letter, bundle and
    /// forward items 9501-9502, loaded by the test.
    /// </summary>
    public class ItemReviewTests
    {
        private const string FileName = "web9501.icl";

        static ItemReviewTests()
        {
            // Deletes by id or by file name, so a row left with the same name under another id
            // can't add a second file to the list.
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9501 OR FileName = @p0", FileName);
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDtTm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9501, @p0, @p1, 1, 0, 1, 9501)", FileName, DateTime.Now.AddMinutes(-5));
            // 73.37 is 31.17 + 42.20, the sum of the two items inserted below.
            WebSite.Exec("INSERT INTO _x937_99_FileControl (FileID, CashLetterCount, TotalItemCount, FileTotalAmt) VALUES (9501, 1, 2, 73.37)");
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9501, 9501, @p0, 'CL9501')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9501, 9501, @p0, 'B9501')", DateTime.Today);
            // Each array holds the item id, amount and sequence number. The sequence number is
            // also used as the check number.
            foreach (var i in new[] { new object[] { 9501, 31.17m, "5001" }, new object[] { 9502, 42.20m, "5002" } })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, ItemCategoryID, RecordedDateTime) " +
                             "VALUES (@p0, 9501, '12345678', '0', '555123/', @p1, @p2, '555123', @p2, 0, 1, @p3)", i[0], i[1], i[2], DateTime.Now);
        }

        private static WebSite Admin() { return new WebSite("X9DOMAIN\\admin", "admin"); }

        [Fact]
        public void SkipMovesToTheNextItemOfTheBundle()
        {
            const string page = "AMP/X9BrowseDocument.aspx";
            var w = Admin();
            w.Open(page);
            var range = w.Name("ddlRange");
            w.PostBack(page, range, new Dictionary<string, string> { { range, "This Month" } }); // Month To Date ends at this second, before a file stamped within it
            w.PostBack(page, w.LinkTarget("hylFile", FileName));
            w.PostBack(page, w.LinkTarget("hylCashLetter", "CL9501"));
            w.PostBack(page, w.LinkTarget("hylBundle", "B9501"));
            // Row 0 of the bundle's grid is item 9501, as the next assertion requires.
            w.PostBack(page, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            Assert.Equal("9501", Regex.Match(w.Text, "Item ID\\s+(\\d+)").Groups[1].Value);
            // Skip moves within the bundle, from 9501 to 9502. A second skip finds no item after
            // 9502.
            w.PostBack(page, "", new Dictionary<string, string> { { w.Name("btnSkip"), "Skip" } });
            Assert.Equal("9502", Regex.Match(w.Text, "Item ID\\s+(\\d+)").Groups[1].Value);
            w.PostBack(page, "", new Dictionary<string, string> { { w.Name("btnSkip"), "Skip" } });
            Assert.Contains("Unable to move to next item", w.Text); // the last item of the file
        }

        [Fact]
        public void FindDocumentListsTheItemOfTheAmount()
        {
            const string page = "AMP/AMP_X9FindDocument.aspx";
            var w = Admin();
            w.Open(page);
            Assert.DoesNotContain("btnFindStatus", w.Html); // the status search row, shown only in routing mode
            w.PostBack(page, null, new Dictionary<string, string>
            {
                { w.Name("txtFindAmountLow"), "42.20" }, { w.Name("txtFindAmountHigh"), "42.20" }, { w.Name("btnFindAmount"), "Find" }
            });
            Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            // Only the 42.20 item matches the search; 31.17 must be absent.
            Assert.Contains("42.20", w.Text);
            Assert.DoesNotContain("31.17", w.Text);
            Assert.DoesNotContain("txtFindAmountLow", w.Html); // the matches without the search
        }

        [Fact]
        public void RecalcRecountsTheSummariesOfToday()
        {
            // Recalculates file 9501 first so its summary starts at the seeded amounts.
            WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9501");
            // Raises 9502 by 10.00, so the recalculated total must be 31.17 + 52.20 = 83.37.
            WebSite.Exec("UPDATE _X937_25_Item SET ItemAmt = 52.20 WHERE ItemID = 9502");
            WebSite.Exec("UPDATE _X937_01_File SET RecdDtTm = @p0 WHERE FileID = 9501", DateTime.Now); // the newest, recounted first
            var w = Admin();
            w.Open("TalteVia/Recalc.aspx");
            w.PostBack("TalteVia/Recalc.aspx", null, new Dictionary<string, string> { { w.Name("btnConfirm"), "Confirm" } });
            Assert.DoesNotContain("Unable to recalculate summaries", w.Text);
            Assert.Contains("Recalculate summaries requested", w.Text);
            // GroupBy = 1 selects the one summary row whose total is checked.
            Assert.Equal(83.37m, Convert.ToDecimal(WebSite.Scalar("SELECT TotalItemAmount FROM _ItemSummary WHERE FileID = 9501 AND GroupBy = 1")));
            // Restores 42.20 and recalculates again, so other tests reading file 9501's summary
            // see the seeded totals.
            WebSite.Exec("UPDATE _X937_25_Item SET ItemAmt = 42.20 WHERE ItemID = 9502");
            WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9501");
        }
    }
}

namespace X9Web.Tests
{
    /// <summary>The business-queue item page in routing mode (return items 9201-9202 of ReturnsSite).</summary>
    public class BusinessQueueItemTests : IClassFixture<ReturnsSite>
    {
        /// <summary>
        /// CLID 9201 and category 2 are fixed; only the return item and sub-queue vary.
        /// </summary>
        private static WebSite OpenItem(long returnItemId, int subQueueId)
        {
            var page = $"AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId={returnItemId}&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId={subQueueId}";
            var w = ReturnsSite.Admin();
            w.Open(page);
            // Expands the information notes panel, whose contents are not in the page until it is
            // shown.
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemInformationNotes$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
            return w;
        }

        [Fact]
        public void ItemWithANoteOpensWithItsNote()
        {
            // Each run adds one more note row for 9202; the test only needs at least one with this
            // text.
            WebSite.Exec("INSERT INTO _ItemNote (ReturnItemID, UserID, Note) VALUES (9202, 1, 'Left a message for the maker')");
            var w = OpenItem(9202, 11);
            Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            Assert.Contains("Left a message for the maker", w.Text);
        }

        [Fact]
        public void ItemRoutingLeftUnmatchedOpens()
        {
            var w = OpenItem(9201, 11);
            Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            Assert.DoesNotContain("Error loading content", w.Text);
            Assert.Contains("Assign - Research", w.Text); // the unit's actions, shown once the item is displayed
        }
    }
}
