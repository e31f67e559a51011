using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Table report of items grouped by received cash letter, with date, count and total per letter.
  /// </summary>
  public class ImageCashLetterReport : TableReportBase
  {
    protected override string GetReportTitle()
    {
      return "Image Cash Letter Report";
    }

    protected override string GetReportId()
    {
      return "DALSANO130.05";
    }

    protected override void InitReport()
    {
      // Header widths 31 + 28 + 23 + 40 = 122 characters.
      AddGroupHeaderColumn("Received Cash Letter", "CLID", ReportColumnDataType.String, 31);
      AddGroupHeaderColumn("Cash Letter Date", "CashLettersDate", ReportColumnDataType.Date, 28);
      AddGroupHeaderColumn("Number of Items", "TotalItems", ReportColumnDataType.Integer, 23);
      AddGroupHeaderColumn("Total Value", "TotalAmount", ReportColumnDataType.Currency, 40);

      AddDataColumn("Return Reference\nNumber", "ReturnReference", ReportColumnDataType.String, 17);
      AddDataColumn("FRB Sequence", "FRBSequence", ReportColumnDataType.String, 15);
      AddDataColumn("Payor Bank\nRTN", "PayorBankRTN", ReportColumnDataType.String, 12);
      AddDataColumn("Aux-ON-US", "AuxOnUs", ReportColumnDataType.String, 10);
      AddDataColumn("ONUS", "OnUs", ReportColumnDataType.String, 19);
      AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String, 13);
      AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 14);
      AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 14);
      AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 7);
    }

    protected override string GetGroupDiscriminatorField()
    {
      // The same CLID field is both the group key and a header column, so each group's header
      // shows its own cash letter ID.
      return "CLID";
    }

    protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
    {
      // Header and data queries must share the CLID values, or a group's rows would not line up
      // with its header.
      return new SqlCommand(ReportQueries.ImageCashLetterReportGroupHeaders13005, connection)
      {
        CommandType = CommandType.Text,
      };
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      return new SqlCommand(ReportQueries.ImageCashLetterReportData13005, connection) 
      {
        CommandType = CommandType.Text,
      };
    }
  }
}
