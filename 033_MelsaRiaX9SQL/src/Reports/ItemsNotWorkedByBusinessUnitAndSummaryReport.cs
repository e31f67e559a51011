/*
 * Defines a grouped table report of items not worked, laid out by business unit and sub queue.
 * InitReport declares four group header columns and seven detail columns, and the two SQL commands
 * supply the header rows and detail rows that the base class groups by the GroupDiscriminator
 * field. SanitizeField turns the numeric ItemStatus into a display name before the inherited
 * masking rules run. WriteGroupHeader inserts a page break whenever the business unit changes
 * between consecutive headers.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Reports
{
	public class ItemsNotWorkedByBusinessUnitAndSummaryReport : TableReportBase
	{
		/// <summary>
		/// Kept from InitReport so WriteGroupHeader can read the business unit by field name;
		/// InitReport must therefore run before any header is written.
		/// </summary>
		private ReportColumn _itemCategoryColumn;
		/// <summary>
		/// Business unit of the previous group header; it stays null until the first header is
		/// written, so the first unit never gets a leading page break.
		/// </summary>
		private object _lastItemCategoryName;

		protected override string GetReportTitle()
		{
			return "Items Not Worked by Business Unit and Summary";
		}

		protected override string GetReportId()
		{
			return "DALSANO130.03";
		}

		protected override void InitReport()
		{
			ReportWidth = 145;
			IsGroupingEnabled = true;

			_itemCategoryColumn = AddGroupHeaderColumn("Business Unit", "ItemCategoryName", ReportColumnDataType.String, 50);
			AddGroupHeaderColumn("Sub Queue", "ItemStatus", ReportColumnDataType.String, 35);
			// Header widths 50 + 35 + 24 + 35 sum to 144, inside the report width of 145.
			AddGroupHeaderColumn("Total Items", "TotalItems", ReportColumnDataType.Integer, 24);
			AddGroupHeaderColumn("Total Value", "TotalAmount", ReportColumnDataType.Currency, 35);

			AddDataColumn("Received\nDate", "ReceivedDate", ReportColumnDataType.Date, 10);
			AddDataColumn("Return Reference\nNumber", "ReturnReference", ReportColumnDataType.String, 16);
			AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 14);
			AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15);
			AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 19);
			AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String, 13);
			AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 7);
		}

		protected override string GetGroupDiscriminatorField()
		{
			return "GroupDiscriminator";
		}

		protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
		{
			return new SqlCommand(ReportQueries.ItemsNotWorkedByBusinessUnitAndSummaryReportGroupHeaders13003, connection) { CommandType = CommandType.Text };
		}

		protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
		{
			return new SqlCommand(ReportQueries.ItemsNotWorkedByBusinessUnitAndSummaryReportData13003, connection) { CommandType = CommandType.Text };
		}

		protected override object SanitizeField(string fieldName, object fieldValue)
		{
			if ("ItemStatus".Equals(fieldName))
			{
				// A null or DBNull status prints blank instead of reaching the conversion.
				if (fieldValue == null || fieldValue == DBNull.Value)
					return string.Empty;

				try
				{
					// Any value that Convert.ToInt32 rejects, such as non-numeric text, falls to
					// the catch and also prints blank.
					return ((EItemStatus)Convert.ToInt32(fieldValue)).ToDisplayString();
				}
				catch
				{
					return string.Empty;
				}
			}
			return base.SanitizeField(fieldName, fieldValue);
		}

		protected override void WriteGroupHeader(DataRow header, bool onPageBreak)
		{
			object itemCategoryName = header[_itemCategoryColumn.FieldName];

			// Business Unit should always be on its own page
			if (_lastItemCategoryName != null && _lastItemCategoryName != DBNull.Value && !_lastItemCategoryName.Equals(itemCategoryName))
			{
				WritePageBreak();
			}
			_lastItemCategoryName = itemCategoryName;

			base.WriteGroupHeader(header, onPageBreak);
		}
	}
}
