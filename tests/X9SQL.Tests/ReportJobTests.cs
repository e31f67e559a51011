/*
 * Runs the system log report twice with the same report object and requires both outputs to have
 * the same column header line. The constructor sets report settings on the shared X9Settings. Each
 * test instance gets its own temporary folder, which Dispose deletes with its contents.
 */
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Reports;
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The scheduled reports job generating a report more than once with the same report object.</summary>
    public class ReportJobTests : IDisposable
    {
        /// <summary>
        /// The GUID makes the folder name unique per test instance, so parallel or repeated runs do
        /// not share output files.
        /// </summary>
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "x9reportjob-" + Guid.NewGuid().ToString("N"))).FullName;

        public ReportJobTests()
        {
            Db.Init();
            X9Settings.ReportHeader = "Test Bank";
            X9Settings.ReportIdForAuditReport = "DALSANO130.06";
            X9Settings.ReportTitleForAuditReport = "System Log";
        }

        public void Dispose() { Directory.Delete(_dir, true); }

        [Fact]
        public void SecondRunOfOneReportWritesTheSameColumns()
        {
            // A log row dated now falls inside the yesterday-to-tomorrow window below, so the
            // report has at least one row to print.
            Db.Scalar("INSERT INTO _DBLog (LogType, AuditType, Message, ItemCategoryID, LogDateTime) VALUES (4, 129, 'Report job row', 1, @p0)", DateTime.Now);
            var o = new ExportOptions { StartDate = DateTime.Today.AddDays(-1), EndDate = DateTime.Today.AddDays(1), MaxLinesPerPage = 60, ExportDestinationFolder = _dir, WorkFolder = _dir, CompletedFolder = _dir };
            var report = new DalsanoSystemLogReport();
            string first = Path.Combine(_dir, "first.txt"), second = Path.Combine(_dir, "second.txt");
            report.GenerateReport(o, first);
            report.GenerateReport(o, second);

            // The header is the first line containing "Action". First throws if a file has no such
            // line, so the test also fails when the header is missing.
            Func<string, string> header = file => File.ReadLines(file).First(l => l.Contains("Action"));
            Assert.Equal(header(first), header(second));
        }
    }
}
