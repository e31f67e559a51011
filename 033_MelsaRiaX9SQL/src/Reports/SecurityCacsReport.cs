using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Grouped table report of security-category items, split into completed and not completed groups
  /// per business unit.
  /// </summary>
  public class SecurityCacsReport : TableReportBase
  {
    /// <summary>
    /// Kept so the group header caption can be changed per group before the base class writes it.
    /// </summary>
    private ReportColumn _businessUnitHeaderColumn;

    protected override string GetReportTitle()
    {
      return "Security CACS";
    }

    protected override string GetReportId()
    {
      return "DALSANO130.12";
    }

    protected override void InitReport()
    {
      ReportWidth = 150;
      IsGroupingEnabled = true;

      // Header columns add up to 55 + 25 + 25 = 105 characters, inside the report width of 150.
      _businessUnitHeaderColumn = AddGroupHeaderColumn("Business Unit", "ItemCategoryName", ReportColumnDataType.String, 55);
      AddGroupHeaderColumn("Number of Items", "NumberOfItems", ReportColumnDataType.Integer, 25);
      AddGroupHeaderColumn("Total Value", "TotalValue", ReportColumnDataType.Currency, 25);

      AddDataColumn("Return\nDate", "ReturnDate", ReportColumnDataType.Date, 10);
      AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
      AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 15);
      AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
      AddDataColumn("Deposit\nAccount", "Account", ReportColumnDataType.String, 25);
      AddDataColumn("Account\nOverdrawn", "OverdrawnStatus", ReportColumnDataType.String, 9);
      AddDataColumn("Last Updated", "LastUpdated", ReportColumnDataType.Date, 17).WithFormatString("MM/dd/yyyy HH:mm");
      AddDataColumn("Completed Status", "CloseStatus", ReportColumnDataType.String, 35);
    }

    protected override string GetGroupDiscriminatorField()
    {
      return "GroupDiscriminator";
    }

    protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
    {
      // Group headers and data rows must be built with the same category and completed status, or
      // rows would not line up with their headers.
      return new SqlCommand(ReportQueries.SecurityCacsReportGroupHeaders13012, connection)
      {
        CommandType = CommandType.Text,
        Parameters =
        {
          SqlParameterEx.CreateAsInt("@SecurityCategoryID", X9Settings.RoutingRules.SecurityItemCategoryID, ParameterDirection.Input),
          SqlParameterEx.CreateAsInt("@CompletedStatusID", 10, ParameterDirection.Input)
        },
      };
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      return new SqlCommand(ReportQueries.SecurityCacsReportData13012, connection)
      {
        CommandType = CommandType.Text,
        Parameters =
        {
          SqlParameterEx.CreateAsInt("@SecurityCategoryID", X9Settings.RoutingRules.SecurityItemCategoryID, ParameterDirection.Input),
          SqlParameterEx.CreateAsInt("@CompletedStatusID", 10, ParameterDirection.Input),
        },
      };
    }

    protected override void WriteGroupHeader(DataRow header, bool onPageBreak)
    {
      // The caption is set on the shared column before each header is written, so every group,
      // including one repeated on a page break, shows its own state.
      if(Convert.ToBoolean(header["Completed"]))
      {
        _businessUnitHeaderColumn.UpdateHeaderText("Completed items for");
      }
      else
      {
        _businessUnitHeaderColumn.UpdateHeaderText("Not Completed items for");
      }

      base.WriteGroupHeader(header, onPageBreak);
    }

    protected override object SanitizeField(string fieldName, object fieldValue)
    {
      // Raw enum values are turned into one-letter flags; any other status gives null, so the cell
      // is left blank.
      if(fieldName == "OverdrawnStatus" && fieldValue != null && fieldValue != DBNull.Value) 
      {
        var overDrawnStatus = (EOverdrawnStatus)fieldValue;
        if (overDrawnStatus == EOverdrawnStatus.No)
        {
          return "N";
        }

        if (overDrawnStatus == EOverdrawnStatus.Overdrawn)
        {
          return "Y";
        }

        return null;
      }

      if(fieldName == "CloseStatus" && fieldValue != null && fieldValue != DBNull.Value) 
      {
        // Cast to the enum assumes the field holds the enum's underlying type; a different numeric
        // type would throw here.
        return ((ECloseStatus)fieldValue).ToDisplayString();
      }

      return base.SanitizeField(fieldName, fieldValue);
    }
  }
}
