/*
 * Seeds forward item 9651 of file 9651, with amount 65.51 and no image columns. The test opens the
 * item in Find Document by that exact amount and selects the first match. It then posts the
 * zoom-out image button fifteen times, requiring a 200 response each time and the button still on
 * the page at the end.
 */
using System;
using System.Collections.Generic;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>The item image view of Find Document: forward item 9651 of file 9651, zoomed out again and again.</summary>
    public class ItemImageZoomTests
    {
        private const string Page = "AMP/AMP_X9FindDocument.aspx";

        /// <summary>
        /// The delete comes first so a rerun can insert the same fixed ids again.
        /// </summary>
        static ItemImageZoomTests()
        {
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9651");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9651, 'web9651.icl', @p0, 1, 0, 1, 9651)", DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9651, 9651, @p0, 'CL9651')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9651, 9651, @p0, 'B9651')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, ItemStatus, ItemCategoryID, RecordedDateTime) " +
                         "VALUES (9651, 9651, '12345678', '0', '555123/', 65.51, '9651', 0, 1, @p0)", DateTime.Now);
        }

        [Fact]
        public void ZoomingOutFifteenTimesKeepsThePage()
        {
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            w.Open(Page);
            w.PostBack(Page, null, new Dictionary<string, string> { { w.Name("txtFindAmountLow"), "65.51" }, { w.Name("txtFindAmountHigh"), "65.51" }, { w.Name("btnFindAmount"), "Find" } });
            w.PostBack(Page, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            var zoomOut = w.Name("btnZoomOut");
            for (var i = 0; i < 15; i++)
            {
                // An image button posts its click as name.x and name.y coordinates, not as a plain
                // name and value, so the form carries only those two keys.
                w.PostBack(Page, null, new Dictionary<string, string> { { zoomOut + ".x", "1" }, { zoomOut + ".y", "1" } });
                Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            }
            // The page still renders its zoom control after the last zoom-out.
            Assert.Contains("btnZoomOut", w.Html);
        }
    }
}
