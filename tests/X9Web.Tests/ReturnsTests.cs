/*
 * Drives the return-deposit pages as the admin against the rows and routing mode that the
 * ReturnsSite fixture sets up once for the whole class. Each test opens a fresh signed-in browser
 * and posts the page's own fields back with a few changes through WebSite.PostBack, so every step
 * depends on the control names the previous response rendered. The checks read the page text or,
 * for the note and the paper capture, the rows the site wrote.
 */
using System.Collections.Generic;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Return-deposit jobs over HTTP (return file 9201 of ReturnsSite): the home page's queue counts lead to the
    /// business queue, the returns search, and the work on one item.
    /// </summary>
    public class ReturnsTests : IClassFixture<ReturnsSite>
    {
        [Fact]
        public void BusinessQueueListsTheItemsOfItsSubQueue()
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9ReturnDeposits.aspx");
            Assert.Contains("CL9201", w.Text);
            // Posts the item-category link whose text contains "2". The site answers with a
            // redirect, and Open makes Location absolute only for plain GETs, so here it stays as
            // the server sent it; the next line opens that path.
            w.PostBack("AMP/X9ReturnDeposits.aspx", w.LinkTarget("hylItemCategory", "2"));
            Assert.Contains("/AMP/X9BusinessQueue.aspx?BrowseLevel=", w.Location);
            w.Open(w.Location);
            Assert.Matches("lblType\">Unmatched<", w.Html); // the sub-queue routing left the items in
            Assert.Contains("240.50", w.Text);
            Assert.Contains("60.25", w.Text);
        }

        /// <summary>
        /// Opens the find page fresh and posts both amount bounds. The event target is empty, so
        /// the Find button's own field picks the action. The browser is returned on the result
        /// page.
        /// </summary>
        private static WebSite FindAmount(string low, string high)
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9FindReturn.aspx");
            w.PostBack("AMP/X9FindReturn.aspx", null, new Dictionary<string, string>
            {
                { w.Name("txtFindAmountLow"), low }, { w.Name("txtFindAmountHigh"), high }, { w.Name("btnFindAmount"), "Find" }
            });
            return w;
        }

        [Fact]
        public void SearchByAmountFindsTheItem()
        {
            // Equal bounds narrow the search to one amount: 240.50 matches item 9201, and 60.25 of
            // item 9202 stays out.
            var w = FindAmount("240.50", "240.50");
            Assert.Contains("240.50", w.Text);
            Assert.DoesNotContain("60.25", w.Text);
        }

        [Fact]
        public void SearchWithoutAValueGivesTheValidationMessage()
        {
            // A blank low bound and an empty high bound both count as missing, so the page refuses
            // to search.
            var w = FindAmount(" ", "");
            Assert.Contains("At least one search field is required", w.Text);
        }
    

        [Fact]
        public void InformationNoteAddedToAnItemIsStored()
        {
            const string page = "AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9202&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=11";
            var w = ReturnsSite.Admin();
            w.Open(page);
            // The notes panel is expanded, then the add-note link is posted, before the note
            // itself. Each step renders the controls that the next one looks up by name.
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemInformationNotes$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
            w.PostBack(page, w.LinkTarget("btnShowAddInformationNote"));
            w.PostBack(page, null, new Dictionary<string, string>
            {
                { w.Name("txtInformationNote"), "Called the payee" }, { w.Name("btnAddInformationNote"), "Add" }
            });
            Assert.Equal(1L, System.Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _ItemNote WHERE ReturnItemID = 9202 AND Note = @p0", "Called the payee")));
        }
    

        /// <summary>A one-page PDF (a 6 x 3 inch page with a black frame), as a scanner would leave one.</summary>
        internal static byte[] Pdf()
        {
            var objs = new[] { "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 432 216] /Contents 4 0 R >>", "<< /Length 26 >>\nstream\n8 w 20 20 392 176 re S\nendstream" };
            var sb = new System.Text.StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            // Each offset is taken before its object is written, and ASCII gives one byte per
            // char, so the offset is the object's byte position. For example, object 1 starts at
            // 9, the length of "%PDF-1.4\n".
            for (var i = 0; i < objs.Length; i++) { offsets.Add(sb.Length); sb.Append(i + 1).Append(" 0 obj\n").Append(objs[i]).Append("\nendobj\n"); }
            var xref = sb.Length;
            // The cross-reference section covers objects 0 to 4: the free entry 0, then one
            // ten-digit in-use entry per object, such as 0000000009 00000 n.
            sb.Append("xref\n0 5\n0000000000 65535 f \n");
            foreach (var o in offsets) sb.Append(o.ToString("D10")).Append(" 00000 n \n");
            sb.Append("trailer\n<< /Size 5 /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return System.Text.Encoding.ASCII.GetBytes(sb.ToString());
        }

        [Fact]
        public void PaperCaptureFromAPdfAddsAPaperItem()
        {
            const string page = "AMP/DALSANOCapture.aspx";
            var shared = System.IO.Path.Combine(WebSite.SiteFolder, WebSite.AppSetting("PaperCaptureSharedFolder"));
            // The PDF goes into the capture shared folder that web.config names, which is where
            // the page lists the files to pick from.
            System.IO.File.WriteAllBytes(System.IO.Path.Combine(shared, "web9401.pdf"), Pdf());
            var w = ReturnsSite.Admin();
            w.Open(page);
            w.PostBack(page, w.LinkTarget("lnkSelectFile", "web9401.pdf"));
            // The return reference number shown once the file is picked is the key of the row
            // checked at the end.
            var rrn = System.Text.RegularExpressions.Regex.Match(w.Text, @"Return reference number: (\d+)").Groups[1].Value;
            Assert.NotEqual("", rrn);
            foreach (var side in new[] { "btnSetFrontImage", "btnSetRearImage" })
                w.PostBack(page, null, new Dictionary<string, string> { { w.Name("hdnSelectedRegion"), "{\"X\":40,\"Y\":40,\"Width\":1500,\"Height\":600}" }, { w.Name(side), "Set" } });
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("btnSelectImagesNext"), "Next" } });
            w.PostBack(page, null, new Dictionary<string, string>
            {
                { w.Name("txtRoutingNum"), "123456780" }, { w.Name("txtOnUs"), "555777/" }, { w.Name("txtItemAmountNoDecimal"), "42.10" },
                { w.Name("ddlReturnReason"), "A" }, { w.Name("ddlActions"), "Match" }, { w.Name("btnSubmit"), "Submit" }
            });
            Assert.Equal(42.10m, System.Convert.ToDecimal(WebSite.Scalar("SELECT ItemAmt FROM _X937_31_ReturnItem WHERE ReturnRef = @p0", long.Parse(rrn))));
            Assert.Contains("Item added to the system", w.Text); // the service's answer (nothing to match it with here)
        }

        [Fact]
        public void PaperCaptureRefusesARegionPastThePageBorder()
        {
            const string page = "AMP/DALSANOCapture.aspx";
            var shared = System.IO.Path.Combine(WebSite.SiteFolder, WebSite.AppSetting("PaperCaptureSharedFolder"));
            // A file name of its own keeps the link lookup by text from picking the other capture
            // test's PDF.
            System.IO.File.WriteAllBytes(System.IO.Path.Combine(shared, "web9403.pdf"), Pdf());
            var w = ReturnsSite.Admin();
            w.Open(page);
            w.PostBack(page, w.LinkTarget("lnkSelectFile", "web9403.pdf"));
            // starts inside the page, ends past its right edge
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("hdnSelectedRegion"), "{\"X\":400,\"Y\":40,\"Width\":1500,\"Height\":600}" }, { w.Name("btnSetFrontImage"), "Set" } });
            Assert.Contains("Error extracting the front check image.", w.Text);
        }
    }
}
