/*
 * Tests the reports, letters and GL adjustment file against a SQL Server database the constructor
 * fills. That setup covers return items 7001 and 7002 with their file, cash letter, bundle,
 * account, letter, adjustment and log rows, plus matching rows in the second set of tables. The
 * constructor also switches the database to routing mode with business units and reloads the
 * settings. Dispose switches it back and deletes the temporary folder. Other tests write their own
 * X9.37 files with IclFile, load them through the private LoadFileToDB, and reach private letter
 * and export methods through Call.
 */
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Reports;
using System;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using UglyToad.PdfPig;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The reports, letters and GL adjustment file on rows the test inserts (return items 7001 and 7002).</summary>
    public class ReportTests : IDisposable
    {
        /// <summary>
        /// The server port comes from SQLSTANDIN_PORT, or 1433 when the variable is not set.
        /// </summary>
        private static readonly string Conn = $"Data Source=127.0.0.1,{Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "1433"};Initial Catalog=X9ImageClearing;User ID=sa;Password=sa;Encrypt=false";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "x9reports-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// These shared export options cover yesterday to tomorrow, so every row inserted with
        /// today's timestamps falls inside them.
        /// </summary>
        private readonly ExportOptions _o;

        public ReportTests()
        {
            X9Settings.ConnectionString = Conn;
            X9Settings.LoadProgressItemInterval = 10000;
            X9Settings.LoadProgressReturnItemInterval = 100;
            X9Settings.MaxHashLength = 1000;
            // Routing mode (4) with the business units whose GL accounts the adjustment file reads, loaded as the service loads them.
            Exec("UPDATE _DBVersion SET SystemMode = 4, BusinessUnits = @p0", BusinessUnits);
            // The database update comes first so the settings loaded here include routing mode and
            // the business units.
            X9Settings.LoadSettingsFromDb();
            X9Settings.ReportHeader = "Test Bank";
            X9Settings.ReportIdForAuditReport = "DALSANO130.06";
            X9Settings.ReportTitleForAuditReport = "System Log";
            X9Settings.LetterFederallyInsuredText = "Insured ({0})";
            X9Settings.FedGeneralLedger = "999000";
            X9Settings.FedCostCenter = "100";
            Directory.CreateDirectory(_dir);
            _o = new ExportOptions
            {
                StartDate = DateTime.Today.AddDays(-1), EndDate = DateTime.Today.AddDays(1), MaxLinesPerPage = 60,
                ExportDestinationFolder = _dir, WorkFolder = _dir, CompletedFolder = _dir,
                ReportTemplatesFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportTemplates")
            };
            // Log rows and file 7001 are removed first so the fixed-ID inserts below do not
            // collide with rows left by an earlier run.
            Exec("DELETE FROM _DBLog WHERE ReturnItemID IN (7001, 7002)");
            Exec("DELETE FROM _X937_01_File WHERE FileID = @p0", 7001);
            Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDtTm) VALUES (@p0, @p1, @p2)", 7001, "r7001.icl", DateTime.Now);
            // @p0 is used twice, so the cash letter's CLID and its FileID are both 7001, chaining
            // file, cash letter and bundle under one ID.
            Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt) VALUES (@p0, @p0, @p1)", 7001, DateTime.Today);
            Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID) VALUES (@p0, @p0)", 7001);
            // Each row holds the item ID, amount, return reason and item status. The account
            // number becomes "ACCT" plus the ID and the check number "CHK" plus the ID, which are
            // strings the report tests look for.
            foreach (var r in new[] { new object[] { 7001, 125.50m, "A", 10 }, new object[] { 7002, 60.25m, "B", 16 } })
            {
                Exec("INSERT INTO _X937_31_ReturnItem (ReturnItemID, BundleID, RoutingNum, CheckDigit, ItemAmt, ReturnReason, AccountNum, CheckNum, ItemStatus, ItemCategoryID, LastUpdated, RecordedDateTime) " +
                     "VALUES (@p0, 7001, '12345678', '0', @p1, @p2, @p3, @p4, @p5, 1, @p6, @p6)", r[0], r[1], r[2], "ACCT" + r[0], "CHK" + r[0], r[3], DateTime.Now);
                Exec("INSERT INTO _ItemEx (ReturnItemID, DepositDate, CloseStatus, OverdrawnStatus, HoldStatus) VALUES (@p0, @p1, 1, 0, 0)", r[0], DateTime.Today.AddDays(-3));
                // ItemAccountID is set equal to ReturnItemID, so the letter row below can refer to
                // item 7001's account as 7001.
                Exec("INSERT INTO _ItemAccount (ItemAccountID, ReturnItemID, AccountNum, AccessNumber, AccountType, ClosingBalance, FullName, ProductCode, DueDate) VALUES (@p0, @p0, @p1, @p2, 'S', -40, 'PAT MEMBER', 'AUTO', @p3)",
                     r[0], "ACCT" + r[0], "AC" + r[0], DateTime.Today.AddDays(-5));
            }
            // The same items as the other database holds them (the tables of database/50_reports.sql).
            foreach (var t in new[] { "Item", "Record", "CoreData", "CheckMicr", "Credits" })
                Exec($"DELETE FROM {t} WHERE {(t == "Item" || t == "Credits" ? "ItemId" : "RecId")} IN (7001, 7002)");
            Exec("DELETE FROM Payor WHERE Rt = '123456780'");
            Exec("INSERT INTO Payor (Rt, BankRT, BankName) VALUES ('123456780', '123456780', 'PAYOR BANK')");
            foreach (var r in new[] { new object[] { 7001, 125.50m }, new object[] { 7002, 60.25m } })
            {
                // The check number is used both as ItemSequenceId and as OnUsField.
                Exec("INSERT INTO Item (ItemId, RecId, ItemSequenceId, PayorBankRT, ItemRT, OnUsField, Amount) VALUES (@p0, @p0, @p1, '123456780', '123456780', @p1, @p2)", r[0], "CHK" + r[0], r[1]);
                Exec("INSERT INTO Record (RecId, UserLAN, SessionSequenceId) VALUES (@p0, 'tester', '1')", r[0]);
                Exec("INSERT INTO CoreData (RecId, DepositDate, PayorBankRT, ItemReturnReasonCode) VALUES (@p0, @p1, '123456780', 'A')", r[0], DateTime.Today.AddDays(-3));
                Exec("INSERT INTO CheckMicr (RecId, AmountField, WhichX9Record) VALUES (@p0, '0000012550', '25')", r[0]);
                Exec("INSERT INTO Credits (ItemId) VALUES (@p0)", r[0]);
            }
            // This letter belongs to account 7001, whose access number AC7001 the
            // letters-generated report is expected to print.
            Exec("INSERT INTO _AccountLetter (ItemAccountID, LetterType, LetterStatus, PrepDateTime) VALUES (7001, 1, 3, @p0)", DateTime.Now);
            // The debit side has GL 100200 and cost center 300. The adjustment file test expects a
            // "01" line holding 100200 and 12550.
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, GLAccount, CostCenter, AccountName, AdjStatus, AdjType, AccessNumber, LastUpdated) VALUES (7001, @p1, 125.50, '100200', '300', 'PAT MEMBER', 1, 0, 'AC7001', @p0)", DateTime.Now, true);
            // The credit side has no GL account. The adjustment file test expects its "02" line to
            // carry the FedGeneralLedger value 999000 set above.
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7001, @p1, 125.50, 'FED SETTLEMENT', 1, 1, @p0)", DateTime.Now, false);
            Exec("INSERT INTO _DBLog (LogType, AuditType, Message, ReturnItemID, ItemCategoryID, LogDateTime) VALUES (4, 214, 'Closed by tester', 7001, 1, @p0)", DateTime.Now);
            Exec("INSERT INTO _DBLog (LogType, AuditType, Message, ReturnItemID, ItemCategoryID, LogDateTime) VALUES (4, 129, 'Moved to late returns', 7002, 1, @p0)", DateTime.Now);
            // Category 6 is mapped to the Research queue in BusinessUnits, while categories 1 to 5
            // map to the other queues.
            Exec("INSERT INTO _DBLog (LogType, AuditType, Message, ReturnItemID, ItemCategoryID, LogDateTime) VALUES (4, 128, 'Moved to loan collection', 7001, 6, @p0)", DateTime.Now);
        }

        /// <summary>
        /// This XML maps item categories 1 to 6 to business queues. It defines units for Unmatched,
        /// for Redeposit with GL 555000, and for Research with GL 777000. The adjustment test's
        /// balanced pair uses 555000.
        /// </summary>
        private const string BusinessUnits = @"<BusinessUnits completeBusinessQueue=""Complete"" unmatchedBusinessQueue=""Unmatched"" matchedOnlyBusinessQueue=""MatchedOnly""
  waitingBusinessQueue=""Waiting"" redepositBusinessQueue=""Redeposit"" securityBusinessQueue=""Complete"" loanCollectionBusinessQueue=""Research"" matchedOnlySubQueue=""WaitingReview"">
  <BusinessQueueDef itemCategoryID=""1"">Complete</BusinessQueueDef><BusinessQueueDef itemCategoryID=""2"">Unmatched</BusinessQueueDef>
  <BusinessQueueDef itemCategoryID=""3"">MatchedOnly</BusinessQueueDef><BusinessQueueDef itemCategoryID=""4"">Waiting</BusinessQueueDef>
  <BusinessQueueDef itemCategoryID=""5"">Redeposit</BusinessQueueDef><BusinessQueueDef itemCategoryID=""6"">Research</BusinessQueueDef>
  <SubQueueDef text=""Waiting Review"">WaitingReview</SubQueueDef><ActionDef text=""Close"">Close</ActionDef>
  <BusinessUnit businessQueue=""Unmatched""/><BusinessUnit businessQueue=""Redeposit"" generalLedgerAccount=""555000""/><BusinessUnit businessQueue=""Research"" generalLedgerAccount=""777000""/>
