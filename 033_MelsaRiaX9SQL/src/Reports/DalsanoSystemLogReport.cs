using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Flat audit log report; title, ID and the ID column depend on settings.
  /// </summary>
  public class DalsanoSystemLogReport : TableReportBase
  {
    protected override string GetReportTitle()
    {
      return X9Settings.ReportTitleForAuditReport;
    }

    protected override string GetReportId()
    {
      return X9Settings.ReportIdForAuditReport;
    }

    protected override void InitReport()
    {
      ReportWidth = 150;
      IsGroupingEnabled = false;

      AddDataColumn("Time", "Time", ReportColumnDataType.Date, 19).WithFormatString("MM/dd/yyyy HH:mm:ss");
      AddDataColumn("Action", "Action", ReportColumnDataType.String, 17);
      AddDataColumn("Type", "Type", ReportColumnDataType.String, 12);
      AddDataColumn("User", "User", ReportColumnDataType.String, 15);

      // The ID column and the query must agree on this setting, as the column reads RRN or DIN by
      // name.
      if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
      {
        AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
      }
      else
      {
        AddDataColumn("DIN", "DIN", ReportColumnDataType.String, 16);  
      }
      
      // Message takes what is left of the width: 150 - 85 = 65 characters, wrapped.
      AddDataColumn("Message", "Message", ReportColumnDataType.String, ReportWidth - 85).WithTextWrap();
    }

    protected override object SanitizeField(string fieldName, object fieldValue)
    {
      if(fieldName == "Action" && fieldValue != null && fieldValue != DBNull.Value)
      {
        // Cast assumes the field's type matches the enum's underlying type.
        return ((EAuditType) fieldValue).ToDisplayString();
      }

      if(fieldName == "Type" && fieldValue != null && fieldValue != DBNull.Value)
      {
        // The field is read as a short and widened to int before the enum cast; the shorter label
        // keeps the 12-character column narrow.
        return ((ELogType) System.Convert.ToInt32((short) fieldValue)).ToDisplayString().Replace("Item Information", "Item Info");
      }

      return base.SanitizeField(fieldName, fieldValue);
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
      if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
      {
        return new SqlCommand(ReportQueries.DalsanoSystemLogReportData13006, connection)
        {
          CommandType = CommandType.Text,
        };
      }

      return new SqlCommand(ReportQueries.SystemLogDINData, connection)
      {
        CommandType = CommandType.Text,
      };
    }
  }
}
