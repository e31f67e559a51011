using UtilityWeb;
public partial class ucDateRangeFilter
{
    public enum DateRange
    {
        All,
        AllToDate,
        Today,
        Yesterday,
        WeekToDate,
        Week,
        LastWeek,
        LastHalfMonth,
        FirstHalfMonth,
        MonthToDate,
        Month,
        LastMonth,
        YearToDate,
        LastYear,
        ThisMonth,
        ThisYear,
        NextMonth,
        NextYear,
        Custom
    }


    protected System.Web.UI.WebControls.TextBox txtFromDate;

    protected System.Web.UI.WebControls.ImageButton imgFromDate;

    protected DJDropDownList ddlRange;

    protected RefreshButton btnRefresh;

    protected System.Web.UI.WebControls.TextBox txtToDate;

    protected System.Web.UI.WebControls.ImageButton imgToDate;

    protected ucCalendar ucCalendar1;
}
