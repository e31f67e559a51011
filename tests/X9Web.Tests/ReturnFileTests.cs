/*
 * Drives the return pages and web service over HTTP against rows that the static constructor
 * inserts once: file, cash letter and bundle 9301, plus items 9301 and 9302 marked for return. The
 * queue test reads task queue 1 through the _TaskReceive procedure, first until it is empty, and
 * then expects the task that the generate button adds. The import test builds a multipart upload
 * by hand for each import page and reads the file back from that page's drop folder. The service
 * test updates item 9302 through JSON and SOAP calls and reads the changed columns back from the
 * table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// X9 Returns mode jobs over HTTP: generating the return ICL from marked items, importing an ICL file, and the
    /// ItemUpdate web service. Forward items 9301-9302 of file 9301 are loaded by the test.
    /// </summary>
    public class ReturnFileTests
    {
        /// <summary>
        /// The seed uses fixed IDs that the tests query directly. The file row is deleted before it
        /// is inserted again.
        /// </summary>
        static ReturnFileTests()
        {
            MelsaRia.X9SQL.X9TaskQueue.EnableServiceBroker(WebSite.Conn); // as the service does at its start
            WebSite.Exec("DELETE FROM _X937_01_File WHERE FileID = 9301");
            WebSite.Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDttm, IsIncoming, FileReleased, FileExists, FileRef) VALUES (9301, 'web9301.icl', @p0, 1, 0, 1, 9301)", DateTime.Now.AddMinutes(-5));
            WebSite.Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt, CashLetterID) VALUES (9301, 9301, @p0, 'CL9301')", DateTime.Today);
            WebSite.Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID, BusinessDt, X937BundleID) VALUES (9301, 9301, @p0, 'B9301')", DateTime.Today);
            // @p0 fills ItemID, SequenceNum and CheckNum with the same number. The starting
            // ManualReturnRoutingNum is later replaced by the SOAP call in
            // ItemUpdateServiceChangesTheStatus.
            foreach (var i in new[] { 9301, 9302 })
                WebSite.Exec("INSERT INTO _X937_25_Item (ItemID, BundleID, RoutingNum, CheckDigit, OnUs, ItemAmt, SequenceNum, AccountNum, CheckNum, ItemStatus, MarkedForReturnReason, ManualReturnRoutingNum, ItemCategoryID, RecordedDateTime) " +
                             "VALUES (@p0, 9301, '12345678', '0', '555123/', 10.00, @p0, '555123', @p0, 1, 'A', '123456780', 1, @p1)", i, DateTime.Now);
        }

        /// <summary>Takes the oldest task off a queue as the service's workers do (_TaskReceive).</summary>
        private static string TaskReceive(int queue)
        {
            using (var c = new SqlConnection(WebSite.Conn))
            using (var cmd = new SqlCommand("_TaskReceive", c) { CommandType = CommandType.StoredProcedure })
            {
                cmd.Parameters.AddWithValue("@nQueue", queue);
                cmd.Parameters.AddWithValue("@useServiceBroker", false);
                // The XML parameter is input-output and starts as an empty string, so the
                // procedure's result comes back in it.
                var msg = cmd.Parameters.Add("@MessageXML", SqlDbType.Xml);
                msg.Direction = ParameterDirection.InputOutput;
                msg.Value = "";
                c.Open();
                cmd.ExecuteNonQuery();
                // A null or non-string result becomes "", which the drain loop in
                // GenerateReturnIclQueuesATask reads as an empty queue.
                return msg.Value as string ?? "";
            }
        }

        [Fact]
        public void GenerateReturnIclQueuesATask()
        {
            // Leftover tasks are removed first, so the read after the button press returns the one
            // this test queued.
            while (TaskReceive(1) != "") { }
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            w.Open("AMP/X9GenReturnICL.aspx");
            w.PostBack("AMP/X9GenReturnICL.aspx", null, new Dictionary<string, string> { { w.Name("btnTest"), "Test" } });
            Assert.Contains("Return File generation has been initiated", w.Text);
            Assert.Contains("GenerateReturnICLFile", TaskReceive(1));
        }

        [Theory]
        [InlineData("AMP/AMP_X9ImportICL.aspx", "DropImportFolder")]
        [InlineData("AMP/X9ImportICLForRecovery.aspx", "DropImportRecoveryFolder")] // the recovery variant: its own page and folder
        public void ImportedFileLandsInTheDropFolder(string page, string folder)
        {
            // The file is deleted first, so StartsWith checks only this run's upload. File.Delete
            // does not fail when the file is absent.
            var target = Path.Combine(WebSite.SiteFolder, WebSite.AppSetting(folder), "web9301upload.x937");
            File.Delete(target);
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            w.Open(page);
            Assert.DoesNotContain("btnReturn", w.Html); // the file choice first, without the log step
            var body = new System.Text.StringBuilder();
            // Each hidden input, such as view state, is copied into the multipart body, and its
            // value is HTML-decoded from the attribute. The pattern expects type before name and
            // name before value.
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(w.Html, "<input type=\"hidden\" name=\"([^\"]*)\"[^>]*value=\"([^\"]*)\""))
                body.Append("--B\r\nContent-Disposition: form-data; name=\"" + m.Groups[1].Value + "\"\r\n\r\n" + System.Web.HttpUtility.HtmlDecode(m.Groups[2].Value) + "\r\n");
            body.Append("--B\r\nContent-Disposition: form-data; name=\"" + w.Name("fupImport") + "\"; filename=\"web9301upload.x937\"\r\nContent-Type: application/octet-stream\r\n\r\n0101T123456780\r\n");
            // The upload button's field marks which control posted, and --B-- ends the body.
            body.Append("--B\r\nContent-Disposition: form-data; name=\"" + w.Name("btnUpload") + "\"\r\n\r\nUpload\r\n--B--\r\n");
            w.Open(page, null, "multipart/form-data; boundary=B", body.ToString());
            Assert.StartsWith("0101T123456780", File.ReadAllText(target));
            Assert.Contains("btnReturn", w.Html); // then the log step, without the file choice
            Assert.DoesNotContain("fupImport", w.Html);
        }

        [Fact]
        public void ItemUpdateServiceChangesTheStatus()
        {
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            // The JSON keys must match the service's parameter names itemID and status.
            w.Open("ItemUpdate.asmx/UpdateItemStatus", null, "application/json; charset=utf-8", "{\"itemID\":9302,\"status\":\"Returned\"}");
            Assert.Contains("true", w.Html);
            // The test expects the status "Returned" to be stored as 2.
            Assert.Equal(2, Convert.ToInt32(WebSite.Scalar("SELECT ItemStatus FROM _X937_25_Item WHERE ItemID = 9302")));

            // This calls the same service as a SOAP envelope. Its body element's namespace has to
            // match the one the service declares.
            w.Open("ItemUpdate.asmx", null, "text/xml; charset=utf-8",
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                "<UpdateItemReturnRoutingNum xmlns=\"http://x9service.example/\"><itemID>9302</itemID><routingNum>987654321</routingNum></UpdateItemReturnRoutingNum></soap:Body></soap:Envelope>");
            Assert.Contains("<UpdateItemReturnRoutingNumResult>true</UpdateItemReturnRoutingNumResult>", w.Html);
            Assert.Equal("987654321", WebSite.Scalar("SELECT ManualReturnRoutingNum FROM _X937_25_Item WHERE ItemID = 9302"));
        }
    }
}
