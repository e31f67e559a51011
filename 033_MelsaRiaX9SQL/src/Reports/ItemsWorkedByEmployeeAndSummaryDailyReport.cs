namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Daily version; only ID and title differ from the base.
  /// </summary>
  public class ItemsWorkedByEmployeeAndSummaryDailyReport : ItemsWorkedByEmployeeAndSummaryReportBase
  {
    protected override string GetReportId()
    {
      return "DALSANO130.01";
    }

    protected override string GetReportTitle()
    {
      return "Items Worked by Employee and Summary - Daily";
    }
  }
}
