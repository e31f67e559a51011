using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Generate Return ICL (X9 Returns mode) with an item that needs attention: forward items 9641 (marked for return
    /// to 123456780) and 9642 (marked with a reason but no return routing number) of file 9641.
    /// </summary>
    public class GenReturnTests
    {
        private const string Page = "AMP/X9GenReturnICL.aspx";

        static GenReturnTests()
        {
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9641");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9641, 'web9641.icl', @p0, 1, 0, 1, 9641)", DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9641, 9641, @p0, 'CL9641')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9641, 9641, @p0, 'B9641')", DateTime.Today);
            foreach (var i in new[] { 9641, 9642 })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, MarkedForReturnReason, ManualReturnRoutingNum, ItemCategoryID, RecordedDateTime) " +
                             "VALUES (@p0, 9641, '12345678', '0', '555123/', @p1, @p0, '555123', @p0, 1, 'A', @p2, 1, @p3)", i, i / 100m, i == 9641 ? "123456780" : (object)DBNull.Value, DateTime.Now);
        }

        [Fact]
        public void ItemWithNoRoutingNumberIsListedAndOpens()
        {
            try
            {
                var w = new WebSite("X9DOMAIN\\admin", "admin");
                w.Open(Page);
                w.PostBack(Page, null, new Dictionary<string, string> { { w.Name("btnTest"), "Test" } });
                Assert.Contains("items requiring attention before a return file can be generated", w.Text);
                var row = Regex.Match(w.Html, "Select\\$(\\d+)&#39;\\)\">View</a>(?:(?!</tr>).)*\\$96\\.42", RegexOptions.Singleline);
                Assert.True(row.Success, "96.42 is not listed");
                Assert.DoesNotContain("$96.41", w.Text);
                var select = "Select$" + row.Groups[1].Value;
                w.PostBack(Page, w.PostBackTarget("grdMatches", select), null, select);
                Assert.Contains("Item ID 9642", Regex.Replace(w.Text, "\\s+", " "));
                Assert.DoesNotContain("grdMatches", w.Html); // the list's panel is hidden while the item shows
            }
            finally
            {
                WebSite.Exec("UPDATE _X937_25_Item SET ItemStatus = 0 WHERE ItemID = 9642"); // left marked with no routing number, it would hold up ReturnFileTests' return ICL
            }
        }
    }
}
