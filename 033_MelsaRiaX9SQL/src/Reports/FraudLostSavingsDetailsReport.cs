/*
 * Prints a wide, ungrouped detail list of fraud loss savings items to the TextWriter passed to its
 * constructor. Group headers come from NullDataSet because grouping is off. The seven time-span
 * columns are marked TrackTotal, but WriteColumnTotals is overridden to do nothing, so no totals
 * line is printed. GetGroupHeaderTotalsHeaderText supplies the label for that totals area.
 */
using System.Data;
using System.Data.SqlClient;
using System.IO;

namespace MelsaRia.X9SQL.Reports
{
    internal class FraudLostSavingsDetailsReport : TableReportBase
    {
        /// <summary>
        /// The writer goes straight to the base, so this report's output lands wherever the caller
        /// points it, for instance inside another report's stream.
        /// </summary>
        internal FraudLostSavingsDetailsReport(TextWriter textWriter)
            : base(textWriter)
        { }

        protected override string GetReportTitle()
        { return "Fraud Loss Savings - Details"; }

        protected override string GetReportId()
        { return "DALSANO130.09"; }

        protected override void InitReport()
        {
            // The twenty columns take 199 characters before any spacing between them, so the line
            // width is raised to 219.
            ReportWidth = 219;
            IsGroupingEnabled = false;

            AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
            AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 20);
            AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
            AddDataColumn("Access\nNumber", "AccessNumber", ReportColumnDataType.String, 15).RightAlign();
            AddDataColumn("RR", "ReturnReason", ReportColumnDataType.String, 2).RightAlign();
            AddDataColumn("Chan", "Channel", ReportColumnDataType.String, 4).RightAlign();
            AddDataColumn("Deposit\nDate", "DepositDate", ReportColumnDataType.Date, 10);
            AddDataColumn("Expected Closing\nBalance", "ExpectedClosingBalance", ReportColumnDataType.Currency, 16).RightAlign();
            AddDataColumn("Hold", "Hold", ReportColumnDataType.Boolean, 4).RightAlign();
            AddDataColumn("Redeposit", "Redeposit", ReportColumnDataType.Boolean, 9).RightAlign();
            // A zero overdrawn amount prints as blank rather than as a zero currency value.
            AddDataColumn("Overdrawn\nAmount", "OverdrawnAmount", ReportColumnDataType.Currency, 14).RightAlign().CurrencyBlankIfZero();
            AddDataColumn("Manually\nWorked", "ManuallyWorked", ReportColumnDataType.Boolean, 8).RightAlign();
            // DebitedDate is shown as a time of day only, in 6 characters.
            AddDataColumn("Debit\nTime", "DebitedDate", ReportColumnDataType.Time, 6).RightAlign();
            // Each time column from here to Total is tracked for totals, but the empty
            // WriteColumnTotals below keeps those totals from being printed.
            AddDataColumn("Automatic", "AutomaticSec", ReportColumnDataType.TimeSpan, 9).RightAlign().TrackTotal();
            AddDataColumn("Unmatched", "UnMatchedSec", ReportColumnDataType.TimeSpan, 10).RightAlign().TrackTotal();
            AddDataColumn("Research", "ResearchSec", ReportColumnDataType.TimeSpan, 9).RightAlign().TrackTotal();
            AddDataColumn("BusDef", "BusinessDefaultSec", ReportColumnDataType.TimeSpan, 7).RightAlign().TrackTotal();
            AddDataColumn("Overdrawn", "OverdrawnAccountsSec", ReportColumnDataType.TimeSpan, 10).RightAlign().TrackTotal();
            AddDataColumn("Security", "SecuritySec", ReportColumnDataType.TimeSpan, 9).RightAlign().TrackTotal();
            AddDataColumn("Total", "TotalSec", ReportColumnDataType.TimeSpan, 6).RightAlign().TrackTotal();
        }

        protected override string GetGroupDiscriminatorField()
        { return null; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.NullDataSet, connection) { CommandType = CommandType.Text };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.FraudLostSavingsReportDetailsData13009, connection) { CommandType = CommandType.Text };
        }

        /// <summary>
        /// Header text for the totals section, labelling the time-span columns as processing times.
        /// </summary>
        protected override string GetGroupHeaderTotalsHeaderText() { return "Processing Times"; }

        /// <summary>
        /// An empty body stops the base from writing the totals line for the TrackTotal columns.
        /// </summary>
        protected override void WriteColumnTotals()
        {
            // don't print totals
        }
    }
}