</BusinessUnits>";

        /// <summary>
        /// Routing mode is turned off and the settings reloaded, so tests run after this class see
        /// the database's default mode. Rows inserted by the constructor stay in the database.
        /// </summary>
        public void Dispose()
        {
            Exec("UPDATE _DBVersion SET SystemMode = 1, BusinessUnits = NULL");
            X9Settings.LoadSettingsFromDb();
            Directory.Delete(_dir, true);
        }

        private static void Exec(string sql, params object[] values)
        {
            using (var c = new SqlConnection(Conn))
            using (var cmd = new SqlCommand(sql, c))
            {
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                cmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void ExportJobsRefuseWithoutLicence()
        {
            // Assert.Throws needs the exact type Exception, so a derived exception type would fail
            // this test.
            Assert.Throws<Exception>(() => new X9Export().GenerateAdjustmentFile(_o));
        }

        /// <summary>
        /// Each report type is paired with a string from the constructor's rows that its output
        /// must contain.
        /// </summary>
        [Theory]
        [InlineData(typeof(ImageCashLetterReport), "7002")]
        [InlineData(typeof(ItemsWorkedByBusinessUnitAndSummaryReport), "Closed by tester")]
        [InlineData(typeof(ItemsNotWorkedByBusinessUnitAndSummaryReport), "7002")]
        [InlineData(typeof(LettersGeneratedReport), "AC7001")]
        [InlineData(typeof(DailyFinalDispositionReport), "CHK7002")]
        [InlineData(typeof(LateReturnsReport), "CHK7002")]
        [InlineData(typeof(CollectionsReturnedItemsReport), "ACCT7001")]
        [InlineData(typeof(FraudLostSavingsReport), "AC7001")]
        [InlineData(typeof(DalsanoSystemLogReport), "Moved to late returns")]
        [InlineData(typeof(DalsanoFirstReturnReport), "PAT MEMBER")]
        [InlineData(typeof(ItemsWorkedByEmployeeAndSummaryDailyReport), "Complete")]
        [InlineData(typeof(SecurityCacsReport), "ACCT7001")]
        [InlineData(typeof(DalsanoReturnsReport), "ACCT7001")]
        public void ReportWritesInsertedRows(Type report, string expected)
        {
            var file = Path.Combine(_dir, report.Name + ".txt");
            ((ReportBase)Activator.CreateInstance(report)).GenerateReport(_o, file);
            var text = File.ReadAllText(file);
            Assert.Contains(expected, text);
        }

        [Theory]
        [InlineData(true, "Account Overdrawn")]
        [InlineData(false, "Notice of Returned Deposited Item")]
        public void LetterRendersToPdf(bool overdrawn, string heading)
        {
            var letter = Letter(overdrawn, "7001");
            var file = Path.Combine(_dir, "letter.pdf");
            letter.GenerateReport(_o, file);
            using (var pdf = PdfDocument.Open(file))
            {
                var text = string.Concat(pdf.GetPages().Select(p => p.Text));
                Assert.Contains(heading, text);
                Assert.Contains("PAT MEMBER", text);
                // The letter must print "XX7001", not only the member name and the heading.
                Assert.Contains("XX7001", text);
            }
        }

        /// <summary>
        /// Works like Exec but returns the first column of the first row, or null when no row comes
        /// back.
        /// </summary>
        private static object Scalar(string sql, params object[] values)
        {
            using (var c = new SqlConnection(Conn))
            using (var cmd = new SqlCommand(sql, c))
            {
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Picks the non-public instance overload that matches the runtime types of the arguments.
        /// No argument may be null, because a.GetType() would throw, and a failed lookup makes
        /// Invoke throw.
        /// </summary>
        private static object Call(object target, string method, params object[] args) =>
            target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance, null, args.Select(a => a.GetType()).ToArray(), null).Invoke(target, args);

        /// <summary>An X9.37 file (big-endian lengths, ASCII): one return item (31, 32) or forward item (25, 26) with front and back TIFF images (50, 52).</summary>
        private static string IclFile(string folder, string seq, bool returns = true)
        {
            // The name starts with r for return files or f for forward files, so the summary test
            // can find "f" plus seq plus ".icl".
            var path = Path.Combine(folder, (returns ? "r" : "f") + seq + ".icl");
            // ct goes into the 10 and 20 records and is the only header difference between return
            // and forward files.
            var ct = returns ? "03" : "01";
            // f pads with spaces or truncates to exactly n characters. f("DEST BANK", 18) gives
            // "DEST BANK" followed by nine spaces.
            Func<string, int, string> f = (v, n) => v.PadRight(n).Substring(0, n);
            using (var fs = File.Create(path))
            {
                // Each record is a four-byte big-endian length, then the ASCII text, then an
                // optional image. The length counts text and image together.
                Action<string, byte[]> rec = (text, image) =>
                {
                    var t = Encoding.ASCII.GetBytes(text);
                    var n = t.Length + (image?.Length ?? 0);
                    // Shifting out the high bytes first writes big-endian. An 80-character record
                    // gives bytes 0, 0, 0, 80.
                    fs.Write(new[] { (byte)(n >> 24), (byte)(n >> 16), (byte)(n >> 8), (byte)n }, 0, 4);
                    fs.Write(t, 0, t.Length);
                    if (image != null) fs.Write(image, 0, image.Length);
                };
                var day = DateTime.Today.ToString("yyyyMMdd");
                rec(f("0103T123456780987654321" + day + "1200N" + f("DEST BANK", 18) + f("ORIGIN BANK", 18) + "AUS", 80), null);
                // The cash letter header takes the last eight digits of seq and the bundle header
                // the last ten, so each loaded file gets its own IDs.
                rec(f("10" + ct + "123456780987654321" + day + day + "1200IG" + seq.Substring(seq.Length - 8), 80), null);
                rec(f("20" + ct + "123456780987654321" + day + day + seq.Substring(seq.Length - 10) + "0001", 80), null);
                if (returns)
                {
                    // The return item record and its addendum carry seq as the sequence number.
                    // The later test uses that number to find the ReturnItemID.
                    rec(f("3112345678" + "0" + f("5555/" + seq, 20) + "0000012550A01G" + day + seq + "  B", 80), null);
                    rec(f("321123456780" + day + seq + f("ACCT7001", 18) + "00001" + f("PAT MEMBER", 15) + "Y20", 80), null);
                }
                else
                {
                    rec(f("25" + new string(' ', 15) + "1" + "12345678" + "0" + f("5555/" + seq, 20) + "0000012550" + seq + "G91Y020B", 80), null);
                    rec(f("261123456780" + day + seq + f("ACCT7001", 18) + "00001" + f("PAT MEMBER", 15) + "N20", 80), null);
                }
                // Side 0 is the front and side 1 the back. Each side adds a 50 record and a 52
                // record carrying a freshly drawn TIFF.
                for (var side = 0; side < 2; side++)
                {
                    byte[] img;
                    // The 600 by 275 white bitmap is labelled FRONT or BACK and encoded as TIFF in
                    // memory. Its byte count goes into both records that follow.
                    using (var b = new Bitmap(600, 275))
                    using (var g = Graphics.FromImage(b))
                    using (var ms = new MemoryStream())
                    {
                        b.SetResolution(100, 100);
                        g.Clear(Color.White);
                        g.DrawString(side == 0 ? "FRONT" : "BACK", new Font("DejaVu Sans", 20), Brushes.Black, 40, 40);
                        b.Save(ms, ImageFormat.Tiff);
                        img = ms.ToArray();
                    }
                    rec(f("501123456780" + day + "0000" + img.Length.ToString("D7") + side + "00", 80), null);
                    // The 52 text is not passed through f, so it is not cut to 80 characters. The
                    // image bytes follow the text inside the same length-prefixed record.
                    rec("52123456780" + day + "01" + seq + new string(' ', 48) + "0" + new string(' ', 16) + "000000000" + img.Length.ToString("D7"), img);
                }
                // The bundle, cash letter and file control records close the file with totals
                // matching the single 125.50 item.
                rec(f("700001000000012550000000000000" + "0002", 80), null);
                rec(f("90000001000000010000000000125500000000002", 80), null);
                rec(f("9900000100000012000000010000000000012550", 80), null);
            }
            return path;
        }

        /// <summary>Loads the file as X9Loader does behind its licence check.</summary>
        private static X9File Load(string path)
        {
            // ChannelID 1 is set before loading. The returned object keeps the FileID the letter
            // test passes to export.
            var icl = new X9File(new ConnectionInfo(Conn)) { FileName = path, ChannelID = 1 };
            // LoadFileToDB is private, so it is called through Call, and it must report Success
            // for the test to continue.
            Assert.Equal(ResultCode.Success, Call(icl, "LoadFileToDB", new LoadOptions { SourceFileName = path }));
            return icl;
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void LetterPreparedAndPrintedThroughIrdPrint(bool overdrawn)
        {
            // The return item, loaded as X9Loader loads it behind its licence check.
            var seq = (DateTime.Now.Ticks % 1000000000000000).ToString("D15");
            var icl = Load(IclFile(_dir, seq));
            var rid = Convert.ToInt64(Scalar("SELECT ReturnItemID FROM _X937_31_ReturnItem WHERE SequenceNum = @p0", seq));
            Exec("INSERT INTO _ItemAccount (ReturnItemID, AccountNum, AccessNumber, FullName) VALUES (@p0, 'ACCT7001', 'AC7001', 'PAT MEMBER')", rid);
            // The item is new to this run, so the highest account ID for it is the row inserted
            // just above.
            var accountId = Convert.ToInt64(Scalar("SELECT MAX(ItemAccountID) FROM _ItemAccount WHERE ReturnItemID = @p0", rid));
            // LetterType is 1 for the overdrawn letter and 2 otherwise, matching the ELetterType
            // chosen below.
            Exec("INSERT INTO _AccountLetter (ItemAccountID, LetterType, LetterStatus) VALUES (@p0, @p1, 100)", accountId, overdrawn ? 1 : 2);
            var letterId = Convert.ToInt64(Scalar("SELECT MAX(AccountLetterID) FROM _AccountLetter WHERE ItemAccountID = @p0", accountId));
            X9Settings.ReturnLetterPrepFolder = X9Settings.ReturnLetterDestinationFolder = _dir;
            // With print-to-file on, the IRD print goes to the PDF named next instead of a
            // printer. The final assertions open that PDF.
            X9Settings.IRDPrintToFile = true;
            X9Settings.IRDPrintToFileName = Path.Combine(_dir, "printed.pdf");
            // This is the same routing number that IclFile writes into the file and bundle
            // headers.
            X9Settings.MatchRoutingNum = "123456780";
            var info = new NotificationLetterInfo
            {
                ReturnItemID = rid, ReturnRef = rid, FileID = icl.FileID, ItemAccountID = accountId, AccountLetterID = letterId, PrepFileName = "RTNITMLTR_" + rid + ".icl",
                LetterType = overdrawn ? ELetterType.OverdrawnLetter : ELetterType.NonOverdrawnLetter
            };

            // What PrepareLetter runs behind its licence check: the letter's gram image, the item's ICL with the letter inserted, the voided PDF.
            byte[] gram;
            // This overload renders the letter and returns its image bytes in gram, which the
            // export options then insert into the item's ICL.
            Letter(overdrawn, rid.ToString()).GenerateReport(new ExportOptions(_o), info.ItemIdentifier, out gram);
            // The copy constructor keeps _o's dates and folders, and then the options narrow to
            // this one item. Motorola byte order is big-endian, and the text is EBCDIC.
            var o = new ExportOptions(_o) { SpecificItem = info.ItemIdentifier, FileEncodingType = FileEncodingType.EBCDIC, ByteOrderType = ByteOrderType.Motorola, InsertLetter = true, GramImage = gram, FileID = icl.FileID };
            var prep = Path.Combine(_dir, info.PrepFileName);
            var letters = new X9Letters(Conn);
            // This writes the item's ICL with the letter inserted to prep, which LetterToPdf and
            // PrintLetter then read.
            Assert.Equal(ResultCode.Success, Call(new X9File(new ConnectionInfo(Conn)) { FileID = icl.FileID }, "GenerateX937FileFromDB", o, prep));
            Assert.Equal(ELetterStatus.Prepared, Call(letters, "LetterToPdf", info, prep, o, "voided" + rid, new ReturnNotificationData()));
            // The PDF extension is uppercase, which matters on case-sensitive file systems.
            Assert.True(File.Exists(Path.Combine(_dir, "voided" + rid + ".PDF")));

            // What PrintLetters runs behind its check for each letter: the IRD of the prepared ICL, printed to the file.
            Assert.Equal(ELetterStatus.Printed, Call(letters, "PrintLetter", info, o));
            using (var pdf = PdfDocument.Open(X9Settings.IRDPrintToFileName))
                Assert.True(pdf.NumberOfPages >= 2);
            // Printing must also update the letter's row to the Printed status.
            Assert.Equal((int)ELetterStatus.Printed, Convert.ToInt32(Scalar("SELECT LetterStatus FROM _AccountLetter WHERE AccountLetterID = @p0", letterId)));
        }

        [Fact]
        public void FileSummaryReportRendersToPdf()
        {
            var seq = (DateTime.Now.Ticks % 1000000000000000).ToString("D15");
            // A forward file is loaded so the summary report has a file whose name it can list.
            Load(IclFile(_dir, seq, false));
            var file = Path.Combine(_dir, "summary.pdf");
            new FileSummaryReport(_o).GenerateReport(_o, file);
            using (var pdf = PdfDocument.Open(file))
                Assert.Contains("f" + seq + ".icl", string.Concat(pdf.GetPages().Select(p => p.Text)));
        }

        /// <summary>
        /// Fixed letter fields shared by all letter tests. Only the RRN changes per call.
        /// </summary>
        private static ReturnNotificationData LetterData(string rrn) => new ReturnNotificationData
        {
            ReferenceNumber = "AC7001", MemberName = "PAT MEMBER", MemberAddress = "1 Main St\nSpringfield", ReturnReason = "NSF", AccountType = "Savings",
            AccountNumber = "ACCT7001", ItemCategoryName = "Complete", RRN = rrn, Amount = 125.50m, DeductedAmount = 125.50m, FeeAmount = 25m,
            OverdrawnAmount = 40m, DepositDateText = "three days ago", HoldAmount = 125.50m, HoldDate = DateTime.Today, HoldNumberOfDays = 5
        };

        private static SsrsReportBase Letter(bool overdrawn, string rrn) =>
            overdrawn ? new ReturnNotificationOverdrawnReport(LetterData(rrn)) : (SsrsReportBase)new ReturnNotificationNonOverdrawnReport(LetterData(rrn));

        [Fact]
        public void RedepositLetterPreparedToPdfAndCopied()
        {
            // What PrepareLetter runs behind its licence check for a redeposit letter: the hold letter's PDF, copied to the redeposit folder.
            X9Settings.ReturnLetterDestinationFolder = _dir;
            // The redeposit folder sits inside _dir, so Dispose deletes it along with everything
            // else.
            X9Settings.RedepositLetterDestinationFolder = Directory.CreateDirectory(Path.Combine(_dir, "redeposit")).FullName;
            var info = new NotificationLetterInfo { ReturnItemID = 7001, ReturnRef = 7001, ItemCategoryID = 1, LetterType = ELetterType.RedepositLetter };
            // An empty prep path is passed for the redeposit letter. The PDF is expected in the
            // redeposit folder under the name hold7001.PDF.
            Assert.Equal(ELetterStatus.Prepared, Call(new X9Letters(Conn), "LetterToPdf", info, "", new ExportOptions(_o), "hold7001", LetterData("7001")));
            using (var pdf = PdfDocument.Open(Path.Combine(_dir, "redeposit", "hold7001.PDF")))
            {
                Assert.Contains("PAT MEMBER", string.Concat(pdf.GetPages().Select(p => p.Text)));
                Assert.Contains("available on the fifth business day.", string.Concat(pdf.GetPages().Select(p => p.Text)));
            }
        }

        [Fact]
        public void AdjustmentFileBalancesDebitsAndCredits()
        {
            // Other tests' queued adjustments (a routed return's batch debit) as an earlier file run leaves them; then a balanced pair to the redeposit GL (batch 074) and an adjustment queued for redeposit, which the report lists after that batch.
            Exec("UPDATE _ItemAdjustment SET AdjStatus = 3 WHERE AdjStatus IN (1, 2) AND COALESCE(ReturnItemID, 0) NOT IN (7001, 7002)");
            // A debit and a credit of 10 each to GL 555000 keep the pair balanced.
            foreach (var debit in new[] { true, false })
                Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, GLAccount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7002, @p1, 10, '555000', 'REDEPOSIT GL', 1, 0, @p0)", DateTime.Now, debit);
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7002, @p1, 60.25, 'QUEUED MEMBER', 4, 0, @p0)", DateTime.Now, true);
            var log = new DBLogger("test");
            // Only rows in the Waiting status within the window move to InProcess, and those rows
            // are what the balance check and the file read.
            AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.Waiting, EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value, log);
            Assert.True(AdjustmentUtils.DoDebitsAndCreditsBalance(EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value));
            var report = Path.Combine(_dir, "glreport.txt");
            new GeneralLedgerAdjustmentReport().GenerateReport(_o, report);
            Assert.Contains("FED SETTLEMENT", File.ReadAllText(report));
            Assert.Contains("QUEUED MEMBER", File.ReadAllText(report));
            var file = Path.Combine(_dir, "gl.txt");
            new AdjustmentFile().GenerateReport(_o, file);
            var lines = File.ReadAllLines(file);
            // 12550 is 125.50 written in cents without a decimal point.
            Assert.Contains(lines, l => l.StartsWith("01") && l.Contains("100200") && l.Contains("12550"));
            Assert.Contains(lines, l => l.StartsWith("02") && l.Contains("999000") && l.Contains("12550"));
            // 25100 is the 12550 debit plus the 12550 credit of item 7001.
            Assert.Contains(lines, l => l.StartsWith("98") && l.Contains("25100"));
            // 2000 is the 10.00 debit plus the 10.00 credit of batch 0074.
            Assert.Contains(lines, l => l.StartsWith("98") && l.Contains("0074") && l.Contains("2000"));

            // A lone 10.00 debit with no matching credit, after which the balance check is
            // expected to fail.
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7001, @p1, 10, 'EXTRA', 2, 0, @p0)", DateTime.Now, true);
            Assert.False(AdjustmentUtils.DoDebitsAndCreditsBalance(EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value));
            // Moving the in-process rows to Processed takes them out of the next run's balance
            // check and file.
            AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.InProcess, EItemAdjustmentStatus.Processed, _o.StartDate.Value, _o.EndDate.Value, log);
        }
    }
}
