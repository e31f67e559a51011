namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Monthly version; only ID and title differ from the base.
  /// </summary>
  public class ItemsWorkedByEmployeeAndSummaryMonthlyReport : ItemsWorkedByEmployeeAndSummaryReportBase
  {
    protected override string GetReportId()
    {
      return "DALSANO140.01";
    }

    protected override string GetReportTitle()
    {
      return "Items Worked by Employee and Summary - Monthly";
    }
  }
}
