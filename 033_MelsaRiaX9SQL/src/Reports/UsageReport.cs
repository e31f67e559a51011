/*
 * Builds the usage report. The constructor sets the report's start date, end date and header
 * parameters. It then loads a single dataset, UsageDataset, from DbUsage.GetUsageByQuarter,
 * starting at the export's start date.
 */
using Microsoft.Reporting.WebForms;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Web;

namespace MelsaRia.X9SQL.Reports
{
    /// <summary>
    /// Usage report.
    /// </summary>
    /// <seealso cref="SsrsReportBase" />
    public class UsageReport : SsrsReportBase
    {
        void AddReportDataSource(ref List<ReportDataSource> sources, string name, DateTime? dtFrom)
        {
            try
            {
                // Only the start date reaches the query. The end date is used only as a displayed
                // report parameter.
                var results = DbUsage.GetUsageByQuarter(DbCommon.GetOptions(), dtFrom);

                var data = new ReportDataSource(name, results);
                sources.Add(data);
            }
            catch (Exception ex)
            {
                // Rewraps any failure with the data source name, so the error shows which dataset
                // could not be built.
                throw new Exception("Error creating data source for " + name, ex);
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="UsageReport"/> class.
        /// </summary>
        /// <param name="o">The export options.</param>
        public UsageReport(Export.ExportOptions o)
        {
            // Both StartDate and EndDate must have values, because .Value throws on an empty
            // Nullable.
            SetReportParameters(new Dictionary<string, object>{
                { "StartDate", o.StartDate.Value.ToShortDateString() },
                { "EndDate", o.EndDate.Value.ToShortDateString() },
                { "BankName", X9Settings.ReportHeader }
            });

            List<ReportDataSource> sources = new List<ReportDataSource>();

            AddReportDataSource(ref sources, "UsageDataset", o.StartDate);

            SetReportDataSources(sources);
        }

        /// <summary>
        /// Gets the report title.
        /// </summary>
        /// <returns></returns>
        protected override string GetReportTitle()
        {
            return "Usage Report";
        }

        /// <summary>
        /// Gets the report id.
        /// </summary>
        /// <returns></returns>
        protected override string GetReportId()
        {
            return "X9_USAGE";
        }
    }
}
