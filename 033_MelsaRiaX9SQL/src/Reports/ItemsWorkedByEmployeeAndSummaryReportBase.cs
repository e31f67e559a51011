using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Per-category counts of items worked by each user, one column per review action shown on the
  /// report.
  /// </summary>
  public abstract class ItemsWorkedByEmployeeAndSummaryReportBase : TableReportBase
  {
    protected override void InitReport()
    {
      AddGroupHeaderColumn("For", "ItemCategoryName", ReportColumnDataType.String, 27);
      AddGroupHeaderColumn("Number of Items", "TotalItems", ReportColumnDataType.Integer, 27);
      AddGroupHeaderColumn("Total Value", "TotalAmount", ReportColumnDataType.Currency, 75);

      AddDataColumn("User Name", "UserName", ReportColumnDataType.String, 16);
      // Close and exception-close columns only appear when action 0 is shown, and they bracket the
      // other action columns.
      if(X9Settings.AllReviewActions.Where(a => a.ShowOnReport).Any(a => a.id == 0))
      {
        AddDataColumn("Close", "NumClosed", ReportColumnDataType.Integer, 11).RightAlign().TrackTotal();
      }
      foreach (var reviewAction in X9Settings.AllReviewActions.Where(a => a.ShowOnReport))
      {
        if(reviewAction.id != 0)
        {
          var logType = ReviewActionIdToAuditTypeId(reviewAction.id ?? 0);
          // Each action column is keyed by its audit type ID, so the query must return counts
          // under those numeric names.
          AddDataColumn(GetColumnHeaderText(reviewAction.Text), logType.ToString(), ReportColumnDataType.Integer, GetColumnWidth(reviewAction.Text)).RightAlign().TrackTotal();
        }
      }
      if (X9Settings.AllReviewActions.Where(a => a.ShowOnReport).Any(a => a.id == 0))
      {
        AddDataColumn("Exception\nClose", "NumExceptionClosed", ReportColumnDataType.Integer, 11).RightAlign().TrackTotal();
      }
      // Width is the column widths plus one separator each, e.g. 16 + 11 + 11 gives 38 + 3 = 41.
      ReportWidth = this.DataColumns.Sum(c => c.Width) + this.DataColumns.Count();
    }

    protected override string GetGroupDiscriminatorField()
    {
      return "ItemCategoryID";
    }

    protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
    {
      var sqlText = ReportQueries.ItemsWorkedByEmployeeAndSummaryReportGroupHeaders13001;
      var auditTypeIds = X9Settings.AllReviewActions.Where(a => a.ShowOnReport).Select(a => this.ReviewActionIdToAuditTypeId(a.id ?? 0));
      // IDs are spliced into the SQL text as a comma list; an empty list leaves an empty IN list.
      return new SqlCommand(sqlText.Replace("@ShowOnReportAuditTypeIDs", string.Join(",", auditTypeIds)), connection) { CommandType = CommandType.Text };
    }

    protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
    {
      var sqlText = ReportQueries.ItemsWorkedByEmployeeAndSummaryReportData13001;
      var auditTypeIds = X9Settings.AllReviewActions.Where(a => a.ShowOnReport).Select(a => this.ReviewActionIdToAuditTypeId(a.id ?? 0));

      return new SqlCommand(sqlText.Replace("@ShowOnReportAuditTypeIDs", string.Join(",", auditTypeIds)), connection) { CommandType = CommandType.Text };
    }

    protected override string GetGroupHeaderTotalsHeaderText()
    {
      return "Actions";
    }

    private string GetColumnHeaderText(string headerText)
    {
      // Header text is split over two lines at " - " or at the first space: "Send Letter" becomes
      // "Send\nLetter", width 6 + 1 = 7.
      if (headerText.Contains(" - "))
      {
        return headerText.Replace(" - ", "\n");
      }
      if (headerText.Contains(" "))
      {
        var spaceIndex = headerText.IndexOf(" ");
        return headerText.Substring(0, spaceIndex) + "\n" + headerText.Substring(spaceIndex + 1);
      }
      return headerText;
    }

    private int GetColumnWidth(string headerText)
    {
      return GetColumnHeaderText(headerText).Split('\n').Max(s => s.Length) + 1;
    }

    private int ReviewActionIdToAuditTypeId(int reviewActionId)
    {
      // Audit type is action ID + 200 (action 3 gives 203), with 14 mapped to 216 and 0 to 214.
      var auditTypeId = reviewActionId + 200;

      if(reviewActionId == 14)
        auditTypeId = 216;

      // Manipulate the audit type value for 'Close'
      if(reviewActionId == 0)
        auditTypeId = 214;

      return auditTypeId;
    }
  }
}
