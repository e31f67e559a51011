/*
 * Seeds files 9751 and 9752. Each gets a file control row, cash letter and bundle keyed by its own
 * id. Both forward items sit in bundle 9751, with image offsets into a file at '/nonexistent'.
 * Return item 9751 sits in bundle 9752, and summaries are recalculated per file. PageCommandsTests
 * drives the home page's row commands and checks the rows they queue. It also drills through the
 * browse page to an item or return item and calls the ItemUpdate web service with JSON bodies.
 * BusinessQueuePageTests works on ReturnsSite return items 9201-9202; most of its tests restore
 * the statuses they change in finally.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// X9 Returns mode: the home page's file-row commands, an item detail whose images can't be read, a return item
    /// opened from its file's bundle, and the ItemUpdate web service. File 9751 holds forward items 9751-9752 (their
    /// images in a file that is missing), return file 9752 return item 9751; both loaded by the test.
    /// </summary>
    public class PageCommandsTests
    {

        static PageCommandsTests()
        {
            MelsaRia.X9SQL.X9TaskQueue.EnableServiceBroker(WebSite.Conn); // as the service does at its start
            // Deletes both file rows so a rerun can insert the same fixed ids.
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID IN (9751, 9752)");
            foreach (var f in new[] { 9751, 9752 })
            {
                // The FileURL '/nonexistent' gives the image reader no readable file, which the
                // image-error test expects to see on screen.
                WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef, FileURL) VALUES (@p0, @p1, @p2, 1, 0, 1, @p0, '/nonexistent')", f, "web" + f + ".icl", DateTime.Now.AddMinutes(-5));
                // 35.02 is 2 × 17.51, the two forward items, and the count of two matches them.
                WebSite.Exec("INSERT INTO _x937_99_FileControl (FileID, CashLetterCount, TotalItemCount, FileTotalAmt) VALUES (@p0, 1, 2, 35.02)", f);
                WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (@p0, @p0, @p1, @p2)", f, DateTime.Today, "CL" + f);
                WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (@p0, @p0, @p1, @p2)", f, DateTime.Today, "B" + f);
            }
            // Both forward items go into bundle 9751, so file 9752 holds only the return item. The
            // image index and length pairs (100/100, 200/100) point into the missing file.
            foreach (var i in new[] { 9751, 9752 })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, ItemCategoryID, RecordedDateTime, " +
                             "FrontImageDataIndex, FrontImageDataLength, RearImageDataIndex, RearImageDataLength) VALUES (@p0, 9751, '12345678', '0', '555123/', 17.51, @p0, '555123', @p0, 0, 1, @p1, 100, 100, 200, 100)", i, DateTime.Now);
            // The return item lies in bundle 9752, the return file, and is opened from there in
            // returns mode.
            WebSite.Exec("INSERT INTO _X937_31_ReturnItem (ReturnItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, ItemCategoryID, ReturnReason, ReturnRef, RecordedDateTime) " +
                         "VALUES (9751, 9752, '12345678', '0', '555123/', 97.52, '8751', '555123', '8751', 11, 2, 'A', 9751, @p0)", DateTime.Now);
            // Summaries are recalculated after every row is in place, so the home page lists both
            // files with their totals.
            foreach (var f in new[] { 9751, 9752 })
                WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = @p0", f);
        }

        private static WebSite Admin() { return new WebSite("X9DOMAIN\\admin", "admin"); }

        /// <summary>Posts a command link of the loaded file's row on the home page.</summary>
        private static WebSite HomeFileCommand(string command)
        {
            const string page = "AMP/X9BrowseDocument.aspx?M=Home";
            var w = Admin();
            w.Open(page);
            // Appends the command name to the file link's postback target. The test relies on the
            // row's command links sharing that prefix, for example ExportICL for the web9751.icl
            // row.
            w.PostBack(page, w.LinkTarget("hylFile", "web9751.icl") + command);
            return w;
        }

        [Fact]
        public void HomePageExportIclQueuesTheFileAndKeepsTheList()
        {
            // Removes export messages for file 9751 from earlier runs, so the count checked below
            // is exactly the one this command queues.
            WebSite.Exec("DELETE FROM _TaskQueue_Export WHERE MessageXML LIKE @p0", "%FileID=\"9751\"%");
            var w = HomeFileCommand("ExportICL");
            Assert.Contains("Started Export ICL process.", w.Text);
            Assert.Contains("web9751.icl", w.Text);
            // The LIKE pattern requires GenerateICLFile to appear before FileID="9751" in the
            // message XML.
            Assert.Equal(1L, Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _TaskQueue_Export WHERE MessageXML LIKE @p0", "%GenerateICLFile%FileID=\"9751\"%")));
        }

        [Fact]
        public void HomePagePrintFileQueuesTheFilesLetters()
        {
            // Clears earlier letter messages of the file so exactly one can be counted afterwards.
            WebSite.Exec("DELETE FROM _TaskQueue_Letter WHERE MessageXML LIKE @p0", "%FileID=\"9751\"%");
            var w = HomeFileCommand("Print");
            Assert.Contains("Queued print notification letters for the file.", w.Text);
            // The pattern requires FileID="9751" followed later by PrintLetters="True" in the
            // message.
            Assert.Equal(1L, Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _TaskQueue_Letter WHERE MessageXML LIKE @p0", "%FileID=\"9751\"%PrintLetters=\"True\"%")));
        }

        /// <summary>The browse page down to the bundle's items (returns mode lists the return files).</summary>
        private static WebSite OpenBundle(string page, int file)
        {
            var w = Admin();
            w.Open(page);
            var range = w.Name("ddlRange");
            // The files were stamped five minutes earlier, inside the Month To Date range this
            // selects.
            w.PostBack(page, range, new Dictionary<string, string> { { range, "Month To Date" } });
            w.PostBack(page, w.LinkTarget("hylFile", "web" + file + ".icl"));
            w.PostBack(page, w.LinkTarget("hylCashLetter", "CL" + file));
            w.PostBack(page, w.LinkTarget("hylBundle", "B" + file));
            // Row 0 of the bundle's items is opened: item 9751 in file 9751, or the return item in
            // file 9752.
            w.PostBack(page, w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            return w;
        }

        [Fact]
        public void ItemDetailShowsTheImageViewsErrorOnTheScreen()
        {
            var w = OpenBundle("AMP/X9BrowseDocument.aspx", 9751);
            Assert.Contains("Item ID 9751", Regex.Replace(w.Text, "\\s+", " "));
            // The image read against the missing file fails, and its message must reach the page
            // rather than an error page.
            Assert.Contains("Unable to retrieve front image from the server.", w.Text);
        }

        [Fact]
        public void ItemDetailShowsAndKeepsTheItemsReturnMarking()
        {
            // Marks 9751 for return with a reason and routing number, so the page opens showing
            // that marking.
            WebSite.Exec("UPDATE _X937_25_Item SET ItemStatus = 1, MarkedForReturnReason = 'A', ManualReturnRoutingNum = '123456780' WHERE ItemID = 9751");
            var w = OpenBundle("AMP/X9BrowseDocument.aspx", 9751);
            Assert.Matches("btnStatus\"[^>]*value=\"Marked For Return\"", w.Html);
            // Saving without touching any field must leave the status (1) and the routing number
            // as they were.
            w.PostBack("AMP/X9BrowseDocument.aspx", "", new Dictionary<string, string> { { w.Name("btnAccept"), "Save" } });
            Assert.Equal(1, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = 9751")));
            Assert.Equal("123456780", WebSite.Scalar("SELECT ManualReturnRoutingNum FROM _X937_25_Item WHERE ItemID = 9751"));
        }

        [Fact]
        public void ReturnItemOpensFromItsBundleInReturnsMode()
        {
            // M=InReturns lists the return files, so file 9752's bundle leads to return item 9751.
            var w = OpenBundle("AMP/X9BrowseDocument.aspx?M=InReturns", 9752);
            Assert.Contains("Return Item ID 9751", Regex.Replace(w.Text, "\\s+", " "));
            Assert.DoesNotContain("Returned item not found.", w.Text);
        }

        [Fact]
        public void ItemUpdateMarksAnItemForReturn()
        {
            var w = Admin();
            // Posts a JSON body to the asmx method; the response body carrying true is taken as
            // success.
            w.Open("ItemUpdate.asmx/UpdateItemStatus", null, "application/json; charset=utf-8", "{\"itemID\":9752,\"status\":\"Marked For Return\"}");
            Assert.Contains("true", w.Html);
            Assert.Equal(1, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = 9752")));
            // unmarked again: marked without a reason, it holds up ReturnFileTests' Generate Return ICL when that runs later
            WebSite.Exec("UPDATE _X937_25_Item SET ItemStatus = 0 WHERE ItemID = 9752");
        }

        [Fact]
        public void ItemUpdateVendorUpdatesTheReturnItem()
        {
            var w = Admin();
            // After the vendor is set, the return item's status must read 3.
            w.Open("ItemUpdate.asmx/UpdateVendor", null, "application/json; charset=utf-8", "{\"returnItemID\":9751,\"vendor\":\"V1\"}");
            Assert.Contains("true", w.Html);
            Assert.Equal(3, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_31_ReturnItem WHERE ReturnItemID = 9751")));
        }
    }

    /// <summary>
    /// Return-deposits routing mode (return items 9201-9202 of ReturnsSite): the business queue's grid and the work on
    /// one item (actions, returns research, posting notes, the item's log, Back).
    /// </summary>
    public class BusinessQueuePageTests : IClassFixture<ReturnsSite>
    {
        /// <summary>
        /// The business queue of cash letter 9201 for item category 2.
        /// </summary>
        private const string Queue = "AMP/X9BusinessQueue.aspx?BrowseLevel=BrowseBundles&CLID=9201&CashLetterName=CL9201&ItemCategoryId=2";
        /// <summary>
        /// The item page of 9202. Its ReturnUrl decodes to ~/AMP/X9ReturnDeposits.aspx, which Back
        /// is expected to reach.
        /// </summary>
        private const string Item = "AMP/X9BusinessQueueItem.aspx?itemId=-1&returnItemId=9202&creditItemId=-1&CLID=9201&itemCategoryId=2&subQueueId=11&ReturnUrl=%7e%2fAMP%2fX9ReturnDeposits.aspx";

        [Fact]
        public void QueueWithFewerRowsThanItsCountOpensAndReleasesTheReturnItem()
        {
            // 9201 leaves the sub-queue without a recalculation: the sub-queue still counts two items
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 12, ItemCategoryID = 6 WHERE ReturnItemID = 9201");
            var w = ReturnsSite.Admin();
            w.Open(Queue);
            Assert.Equal(System.Net.HttpStatusCode.OK, w.Status);
            // 60.25 is 9202's amount. The grid shows it even though the summary still counts 9201
            // as well.
            Assert.Contains("60.25", w.Text);
            w.PostBack(Queue, w.PostBackTarget("grdBusinessQueue", "Select$0"), null, "Select$0");
            // Selecting row 0 redirects to 9202's item page, the only row left.
            Assert.Contains("returnItemId=9202&", w.Location);

            // A second session opens the item, which leaves an _InUse row naming admin. The first
            // session then sees that row and releases it.
            ReturnsSite.Admin().Open(w.Location); // the item page reserves the item
            w.Open(Queue);
            Assert.Contains("admin", Regex.Match(w.Text, "9202.*").Value);
            w.PostBack(Queue, w.PostBackTarget("grdBusinessQueue", "Release$0"), null, "Release$0");
            // Release must leave no _InUse row for 9202.
            Assert.Equal(0L, Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _InUse WHERE ReturnItemID = 9202")));
        }

        [Theory]
        [InlineData(9202, 2, 11, ">Research</option>", false)] // Unmatched: the unit's Close
        [InlineData(9201, 6, 12, ">Close - Closed</option>", true)] // Research, the review sub-queue: the code's own Close
        [InlineData(9201, 2, 12, ">Close - Closed</option>", false)] // Unmatched unit, Research sub-queue: no Research
        [InlineData(9201, 6, 13, ">Assign - ", true)] // Research unit, Hold sub-queue: no Hold
        [InlineData(9201, 6, 18, ">Hold</option>", false)] // Research unit, Deposited by the redeposit file job: no Redeposit
        public void ItemOffersCloseOnce(long returnItemId, int itemCategoryId, int subQueueId, string other, bool redeposit)
        {
            // The ItemStatus column is set to the sub-queue id, so the item sits in the sub-queue
            // it is opened from.
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = @p0, ItemCategoryID = @p1 WHERE ReturnItemID = @p2", subQueueId, itemCategoryId, returnItemId);
            var w = ReturnsSite.Admin();
            w.Open($"AMP/X9BusinessQueueItem.aspx?itemId=-1&returnItemId={returnItemId}&creditItemId=-1&CLID=9201&itemCategoryId={itemCategoryId}&subQueueId={subQueueId}");
            // Takes the options of the ddlActions list only, so text elsewhere on the page can't
            // satisfy the checks.
            var actions = Regex.Match(w.Html, "<select[^>]*ddlActions[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups[1].Value;
            // Close must appear exactly once, whether it comes from the unit or from the code.
            Assert.Single(Regex.Matches(actions, ">Close</option>"));
            Assert.Contains(other, actions);
            Assert.DoesNotMatch(">(Reassign|Return)</option>", actions); // no target queue, no MarkedForReturn sub-queue: they can't run
            // The enum name of the sub-queue id must not be offered, because the item is already
            // there.
            Assert.DoesNotContain($">{(MelsaRia.X9SQL.EItemStatus)subQueueId}</option>", actions); // the item is already there
            // Redeposit is offered only where the case's flag says so.
            Assert.Equal(redeposit, actions.Contains(">Redeposit</option>"));
        }

        [Fact]
        public void PlainCloseClosesTheItemWithItsUnitsCloseStatus()
        {
            // Puts 9202 back at status 11, category 2 with no accounts, so Close starts from the
            // Unmatched unit.
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 11, ItemCategoryID = 2 WHERE ReturnItemID = 9202; DELETE FROM _ItemAccount WHERE ReturnItemID = 9202");
            try
            {
                ItemAccountsTests.WithSoaStandIn(() =>
                {
                    var w = ReturnsSite.Admin();
                    w.Open(Item);
                    w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("ddlActions"), "Close" }, { w.Name("btnSubmitAction"), "Submit" } });
                });
                // After Close, the status must read 10.
                Assert.Equal(10, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_31_ReturnItem WHERE ReturnItemID = 9202")));
                // The close status is recorded in _ItemEx.
                Assert.Equal((int)MelsaRia.X9SQL.ECloseStatus.Close, Convert.ToInt32(WebSite.Scalar("SELECT CloseStatus FROM _ItemEx WHERE ReturnItemID = 9202")));
            }
            finally
            {
                // Resets status and close status so later tests open 9202 in the Unmatched
                // sub-queue again.
                WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 11 WHERE ReturnItemID = 9202; UPDATE _ItemEx SET CloseStatus = 0 WHERE ReturnItemID = 9202");
            }
        }

        [Fact]
        public void RedepositedItemIsListedInTheRedepositQueueAndCloses()
        {
            const string research = "AMP/X9BusinessQueueItem.aspx?itemId=-1&returnItemId=9201&creditItemId=-1&CLID=9201&itemCategoryId=6&subQueueId=12";
            const string queue = "AMP/X9BusinessQueue.aspx?BrowseLevel=BrowseBundles&CLID=9201&CashLetterName=CL9201&ItemCategoryId=5";
            // Moves 9201 into Research (status 12, category 6) with no accounts, then adds one
            // account with a 240.50 debit.
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 12, ItemCategoryID = 6 WHERE ReturnItemID = 9201; DELETE FROM _ItemAccount WHERE ReturnItemID = 9201");
            WebSite.Exec("INSERT INTO _ItemAccount (ReturnItemID, AccountNum, AccountType, FullName, DebitAmount) VALUES (9201, '1234567890', 'DDA', 'JANE Q MEMBER', 240.50)");
            try
            {
                ItemAccountsTests.WithSoaStandIn(() =>
                {
                    var w = ReturnsSite.Admin();
                    w.Open(research); // the Research unit offers Redeposit
                    w.PostBack(research, null, new Dictionary<string, string> { { w.Name("ddlActions"), "Redeposit" }, { w.Name("btnSubmitAction"), "Submit" } });
                    Assert.Equal((int)MelsaRia.X9SQL.EItemStatus.Redeposits, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_31_ReturnItem WHERE ReturnItemID = 9201")));
                    // Recalculates file 9201 before the redeposit queue is opened, so its counts
                    // include the moved item.
                    WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9201");
                    w.Open(queue);
                    // The 240.50 debit must appear inside the grid's table, not just elsewhere on
                    // the page.
                    Assert.Contains("240.50", Regex.Match(w.Html, "<table[^>]*grdBusinessQueue.*?</table>", RegexOptions.Singleline).Value);
                    w.PostBack(queue, w.PostBackTarget("grdBusinessQueue", "Select$0"), null, "Select$0");
                    var item = w.Location;
                    w.Open(item); // opened from the Redeposit queue, the item (still in Research) is not read-only
                    w.PostBack(item, null, new Dictionary<string, string> { { w.Name("ddlActions"), "Close" }, { w.Name("btnSubmitAction"), "Submit" } });
                });
                // After Close from the redeposit queue, the status must read 10.
                Assert.Equal(10, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_31_ReturnItem WHERE ReturnItemID = 9201")));
            }
            finally
            {
                // Returns 9201 to status 11, category 2, and removes the accounts, adjustments and
                // close status this test created.
                WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 11, ItemCategoryID = 2 WHERE ReturnItemID = 9201; DELETE FROM _ItemAccount WHERE ReturnItemID = 9201; DELETE FROM _ItemAdjustment WHERE ReturnItemID = 9201; UPDATE _ItemEx SET CloseStatus = 0 WHERE ReturnItemID = 9201");
            }
        }

        /// <summary>
        /// The item page opens a return in the Deposited status that the redeposit file job (X9Redeposits) leaves on it
        /// (read-only from the Unmatched sub-queue: no add-note link), and in X9 Returns mode, where the information notes'
        /// panel is made bold (editable: the link shows the note box).
        /// </summary>
        [Theory]
        [InlineData(MelsaRia.X9SQL.EItemStatus.Deposited, MelsaRia.X9SQL.ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards, false)]
        [InlineData(MelsaRia.X9SQL.EItemStatus.Unmatched, MelsaRia.X9SQL.ESystemMode.X9Returns_InForwards_OutReturns, true)]
        public void ItemOpens(MelsaRia.X9SQL.EItemStatus status, MelsaRia.X9SQL.ESystemMode mode, bool editable)
        {
            // Sets the item's status and the database's system mode for the case.
            WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = @p0 WHERE ReturnItemID = 9202", (int)status);
            WebSite.Exec("UPDATE _DBVersion SET SystemMode = @p0", (int)mode);
            try
            {
                // Reload makes the site read the changed system mode before the page opens.
                ReturnsSite.Reload();
                var w = ReturnsSite.Admin();
                w.Open(Item);
                Assert.DoesNotContain("Error displaying item", w.Text);
                w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("ucItemInformationNotes$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
                // The note box stays hidden until the add-note link is posted.
                Assert.DoesNotContain("txtInformationNote", w.Html);
                // The add-note link is present only when the item is editable in this mode.
                Assert.Equal(editable, w.Html.Contains("btnShowAddInformationNote"));
                if (editable)
                {
                    w.PostBack(Item, w.LinkTarget("btnShowAddInformationNote"));
                    Assert.Contains("txtInformationNote", w.Html);
                }
            }
            finally
            {
                // Restores status 11 and routing mode, then reloads, so the other tests find the
                // mode they expect.
                WebSite.Exec("UPDATE _X937_31_ReturnItem SET ItemStatus = 11 WHERE ReturnItemID = 9202");
                WebSite.Exec("UPDATE _DBVersion SET SystemMode = @p0", (int)MelsaRia.X9SQL.ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards);
                ReturnsSite.Reload();
            }
        }

        [Fact]
        public void SaveShowsTheServicesMessageAsSuccess()
        {
            var w = ReturnsSite.Admin();
            w.Open(Item);
            // Save posts no changes; the service's reply must be shown as a success message.
            w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("btnSave"), "Save" } });
            Assert.Contains("Success. Saved item", w.Text);
        }

        /// <summary>
        /// Opens the item page and expands the named collapsible panel, whose contents are not
        /// rendered until shown.
        /// </summary>
        private static WebSite ShowPanel(string panel)
        {
            var w = ReturnsSite.Admin();
            w.Open(Item);
            w.PostBack(Item, null, new Dictionary<string, string> { { w.Name(panel + "$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
            return w;
        }

        [Fact]
        public void ReturnsResearchSavesThePayee()
        {
            var w = ShowPanel("ucItemReturnsResearch");
            // The payee must be both stored in _ItemEx and shown again in the text box.
            w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("txtPayeeName"), "Jane Payee" }, { w.Name("btnSave"), "Save" } });
            Assert.Equal("Jane Payee", WebSite.Scalar("SELECT PayeeName FROM _ItemEx WHERE ReturnItemID = 9202"));
            Assert.Contains("value=\"Jane Payee\"", w.Html);
        }

        [Fact]
        public void PostingNoteShowsItsTextAndKeepsItWhenSaved()
        {
            // Adds an account with a posting note for 9202, which the posting notes panel then
            // lists.
            WebSite.Exec("INSERT INTO _ItemAccount (ReturnItemID, AccountNum, AccountType, FullName) VALUES (9202, '1234567890', 'DDA', 'JANE Q MEMBER')");
            WebSite.Exec("INSERT INTO _AccountNote (ItemAccountID, Note, PostingNoteStatus) SELECT ItemAccountID, 'Memo from member', 0 FROM _ItemAccount WHERE ReturnItemID = 9202");
            var w = ShowPanel("ucItemPostingNotes");
            Assert.Contains("value=\"Memo from member\"", w.Html);
            Assert.DoesNotContain("btnSavePostingNotes", w.Html); // offered after Edit
            w.PostBack(Item, w.LinkTarget("btnEditPostingNotes"));
            // Saving after Edit, with no change, must keep the note text.
            w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("btnSavePostingNotes"), "Save" } });
            Assert.Equal("Memo from member", WebSite.Scalar("SELECT Note FROM _AccountNote N JOIN _ItemAccount A ON A.ItemAccountID = N.ItemAccountID WHERE A.ReturnItemID = 9202"));
        }

        [Fact]
        public void ReturnReferenceNumberShowsTheItemsLogAndBackReturns()
        {
            var w = ShowPanel("ucItemIclInformation");
            // The reference number link of 9202 opens the item's log.
            w.PostBack(Item, w.LinkTarget("lnkReturnReferenceNumber", "9202"));
            var log = Regex.Match(w.Html, "<table[^>]*gvwDBLog.*?</table>", RegexOptions.Singleline).Value;
            Assert.Contains("Viewing Item.", log);
            Assert.DoesNotContain("Loaded settings from database", log); // the item's entries, not the whole log
            // The details panel is hidden while the log shows.
            Assert.Matches("pnlItemDetails\"[^>]*display:none", w.Html);
            w.PostBack(Item, null, new Dictionary<string, string> { { w.Name("itemDetailControl$btnBack"), "Back" } });
            // Back redirects to the ReturnUrl given in the item's address.
            Assert.EndsWith("/AMP/X9ReturnDeposits.aspx", w.Location);
            // Leaving through Back must free 9202, with no _InUse row left.
            Assert.Equal(0L, Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _InUse WHERE ReturnItemID = 9202")));
        }
    }
}
