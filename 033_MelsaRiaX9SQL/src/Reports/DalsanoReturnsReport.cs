using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Flat table report of returns with no grouping.
  /// </summary>
  public class DalsanoReturnsReport : TableReportBase
  {
    protected override string GetReportTitle()
    {
      return "DALSANO Returns";
    }

    protected override string GetReportId()
    {
      return "DALSANO130.11";
    }

    protected override void InitReport()
    {
      // With grouping off, the discriminator is null and the header query returns no data.
      IsGroupingEnabled = false;

      AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
      AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 25);
      AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
      // A narrow column of 7 characters, right-aligned, so short reason codes line up.
      AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 7).RightAlign();
      AddDataColumn("Return\nDescription", "ReturnDescription", ReportColumnDataType.String, 14);
    }

    protected override string GetGroupDiscriminatorField()
    {
      return null;
    }

    protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
    {
      return new SqlCommand(ReportQueries.NullDataSet, connection) { CommandType = CommandType.Text };
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      // Audit type 128 and log type 4 are fixed filters; the category ID comes from the routing
      // rules setting.
      return new SqlCommand(ReportQueries.DalsanoReturnsReportData13011, connection)
      {
        CommandType = CommandType.Text,
        Parameters =
        {
           SqlParameterEx.CreateAsInt("@UpdateBusinessUnitAuditTypeID", 128, ParameterDirection.Input),
           SqlParameterEx.CreateAsInt("@ItemInformationLogTypeID", 4, ParameterDirection.Input),
           SqlParameterEx.CreateAsInt("@LcrCategoryId", X9Settings.RoutingRules.LoanCollectionItemCategoryID, ParameterDirection.Input),
        },
      };
    }
  }
}
