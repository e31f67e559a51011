/*
 * Builds an SSRS file summary report for a date range from three named data sources and three
 * report parameters. All of this work happens in the constructor, so creating the object queries
 * the database. The two per-file sources convert X9Query item summaries into FileSummaryData rows:
 * one for incoming forward files, one for outgoing return files. A third source holds two
 * grand-summary rows from DbFile. A failure in any source is rethrown with that source's name.
 */
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;
using Microsoft.Reporting.WebForms;
using System;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Reports
{
    public class FileSummaryReport : SsrsReportBase
    {
        /// <summary>
        /// Flat row copied from a query ItemSummary; nullable members keep missing values as null.
        /// </summary>
        public class FileSummaryData
        {
            public string FileName { get; set; }
            public DateTime? RecordedDateTime { get; set; }
            public decimal? TotalAmount { get; set; }
            public int? NumItems { get; set; }

            public void SetData(MelsaRia.X9SQL.Query.ItemSummary data) 
            {
                FileName = data.FileName;
                RecordedDateTime = data.RecordedDateTime;
                TotalAmount = data.TotalItemAmount;
                NumItems = data.NumItems;
            }
        }

        public FileSummaryReport(ExportOptions o)
        {
            // StartDate and EndDate must both have values, because .Value throws
            // InvalidOperationException otherwise. Dates are passed as short-date strings in the
            // current culture.
            SetReportParameters(new Dictionary<string, object>
                {
                    { "StartDate", o.StartDate.Value.ToShortDateString() },
                    { "EndDate", o.EndDate.Value.ToShortDateString() },
                    { "BankName", X9Settings.ReportHeader }
                });

            var sources = new List<ReportDataSource>();
            AddReportDataSource(ref sources, "ForwardFileDailyData", o.StartDate, o.EndDate, EFileDirection.Incoming, EItemType.ForwardItem);
            AddReportDataSource(ref sources, "ReturnFileDailyData", o.StartDate, o.EndDate, EFileDirection.Outgoing, EItemType.ReturnItem);
            AddGrandSummaryDataSource(ref sources, o);
            SetReportDataSources(sources);
        }

        protected override string GetReportTitle() { return "File Summary Report"; }

        protected override string GetReportId() { return "X9_SUMMARY"; }

        private void AddReportDataSource(
            ref List<ReportDataSource> sources,
            string name,
            DateTime? dtFrom,
            DateTime? dtTo,
            EFileDirection fileDirection,
            EItemType itemType)
        {
            try
            {
                var data = new List<FileSummaryData>();

                var query = new X9Query(X9Settings.ConnectionString);
                var queryOptions = new QueryOptions();

                // Each call creates its own X9Query with default QueryOptions, so the two per-file
                // sources run separate queries.
                var defaultQueryResult = query.GetItemSummaryByFile(queryOptions, dtFrom, dtTo, null, fileDirection, itemType, true);

                foreach (var item in defaultQueryResult)
                {
                    var aData = new FileSummaryData();
                    aData.SetData(item);
                    data.Add(aData);
                }

                sources.Add(new ReportDataSource(name, data));
            }
            catch (Exception ex)
            {
                // The data source name is added to the message so the caller can tell which source
                // failed; the original exception is kept as the inner exception.
                throw new Exception("Error creating data source for " + name, ex);
            }
        }

        private void AddGrandSummaryDataSource(ref List<ReportDataSource> sources, ExportOptions o)
        {
            try
            {
                var fileMtd = new GrandFileSummaryData();
                var fileYtd = new GrandFileSummaryData();

                // The first out argument replaces fileYtd and the second replaces fileMtd, so the
                // objects created above are discarded. The month start is derived from StartDate,
                // not from the current date.
                DbFile.GetGrandFileSummary(DbCommon.GetOptions(), o.StartDate, o.EndDate, o.StartDate.Value.AtStartOfMonth(), out fileYtd, out fileMtd);

                // Set the codes.
                fileMtd.Description = "Return Files";
                fileYtd.Description = "Forward Files";

                var data = new List<GrandFileSummaryData>();
                // The source lists the fileMtd row ("Return Files") first, then the fileYtd row
                // ("Forward Files").
                data.Add(fileMtd);
                data.Add(fileYtd);

                sources.Add(new ReportDataSource("GrandFileSummaryData", data));
            }
            catch (Exception ex)
            {
                throw new Exception("Error creating data source for GrandFileSummaryData", ex);
            }
        }
    }
}
