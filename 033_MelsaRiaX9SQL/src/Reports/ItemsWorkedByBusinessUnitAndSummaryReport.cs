/*
 * Defines a grouped table report of items worked, with one group header per business unit showing
 * the item count and total value above the detail rows. The base class runs the header and data
 * queries and groups rows by ItemCategoryID. This class overrides neither field sanitizing nor
 * header writing, so the base behaviour applies to both.
 */
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
	public class ItemsWorkedByBusinessUnitAndSummaryReport : TableReportBase
	{
		protected override string GetReportTitle()
		{
			return "Items Worked by Business Unit and Summary";
		}

		protected override string GetReportId()
		{
			return "DALSANO130.02";
		}

		protected override void InitReport()
		{
			ReportWidth = 150;
			AddGroupHeaderColumn("For", "ItemCategoryName", ReportColumnDataType.String, 27);
			AddGroupHeaderColumn("Number of Items", "TotalItems", ReportColumnDataType.Integer, 27);
			// Header widths 27 + 27 + 75 total 129 and detail widths 16+14+15+19+13+8+15+6+35
			// total 141, both within the width of 150.
			AddGroupHeaderColumn("Total Value", "TotalAmount", ReportColumnDataType.Currency, 75);

			AddDataColumn("Return Reference\nNumber", "ReturnReference", ReportColumnDataType.String, 16);
			AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 14);
			AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15);
			AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 19);
			AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String, 13);
			AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 8);
			AddDataColumn("Last User", "LastUserName", ReportColumnDataType.String, 15);
			AddDataColumn("Time", "TimeStamp", ReportColumnDataType.Time, 6);
			// WithTextWrap returns the same column, so it chains onto AddDataColumn; Status is the
			// only wrapping column here.
			AddDataColumn("Status", "Status", ReportColumnDataType.String, 35).WithTextWrap();
		}

		protected override string GetGroupDiscriminatorField()
		{
			return "ItemCategoryID";
		}

		protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
		{
			return new SqlCommand(ReportQueries.ItemsWorkedByBusinessUnitAndSummaryReportGroupHeaders13002, connection) { CommandType = CommandType.Text };
		}

		protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
		{
			return new SqlCommand(ReportQueries.ItemsWorkedByBusinessUnitAndSummaryReportData13002, connection) { CommandType = CommandType.Text };
		}
	}
}
