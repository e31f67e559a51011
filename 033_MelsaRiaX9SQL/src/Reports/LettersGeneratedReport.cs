using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Table report of letters, grouped by letter type ID with counts and totals per type.
  /// </summary>
  public class LettersGeneratedReport : TableReportBase
  {
    protected override string GetReportTitle()
    {
      return "Letters Generated Report";
    }

    protected override string GetReportId()
    {
      return "DALSANO130.04";
    }

    protected override void InitReport()
    {
      // Header widths 29 + 15 + 75 = 119 characters.
      AddGroupHeaderColumn("Type", "LetterType", ReportColumnDataType.String, 29);
      AddGroupHeaderColumn("Number", "TotalItems", ReportColumnDataType.Integer, 15);
      AddGroupHeaderColumn("Value", "TotalAmount", ReportColumnDataType.Currency, 75);

      AddDataColumn("Return\nReference", "ReturnReference", ReportColumnDataType.String, 17);
      AddDataColumn("Access\nNumber", "AccessNumber", ReportColumnDataType.String, 15);
      AddDataColumn("Account", "Account", ReportColumnDataType.String, 19);
      AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 14);
      AddDataColumn("Closing\nBalance", "ClosingBalance", ReportColumnDataType.Currency, 14);
      AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 14);
      AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String, 13);
      AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 7);
    }

    protected override string GetGroupDiscriminatorField()
    {
      // The data query must sort or group by this field so each group's rows follow its header.
      return "LetterTypeID";
    }

    protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
    {
      // Header and data queries must cover the same letter types, or groups show with no rows or
      // rows with no header.
      return new SqlCommand(ReportQueries.LettersGeneratedReportGroupHeaders13004, connection) { CommandType = CommandType.Text };
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      return new SqlCommand(ReportQueries.LettersGeneratedReportData13004, connection) { CommandType = CommandType.Text };
    }
  }
}
