using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Reports;
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using UglyToad.PdfPig;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The reports, letters and GL adjustment file on rows the test inserts (return items 7001 and 7002).</summary>
    public class ReportTests : IDisposable
    {
        private static readonly string Conn = $"Data Source=127.0.0.1,{Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "1433"};Initial Catalog=X9ImageClearing;User ID=sa;Password=sa;Encrypt=false";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "x9reports-" + Guid.NewGuid().ToString("N"));
        private readonly ExportOptions _o;

        public ReportTests()
        {
            X9Settings.ConnectionString = Conn;
            X9Settings.ReportHeader = "Test Bank";
            X9Settings.LetterFederallyInsuredText = "Insured ({0})";
            X9Settings.FedGeneralLedger = "999000";
            X9Settings.FedCostCenter = "100";
            X9Settings.RedepositGeneralLedger = "555000";
            X9Settings.LoanCollectionGeneralLedger = "777000";
            Directory.CreateDirectory(_dir);
            _o = new ExportOptions
            {
                StartDate = DateTime.Today.AddDays(-1), EndDate = DateTime.Today.AddDays(1), MaxLinesPerPage = 60,
                ExportDestinationFolder = _dir, WorkFolder = _dir, CompletedFolder = _dir,
                ReportTemplatesFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportTemplates")
            };
            Exec("DELETE FROM _DBLog WHERE ReturnItemID IN (7001, 7002)");
            Exec("DELETE FROM _X937_01_File WHERE FileID = @p0", 7001);
            Exec("INSERT INTO _X937_01_File (FileID, FileName, RecdDtTm) VALUES (@p0, @p1, @p2)", 7001, "r7001.icl", DateTime.Now);
            Exec("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt) VALUES (@p0, @p0, @p1)", 7001, DateTime.Today);
            Exec("INSERT INTO _X937_20_Bundle (BundleID, CLID) VALUES (@p0, @p0)", 7001);
            foreach (var r in new[] { new object[] { 7001, 125.50m, "A", 10 }, new object[] { 7002, 60.25m, "B", 16 } })
            {
                Exec("INSERT INTO _X937_31_ReturnItem (ReturnItemID, BundleID, RoutingNum, CheckDigit, ItemAmt, ReturnReason, AccountNum, CheckNum, ItemStatus, ItemCategoryID, LastUpdated, RecordedDateTime) " +
                     "VALUES (@p0, 7001, '12345678', '0', @p1, @p2, @p3, @p4, @p5, 1, @p6, @p6)", r[0], r[1], r[2], "ACCT" + r[0], "CHK" + r[0], r[3], DateTime.Now);
                Exec("INSERT INTO _ItemEx (ReturnItemID, DepositDate, CloseStatus, OverdrawnStatus, HoldStatus) VALUES (@p0, @p1, 1, 0, 0)", r[0], DateTime.Today.AddDays(-3));
                Exec("INSERT INTO _ItemAccount (ItemAccountID, ReturnItemID, AccountNum, AccessNumber, AccountType, ClosingBalance, FullName, ProductCode, DueDate) VALUES (@p0, @p0, @p1, @p2, 'S', -40, 'PAT MEMBER', 'AUTO', @p3)",
                     r[0], "ACCT" + r[0], "AC" + r[0], DateTime.Today.AddDays(-5));
            }
            Exec("INSERT INTO _AccountLetter (ItemAccountID, LetterType, LetterStatus, PrepDateTime) VALUES (7001, 1, 3, @p0)", DateTime.Now);
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, GLAccount, CostCenter, AccountName, AdjStatus, AdjType, AccessNumber, LastUpdated) VALUES (7001, @p1, 125.50, '100200', '300', 'PAT MEMBER', 1, 0, 'AC7001', @p0)", DateTime.Now, true);
            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7001, @p1, 125.50, 'FED SETTLEMENT', 1, 1, @p0)", DateTime.Now, false);
            Exec("INSERT INTO _DBLog (LogType, AuditType, Message, ReturnItemID, ItemCategoryID, LogDateTime) VALUES (4, 214, 'Closed by tester', 7001, 1, @p0)", DateTime.Now);
            Exec("INSERT INTO _DBLog (LogType, AuditType, Message, ReturnItemID, ItemCategoryID, LogDateTime) VALUES (4, 129, 'Moved to late returns', 7002, 1, @p0)", DateTime.Now);
        }

        public void Dispose() { Directory.Delete(_dir, true); }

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
            Assert.Throws<Exception>(() => new X9Export().GenerateAdjustmentFile(_o));
        }

        [Theory]
        [InlineData(typeof(ImageCashLetterReport), "7002")]
        [InlineData(typeof(ItemsWorkedByBusinessUnitAndSummaryReport), "Closed by tester")]
        [InlineData(typeof(ItemsNotWorkedByBusinessUnitAndSummaryReport), "7002")]
        [InlineData(typeof(LettersGeneratedReport), "AC7001")]
        [InlineData(typeof(DailyFinalDispositionReport), "CHK7002")]
        [InlineData(typeof(LateReturnsReport), "CHK7002")]
        [InlineData(typeof(CollectionsReturnedItemsReport), "ACCT7001")]
        [InlineData(typeof(FraudLostSavingsDetailsReport), "AC7001")]
        [InlineData(typeof(DalsanoSystemLogReport), "Moved to late returns")]
        [InlineData(typeof(DalsanoFirstReturnReport), "PAT MEMBER")]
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
            var data = new ReturnNotificationData
            {
                ReferenceNumber = "AC7001", MemberName = "PAT MEMBER", MemberAddress = "1 Main St\nSpringfield", ReturnReason = "NSF", AccountType = "Savings",
                AccountNumber = "ACCT7001", ItemCategoryName = "Complete", RRN = "7001", Amount = 125.50m, DeductedAmount = 125.50m, FeeAmount = 25m,
                OverdrawnAmount = 40m, DepositDateText = "three days ago"
            };
            SsrsReportBase letter = overdrawn ? new ReturnNotificationOverdrawnReport(data) : (SsrsReportBase)new ReturnNotificationNonOverdrawnReport(data);
            var file = Path.Combine(_dir, "letter.pdf");
            letter.GenerateReport(_o, file);
            using (var pdf = PdfDocument.Open(file))
            {
                var text = string.Concat(pdf.GetPages().Select(p => p.Text));
                Assert.Contains(heading, text);
                Assert.Contains("PAT MEMBER", text);
                Assert.Contains("XX7001", text);
            }
        }

        [Fact]
        public void AdjustmentFileBalancesDebitsAndCredits()
        {
            var log = new DBLogger("test");
            AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.Waiting, EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value, log);
            Assert.True(AdjustmentUtils.DoDebitsAndCreditsBalance(EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value));
            var file = Path.Combine(_dir, "gl.txt");
            new AdjustmentFile().GenerateReport(_o, file);
            var lines = File.ReadAllLines(file);
            Assert.Contains(lines, l => l.StartsWith("01") && l.Contains("100200") && l.Contains("12550"));
            Assert.Contains(lines, l => l.StartsWith("02") && l.Contains("999000") && l.Contains("12550"));
            Assert.Contains(lines, l => l.StartsWith("98") && l.Contains("25100"));

            Exec("INSERT INTO _ItemAdjustment (ReturnItemID, IsDebit, Amount, AccountName, AdjStatus, AdjType, LastUpdated) VALUES (7001, @p1, 10, 'EXTRA', 2, 0, @p0)", DateTime.Now, true);
            Assert.False(AdjustmentUtils.DoDebitsAndCreditsBalance(EItemAdjustmentStatus.InProcess, _o.StartDate.Value, _o.EndDate.Value));
            AdjustmentUtils.UpdateStatus(EItemAdjustmentStatus.InProcess, EItemAdjustmentStatus.Processed, _o.StartDate.Value, _o.EndDate.Value, log);
        }
    }
}
