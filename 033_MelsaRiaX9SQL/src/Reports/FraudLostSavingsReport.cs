/*
 * Writes a fixed-width text page summarizing fraud loss savings for the current month and the
 * current year, then hands off to FraudLostSavingsDetailsReport on the next page. Grouping is off
 * and the data query returns a single placeholder row. The base report's flow therefore only
 * triggers the custom work: WritePageHeader draws the summary table, and OnGroupCompleted starts
 * the details report. The summary figures come from one query run twice on one open connection,
 * once per period, with each result row read into a dictionary keyed by column name. Rows are
 * drawn with their own border lines and formatted according to the data type stored in each row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Reports
{
    public class FraudLostSavingsReport : TableReportBase
    {
        /// <summary>
        /// These column definitions are not registered with the base report; only WriteSummaryPage
        /// and WriteRowSeparator use them. InitReport must run before either method, because both
        /// dereference these fields.
        /// </summary>
        private ReportColumn _labelColumn;
        private ReportColumn _monthlyColumn;
        private ReportColumn _yearlyColumn;

        protected override string GetReportTitle() { return @"Fraud Loss Savings - Summaries"; }

        protected override string GetReportId() { return "DALSANO130.09"; }

        protected override void InitReport()
        {
            ReportWidth = 143;
            IsGroupingEnabled = false;
            ShowNoDataLine = false;
            WriteSpaceOnNewLine = false;

            // Widths 23, 25 and 25 set both the cell widths and the border lengths drawn in
            // WriteRowSeparator.
            this._labelColumn = new ReportColumn("", "Label", ReportColumnDataType.String, 23);
            this._monthlyColumn = new ReportColumn("Month to Date", "Monthly", ReportColumnDataType.String, 25);
            this._yearlyColumn = new ReportColumn("Year to Date", "Yearly", ReportColumnDataType.String, 25);
        }

        /// <summary>
        /// Null means there is no grouping field, which matches IsGroupingEnabled being false.
        /// </summary>
        protected override string GetGroupDiscriminatorField()
        {
            return null;
        }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            // Grouping is off, so this is never run. All content comes from the summary page and
            // the details report.
            return new SqlCommand(ReportQueries.NullDataSet, connection)
            {
                CommandType = CommandType.Text
            };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            // One empty row, so the base report writes the summary page and OnGroupCompleted
            // continues with the details (NullDataSet is a message, not a query).
            return new SqlCommand("SELECT NULL AS Label", connection)
            {
                CommandType = CommandType.Text
            };
        }

        protected override void WritePageHeader() 
        {
            base.WritePageHeader();

            // Write our summary page instead of the default one.
            WriteSummaryPage();
        }

        protected override void OnGroupCompleted(object oldGroupingFieldValue, object newGroupingFieldValue)
        {
            // Continue with the details report on a new page.
            ForceNewPage(null);
            // The details report writes to the same Writer. Its page numbering continues from this
            // report's next page, using new ExportOptions built from this report's options.
            new FraudLostSavingsDetailsReport(Writer).GenerateReport(new ExportOptions(ExportOptions) { StartExportOnPageNumber = PageNumber + 1 }, null);
        }

        // Write out our custom summary page.
        private void WriteSummaryPage()
        {
            // Get summaries of the data.
            var options = DbCommon.GetOptions(X9Settings.ConnectionString);
            // Retries wait 3000 ms; both summary queries share these options.
            options.WaitBetweenRetriesMs = 3000;
            Dictionary<string, object> mtd;
            Dictionary<string, object> ytd;
            using (var connection = new SqlConnection(options.ConnectionString))
            {
                connection.Open();
                // The month window runs from the 1st at 00:00:00 to the last day at 23:59:59. In a
                // 30-day month, for example, it ends on the 30th at 23:59:59.
                mtd = GetSummaries(connection, options, new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1), new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month), 23, 59, 59));
                // The year window runs from 1 January to 31 December at 23:59:59 of the current
                // year, so it includes days that have not yet happened.
                ytd = GetSummaries(connection, options, new DateTime(DateTime.Now.Year, 1, 1), new DateTime(DateTime.Now.Year, 12, DateTime.DaysInMonth(DateTime.Now.Year, 12), 23, 59, 59));
            }

            // Create the data in a reportable format.
            var rows = new List<Dictionary<string, object>> 
            {
                new Dictionary<string, object> { { "Label", "Month/Year" }, { "Monthly", DateTime.Now.ToString("MMM") }, { "Yearly", DateTime.Now.Year.ToString() }, { "Type", ReportColumnDataType.String } },
                new Dictionary<string, object> { { "Label", "Number of Items" }, { "Monthly", mtd["Items"] }, { "Yearly", ytd["Items"] }, { "Type", ReportColumnDataType.Integer } },
                new Dictionary<string, object> { { "Label", "Holds" }, { "Monthly", mtd["Holds"] }, { "Yearly", ytd["Holds"] }, { "Type", ReportColumnDataType.Integer } },
                new Dictionary<string, object> { { "Label", "Redeposits" }, { "Monthly", mtd["Redeposits"] }, { "Yearly", ytd["Redeposits"] }, { "Type", ReportColumnDataType.Integer } },
                new Dictionary<string, object> { { "Label", "Overdrawn Amount Total" }, { "Monthly", mtd["OverdrawnAmount"] }, { "Yearly", ytd["OverdrawnAmount"] }, { "Type", ReportColumnDataType.Currency } },
                new Dictionary<string, object> { { "Label", "Processing Times" }, { "Monthly", "HHHH:MM" }, { "Yearly", "HHHH:MM" }, { "Type", ReportColumnDataType.String } },
                new Dictionary<string, object> { { "Label", "Automatic" }, { "Monthly", mtd["AutomaticSec"] }, { "Yearly", ytd["AutomaticSec"] }, { "Type", ReportColumnDataType.TimeSpan } },
                new Dictionary<string, object> { { "Label", "Unmatched" }, { "Monthly", mtd["UnMatchedSec"] }, { "Yearly", ytd["UnMatchedSec"] }, { "Type", ReportColumnDataType.TimeSpan } },
                new Dictionary<string, object> { { "Label", "Research" }, { "Monthly", mtd["ResearchSec"] }, { "Yearly", ytd["ResearchSec"] }, { "Type", ReportColumnDataType.TimeSpan } },
                new Dictionary<string, object> { { "Label", "Business Default" }, { "Monthly", mtd["BusinessDefaultSec"] }, { "Yearly", ytd["BusinessDefaultSec"] }, { "Type", ReportColumnDataType.TimeSpan } },
                new Dictionary<string, object> { { "Label", "Overdrawn Accounts" }, { "Monthly", mtd["OverdrawnAccountsSec"] }, { "Yearly", ytd["OverdrawnAccountsSec"] }, { "Type", ReportColumnDataType.TimeSpan } },
                new Dictionary<string, object> { { "Label", "Security" }, { "Monthly", mtd["SecuritySec"] }, { "Yearly", ytd["SecuritySec"] }, { "Type", ReportColumnDataType.TimeSpan } },
            };
            // Sums every row typed TimeSpan, which here means the six processing-time rows; the
            // "Processing Times" heading row is typed String and is left out. For example, 120 +
            // 60 seconds gives 180. The int cast requires each *Sec value to be a SQL int; DBNull
            // or another type throws InvalidCastException.
            var mtdTotalSec = rows.Where(row => (ReportColumnDataType)row["Type"] == ReportColumnDataType.TimeSpan).Sum(row => (int)row["Monthly"]);
            var ytdTotalSec = rows.Where(row => (ReportColumnDataType)row["Type"] == ReportColumnDataType.TimeSpan).Sum(row => (int)row["Yearly"]);
            // The total row is appended after summing so it is not counted in itself.
            rows.Add(new Dictionary<string, object> { { "Label", "Total Processing Time" }, { "Monthly", mtdTotalSec }, { "Yearly", ytdTotalSec }, { "Type", ReportColumnDataType.TimeSpan } });

            // Write the report.
            WriteRowSeparator('-', false, true);
            // The header row centers all three header texts, whatever each column's own alignment
            // is.
            WriteColumnSeparator();
            WriteString(_labelColumn.HeaderText, _labelColumn.Width, _labelColumn.FillCharacter, ReportColumnAlignment.Center, _labelColumn.WrapText, 0);
            WriteColumnSeparator();
            WriteString(_monthlyColumn.HeaderText, _monthlyColumn.Width, _monthlyColumn.FillCharacter, ReportColumnAlignment.Center, _monthlyColumn.WrapText, 0);
            WriteColumnSeparator();
            WriteString(_yearlyColumn.HeaderText, _yearlyColumn.Width, _yearlyColumn.FillCharacter, ReportColumnAlignment.Center, _yearlyColumn.WrapText, 0);
            WriteColumnSeparator();
            for (var i = 0; i < rows.Count; i++)
            {
                var row = rows[i];
                // isLast is true for every row except the final one. So every row gets a '-'
                // border above it, and only the final Total Processing Time row gets an '='
                // border.
                var isLast = i < rows.Count - 1;

                if (isLast)
                {
                    WriteRowSeparator('-', true, true);
                }
                else
                {
                    WriteRowSeparator('=', true, true);
                }

                WriteColumnSeparator();
                WriteString(row[_labelColumn.FieldName], _labelColumn.Width, _labelColumn.FillCharacter, _labelColumn.Alignment, _labelColumn.WrapText, 0);
                WriteColumnSeparator();

                // The row's stored Type chooses the writer. Strings are centered and numbers are
                // right-aligned; TimeSpan rows pass raw seconds to WriteTimeSpan with the format
                // th\:mm.
                switch ((ReportColumnDataType)row["Type"])
                {
                    case ReportColumnDataType.String:
                        WriteString(row[_monthlyColumn.FieldName], _monthlyColumn.Width, _monthlyColumn.FillCharacter, ReportColumnAlignment.Center, _monthlyColumn.WrapText, 0);
                        WriteColumnSeparator();
                        WriteString(row[_yearlyColumn.FieldName], _yearlyColumn.Width, _yearlyColumn.FillCharacter, ReportColumnAlignment.Center, _yearlyColumn.WrapText, 0);
                        break;
                    case ReportColumnDataType.Integer:
                        WriteInteger(row[_monthlyColumn.FieldName], _monthlyColumn.Width, _monthlyColumn.FillCharacter, ReportColumnAlignment.Right, "N0");
                        WriteColumnSeparator();
                        WriteInteger(row[_yearlyColumn.FieldName], _yearlyColumn.Width, _yearlyColumn.FillCharacter, ReportColumnAlignment.Right, "N0");
                        break;
                    case ReportColumnDataType.Currency:
                        WriteCurrency(row[_monthlyColumn.FieldName], false, _monthlyColumn.Width, _monthlyColumn.FillCharacter, ReportColumnAlignment.Right, "C", false);
                        WriteColumnSeparator();
                        WriteCurrency(row[_yearlyColumn.FieldName], false, _yearlyColumn.Width, _yearlyColumn.FillCharacter, ReportColumnAlignment.Right, "C", false);
                        break;
                    case ReportColumnDataType.TimeSpan:
                        WriteTimeSpan(row[_monthlyColumn.FieldName], _monthlyColumn.Width, _monthlyColumn.FillCharacter, ReportColumnAlignment.Right, @"th\:mm");
                        WriteColumnSeparator();
                        WriteTimeSpan(row[_yearlyColumn.FieldName], _yearlyColumn.Width, _yearlyColumn.FillCharacter, ReportColumnAlignment.Right, @"th\:mm"); 
                        break;
                }

                WriteColumnSeparator();
            }

            // This closes the table below the final row.
            WriteRowSeparator('-', true, true);
        }

        /// <summary>
        /// Draws one border line made of '+' corners and runs of ch, each run two characters wider
        /// than its column so it also spans the padding of " | ".
        /// </summary>
        private void WriteRowSeparator(char ch = '-', bool newLineBefore = true, bool newLineAfter = true)
        {
            if (newLineBefore)
            {
                WriteNewLine(false);
            }

            Writer.Write(" ");
            // With widths 23, 25 and 25, the text is 4 + 25 + 27 + 27 = 83 characters. After the
            // leading space written above, each '+' lines up with a '|' in the data rows.
            var RowSeparatorTxt = "+" + new string(ch, (this._labelColumn.Width + 2)) + "+" + new string(ch, (this._monthlyColumn.Width + 2)) + "+" + new string(ch, (this._yearlyColumn.Width + 2)) + "+";
            
            WriteString(RowSeparatorTxt, RowSeparatorTxt.Length, ' ', ReportColumnAlignment.Left, false, 0);

            if (newLineAfter)
            {
                WriteNewLine(false);
            }
        }

        private void WriteColumnSeparator()
        {
            this.Writer.Write(" | ");
        }

        /// <summary>
        /// Reads only the first row of the summary query, storing each column under its name;
        /// DBNull values are stored as DBNull.Value. The caller must pass an open connection. The
        /// keys read in WriteSummaryPage must exist in the results, or its lookups throw
        /// KeyNotFoundException. With no row at all, the indexer below throws.
        /// </summary>
        private Dictionary<string, object> GetSummaries(SqlConnection connection, SqlOptions sqlOptions, DateTime startDate, DateTime endDate)
        {
            var retVal = new Dictionary<string, object>();

            using (var command = new SqlCommand(ReportQueries.FraudLostSavingsReportSummaryData13009, connection))
            {
                command.CommandType = CommandType.Text;
                command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", startDate));
                command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", endDate));

                using (var dataReader = SqlCommandEx.ExecuteReaderWithRetry(command, sqlOptions))
                {
                    dataReader.Read();
                    for (var i = 0; i < dataReader.FieldCount; i++)
                    {
                        var name = dataReader.GetName(i);
                        var val = dataReader[name];

                        // If two columns share a name, the later column's value is kept.
                        retVal[name] = val;
                    }
                }

                return retVal;
            }
        }
    }
}
