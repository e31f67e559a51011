using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// CSV export of first-return items. Each column reads a field of the same name from the query
  /// result, so renaming a field here needs the same change in the query.
  /// </summary>
  public class DalsanoFirstReturnReport : CsvReportBase
  {
    protected override string GetReportTitle()
    {
      return "DALSANO First Return";
    }

    protected override string GetReportId()
    {
      return "DALSANO_FIRSTRETURN";
    }

    protected override void InitReport()
    {
      AddDataColumn("Return Date", "ReturnDate", ReportColumnDataType.Date);
      AddDataColumn("Return Reference Number", "RRN", ReportColumnDataType.String);
      AddDataColumn("Access Number", "AccessNumber", ReportColumnDataType.String);
      AddDataColumn("Account Number", "AccountNumber", ReportColumnDataType.String);
      AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String);
      AddDataColumn("Member Name", "MemberName", ReportColumnDataType.String);
      AddDataColumn("Check Amount", "Amount", ReportColumnDataType.Currency).WithFormatString("F");
      AddDataColumn("Return Reason", "ReturnReason", ReportColumnDataType.String);
      // The boolean is written as 1 or 0 and then formatted with this section string, so true
      // prints "Business" and false prints "Consumer".
      AddDataColumn("Account Type", "IsBusinessAccount", ReportColumnDataType.Boolean).WithFormatString("Business;0;Consumer");
      AddDataColumn("Channel", "Channel", ReportColumnDataType.String);
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      // Status IDs 1 and 15 are passed as fixed values; the query decides how each is used.
      return new SqlCommand(ReportQueries.DalsanoFirstReturnReportData, connection)
      {
        CommandType = CommandType.Text,
        Parameters =
        {
          SqlParameterEx.CreateAsInt("@FirstReturnStatusID", 1, ParameterDirection.Input),
          SqlParameterEx.CreateAsInt("@RedepositStatusID", 15, ParameterDirection.Input),
        },
      };
    }
  }
}
