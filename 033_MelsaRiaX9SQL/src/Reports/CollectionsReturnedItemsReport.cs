/*
 * Lists returned collection items grouped by Product. The group header query yields one header per
 * product, and the data query yields the item rows. The Product field named in
 * GetGroupDiscriminatorField links each row to its group, and both queries run without parameters.
 */
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
    public class CollectionsReturnedItemsReport : TableReportBase
    {
        protected override string GetReportTitle()
        { return "Collections Returned Items"; }

        protected override string GetReportId()
        { return "DALSANO130.08"; }

        protected override void InitReport()
        {
            IsGroupingEnabled = true;

            // A single 200-wide header column shows the product name above each group.
            AddGroupHeaderColumn("Product", "Product", ReportColumnDataType.String, 200);

            // The \n in a heading splits it onto two header lines.
            AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
            AddDataColumn("Payment\nDate", "PaymentDate", ReportColumnDataType.Date, 10);
            AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
            AddDataColumn("Account", "UnmaskedAccount", ReportColumnDataType.String, 25);
            AddDataColumn("Payment\nType", "PaymentType", ReportColumnDataType.String, 7);
            AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 6);
            AddDataColumn("Return\nDescription", "ReturnDescription", ReportColumnDataType.String, 14);
            AddDataColumn("Due\nDate", "DueDate", ReportColumnDataType.Date, 10);
            AddDataColumn("Delinquent", "Delinquent", ReportColumnDataType.Boolean, 10);
        }

        protected override string GetGroupDiscriminatorField()
        { return "Product"; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            // Both the header query and the data query must return a Product column, because
            // grouping compares on that field.
            return new SqlCommand(ReportQueries.CollectionsReturnedItemsReportGroupHeaders13008, connection) { CommandType = CommandType.Text };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.CollectionsReturnedItemsReportData13008, connection) { CommandType = CommandType.Text };
        }
    }
}
