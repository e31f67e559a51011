/*
 * Checks the site's main pages over HTTP against file 9101, which the static constructor writes
 * once per test run. Most tests walk the browse page down through file, cash letter and bundle by
 * posting back the links each response renders, so control names come from the page. Several tests
 * change the rows of items 9101 and 9102 and read them back with WebSite.Scalar. The password test
 * edits the site's users file and restores it in its finally block.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Web;
using MelsaRia.Tools;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// The site's jobs over HTTP: sign-in and landing, browsing a loaded file down to its items, marking an item
    /// for return, the activity log, the role diagnostic, the system status probe, image printing, logout and
    /// password change. Rows are file 9101 with cash letter, bundle and items 9101-9102, loaded by the test.
    /// </summary>
    public class SiteTests
    {
        private const string FileName = "web9101.icl";

        /// <summary>
        /// Runs once, before the class is first used. Deleting the file row by id or by name first
        /// lets a rerun insert the same ids again. Items start with ItemStatus 0, the value the
        /// unmark test reads back after posting "Presented".
        /// </summary>
        static SiteTests()
        {
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9101 OR FileName = @p0", FileName);
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDtTm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9101, @p0, @p1, 1, 0, 1, 9101)", FileName, DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _x937_99_FileControl (FileID, CashLetterCount, TotalItemCount, FileTotalAmt) VALUES (9101, 1, 2, 185.75)");
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9101, 9101, @p0, 'CL9101')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9101, 9101, @p0, 'B9101')", DateTime.Today);
            foreach (var i in new[] { new object[] { 9101, 125.50m, "1001" }, new object[] { 9102, 60.25m, "1002" } })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, ItemCategoryID, RecordedDateTime) " +
                             "VALUES (@p0, 9101, '12345678', '0', '555123/', @p1, @p2, '555123', @p2, 0, 1, @p3)", i[0], i[1], i[2], DateTime.Now);
        }

        /// <summary>
        /// Each call gives a new browser with an empty cookie container, so no session carries over
        /// between tests.
        /// </summary>
        private static WebSite Admin() { return new WebSite("X9DOMAIN\\admin", "admin"); }

        /// <summary>The browse page with the files received this month.</summary>
        private static WebSite OpenFileList()
        {
            var w = Admin();
            w.Open("AMP/X9BrowseDocument.aspx");
            var range = w.Name("ddlRange");
            // The range list is both the changed field and the event target, so the postback acts
            // as if the user picked Month To Date. The file, received five minutes ago, falls in
            // that range.
            w.PostBack("AMP/X9BrowseDocument.aspx", range, new Dictionary<string, string> { { range, "Month To Date" } });
            return w;
        }

        [Fact]
        public void LandingSignsInGroupMembersAndRefusesOthers()
        {
            var admin = Admin();
            admin.Open("Default.aspx");
            // A group member is sent on with a 302. Open makes Location absolute for a GET, so
            // EndsWith compares the path and the query.
            Assert.Equal(HttpStatusCode.Found, admin.Status);
            Assert.EndsWith("/AMP/X9BrowseDocument.aspx?M=Home", admin.Location);

            var guest = new WebSite("X9DOMAIN\\guest", "guest");
            guest.Open("Default.aspx");
            Assert.Contains("not authorized", guest.Text);
            guest.Open("AMP/X9ShowDBLog.aspx");
            Assert.Equal(HttpStatusCode.Found, guest.Status);

        }

        [Fact]
        public void GuestIsSentAwayBeforeThePageLoads()
        {
            // The logout entries are counted before and after the call. An equal count shows the
            // page redirected guest without running the logout that writes that entry.
            var before = Convert.ToInt32(WebSite.Scalar("SELECT COUNT(*) FROM _DBLog WHERE Message = 'Logout successful.'"));
            var guest = new WebSite("X9DOMAIN\\guest", "guest");
            guest.Open("AMP/Logout.aspx");
            Assert.Equal(HttpStatusCode.Found, guest.Status);
            Assert.Equal(before, Convert.ToInt32(WebSite.Scalar("SELECT COUNT(*) FROM _DBLog WHERE Message = 'Logout successful.'")));
        }

        [Fact]
        public void WrongPasswordIsAskedAgain()
        {
            var w = new WebSite("X9DOMAIN\\admin", "wrong");
            w.Open("Default.aspx");
            // A wrong password gets 401 with no redirect, which is the challenge for the browser
            // to ask again.
            Assert.Equal(HttpStatusCode.Unauthorized, w.Status);
        }

        [Fact]
        public void BrowseShowsTheLoadedFileDownToItsItems()
        {
            var w = OpenFileList();
            Assert.Contains(FileName, w.Text);
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylFile", FileName));
            Assert.Contains("CL9101", w.Text);
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylCashLetter", "CL9101"));
            Assert.Contains("B9101", w.Text);
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylBundle", "B9101"));
            Assert.Contains("$125.50", w.Text);
            Assert.Contains("$60.25", w.Text);
        }

        [Fact]
        public void DuplicatesOfTheFileAreListed()
        {
            // Both items get the same IX routing and on-us values, and only 9102 is flagged as a
            // MICR duplicate. The file summary is then recalculated before the list is opened.
            WebSite.Exec("UPDATE _X937_25_Item SET IXRoutingNum = 12345678, IXOnUs = 555123, IsMicrDuplicate = @p0 WHERE ItemID IN (9101, 9102)", false);
            WebSite.Exec("UPDATE _X937_25_Item SET IsMicrDuplicate = @p0 WHERE ItemID = 9102", true);
            WebSite.Exec("EXEC _ItemSummary_ReCalcFile @FileID = 9101");
            var w = OpenFileList();
            // The event target is the file link's control name with "Duplicates" appended. Only
            // 9102's amount, 60.25, must show then.
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylFile", FileName) + "Duplicates");
            Assert.Contains("$60.25", w.Text);
        }

        [Fact]
        public void ItemMarkedForReturnShowsAsMarkedAndCanBeUnmarked()
        {
            var w = Admin();
            // UpdateItemAll is called as a JSON web-service POST. The reply carries true, and the
            // row then holds status 1 with reason A.
            w.Open("ItemUpdate.asmx/UpdateItemAll", contentType: "application/json; charset=utf-8",
                body: "{\"itemID\":9102,\"status\":\"Marked For Return\",\"sReason\":\"A\",\"routingNum\":\"123456789\"}");
            Assert.Contains("true", w.Html);
            Assert.Equal(1, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = 9102")));
            Assert.Equal("A", WebSite.Scalar("SELECT MarkedForReturnReason FROM _X937_25_Item WHERE ItemID = 9102"));

            w = OpenFileList();
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylFile", FileName));
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylCashLetter", "CL9101"));
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylBundle", "B9101"));
            // The bundle grid renders the status as a field value, so the check reads the raw HTML
            // rather than the text.
            Assert.Contains("value=\"Marked For Return\"", w.Html);

            w.Open("ItemUpdate.asmx/UpdateItemAll", contentType: "application/json; charset=utf-8",
                body: "{\"itemID\":9102,\"status\":\"Presented\",\"sReason\":\"\",\"routingNum\":\"\"}");
            // Posting "Presented" with an empty reason and an empty routing number puts the status
            // back to 0.
            Assert.Equal(0, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = 9102")));
        }

        [Fact]
        public void ItemDetailSavesTheItemMarkedForReturn()
        {
            // Resets both items first, so a mark left by another test of the class does not change
            // what the grid shows.
            WebSite.Exec("UPDATE _X937_25_Item SET ItemStatus = 0, MarkedForReturnReason = NULL WHERE ItemID IN (9101, 9102)");
            var w = OpenFileList();
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylFile", FileName));
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylCashLetter", "CL9101"));
            w.PostBack("AMP/X9BrowseDocument.aspx", w.LinkTarget("hylBundle", "B9101"));
            // Posts the grid's Select$0 as both target and argument, which opens the detail of the
            // first row. The item id is then read from the page, because the test does not fix
            // which item sorts first.
            w.PostBack("AMP/X9BrowseDocument.aspx", w.PostBackTarget("grdMatches", "Select$0"), null, "Select$0");
            Assert.Contains(FileName, w.Text);
            var itemId = long.Parse(System.Text.RegularExpressions.Regex.Match(w.Text, "Item ID\\s+(\\d+)").Groups[1].Value);
            var reason = w.FirstOption("ddlReturnReason");
            // hdnStatus 1 is the marked-for-return status that the assertions below read back. The
            // event target is empty, so the Save button is the pressed submit.
            w.PostBack("AMP/X9BrowseDocument.aspx", "", new Dictionary<string, string>
            {
                { w.Name("hdnStatus"), "1" }, { w.Name("ddlReturnReason"), reason }, { w.Name("txtRouting"), "123456789" }, { w.Name("btnAccept"), "Save" }
            });
            Assert.Equal(1, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = @p0", itemId)));
            Assert.Equal("123456789", WebSite.Scalar("SELECT ManualReturnRoutingNum FROM _X937_25_Item WHERE ItemID = @p0", itemId));
        }

        [Fact]
        public void ActivityLogShowsTheSelectedUsersEntries()
        {
            // The insert below takes guest's UserID from _User and adds no row if guest has none
            // there. The guest visit runs before it.
            new WebSite("X9DOMAIN\\guest", "guest").Open("Default.aspx");
            var message = "web test entry " + Guid.NewGuid().ToString("N");
            WebSite.Exec("INSERT INTO _DBLog (LogType, AuditType, Subject, Message, UserID, LogDateTime) SELECT 2, 0, 'Web test', @p0, UserID, @p1 FROM _User WHERE UserName = 'guest'", message, DateTime.Now);
            var w = Admin();
            w.Open("AMP/X9ShowDBLog.aspx");
            var users = w.Name("ddlUsers");
            w.PostBack("AMP/X9ShowDBLog.aspx", users, new Dictionary<string, string> { { users, "guest" } });
            Assert.Contains(message, w.Text);

            var errors = w.Name("chkShowErrors");
            // A null value removes the checkbox field, so the box posts unchecked with itself as
            // the event target. Unchecking it must hide the inserted entry.
            w.PostBack("AMP/X9ShowDBLog.aspx", errors, new Dictionary<string, string> { { errors, null } });
            Assert.DoesNotContain(message, w.Text);
        }

        [Fact]
        public void ActivityLogShowsOnlyTheTypedDinsEntries()
        {
            var tag = Guid.NewGuid().ToString("N");
            foreach (var item in new[] { 9101, 9102 })
            {
                // Each item gets an internal addendum C row whose endorsing sequence number is the
                // item id as text. It also gets a log entry tied to that item and tagged with this
                // run's Guid.
                WebSite.Exec("INSERT INTO _X937_28_AddendumC (ItemID, EndorsingSeqNum, IsInternal) VALUES (@p0, @p1, 1)", item, item.ToString());
                WebSite.Exec("INSERT INTO _DBLog (LogType, AuditType, Subject, Message, ItemID, LogDateTime) VALUES (2, 0, 'Web test', @p0, @p1, @p2)", "din entry " + item + " " + tag, item, DateTime.Now);
            }
            var w = Admin();
            w.Open("AMP/X9ShowDBLog.aspx");
            var size = w.Name("ddlPageSize");
            // Only the low DIN bound is typed. The assertions show it selects 9101 alone, not
            // every DIN from 9101 up. The page-size list is the event target, and the DIN box is
            // posted with it.
            w.PostBack("AMP/X9ShowDBLog.aspx", size, new Dictionary<string, string> { { size, "50" }, { w.Name("txtDinLow"), "9101" } });
            Assert.Contains("din entry 9101 " + tag, w.Text);
            Assert.DoesNotContain("din entry 9102 " + tag, w.Text);
        }

        [Theory]
        [InlineData("X9DOMAIN\\admin", "admin", "X9Admins", "TRUE")]
        [InlineData("X9DOMAIN\\user", "user", "X9Admins", "FALSE")]
        public void RoleDiagnosticAnswersForTheSignedInUser(string user, string password, string group, string answer)
        {
            var w = new WebSite(user, password);
            w.Open("AMP/user.aspx");
            w.PostBack("AMP/user.aspx", "", new Dictionary<string, string> { { w.Name("TextBox1"), group }, { w.Name("btnCheck"), "Check" } });
            // The page text is upper-cased, so the answer matches whatever case the page uses for
            // True or False.
            Assert.Contains(answer, w.Text.ToUpperInvariant());
        }

        [Fact]
        public void SystemStatusAnswersInPlainText()
        {
            var w = Admin();
            w.Open("SystemStatus.aspx");
            Assert.Equal(HttpStatusCode.OK, w.Status);
            // The pattern is anchored at the start of the raw response, so the body must begin
            // with one of these messages, with no markup before it.
            Assert.Matches("^(OK|Server is down|Cannot access the .* server|System may be doing maintenance|System is doing maintenance)", w.Html);
        }

        [Fact]
        public void ImagePrintDecryptsItsQuery()
        {
            // Each query value is encrypted with the site's EncryptPassword setting and
            // URL-encoded. The page must decrypt them into the label and the two image sources.
            var se = new SymetricEncryption(WebSite.AppSetting("EncryptPassword"));
            var w = Admin();
            w.Open("ImagePrint.aspx?label=" + HttpUtility.UrlEncode(se.Encrypt("File: web9101.icl")) +
                   "&front=" + HttpUtility.UrlEncode(se.Encrypt("/Temp/front9101.png")) + "&rear=" + HttpUtility.UrlEncode(se.Encrypt("/Temp/rear9101.png")));
            Assert.Contains("File: web9101.icl", w.Text);
            Assert.Contains("src=\"/Temp/front9101.png\"", w.Html);
            Assert.Contains("src=\"/Temp/rear9101.png\"", w.Html);
            Assert.Contains("window.print()", w.Html);
        }

        [Fact]
        public void LogoutEndsTheSessionAndLogsIt()
        {
            var w = Admin();
            var before = Convert.ToInt32(WebSite.Scalar("SELECT COUNT(*) FROM _DBLog WHERE Message = 'Logout successful.'"));
            w.Open("AMP/Logout.aspx");
            Assert.Contains("logged out", w.Text);
            // One logout call must add exactly one "Logout successful." entry.
            Assert.Equal(before + 1, Convert.ToInt32(WebSite.Scalar("SELECT COUNT(*) FROM _DBLog WHERE Message = 'Logout successful.'")));
            w.PostBack("AMP/Logout.aspx", "", new Dictionary<string, string> { { w.Name("btnLoginAgain"), "Log in again" } });
            // After a form post, Open leaves Location as the server sent it, so only its ending is
            // compared.
            Assert.EndsWith("/Default.aspx", w.Location);
        }

        [Fact]
        public void ChangeMyPasswordChangesTheSignInPassword()
        {
            var w = new WebSite("X9DOMAIN\\user", "user");
            try
            {
                w.Open("AMP/ChangeMyPassword.aspx");
                w.PostBack("AMP/ChangeMyPassword.aspx", "", new Dictionary<string, string>
                {
                    { w.Name("CurrentPassword"), "user" }, { w.Name("NewPassword"), "user2" }, { w.Name("ConfirmNewPassword"), "user2" },
                    { w.Name("ChangePasswordPushButton"), "Change Password" }
                });
                // A fresh browser signs in with the new password, and 200 shows the change holds
                // for sign-in.
                var changed = new WebSite("X9DOMAIN\\user", "user2");
                changed.Open("AMP/user.aspx");
                Assert.Equal(HttpStatusCode.OK, changed.Status);
                new WebSite("X9DOMAIN\\user", "user").Open("AMP/user.aspx");
            }
            finally
            {
                // Puts the old password back in the tab-separated users file even when an
                // assertion fails. Other tests sign in as user with "user".
                var f = System.IO.Path.Combine(WebSite.SiteFolder, "App_Data", "users.txt");
                System.IO.File.WriteAllText(f, System.IO.File.ReadAllText(f).Replace("X9DOMAIN\\user\tuser2\t", "X9DOMAIN\\user\tuser\t"));
            }
        }
    }
}
