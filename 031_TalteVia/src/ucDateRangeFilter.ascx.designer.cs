using UtilityWeb;
public partial class ucDateRangeFilter
{


    protected System.Web.UI.WebControls.TextBox txtFromDate;

    protected System.Web.UI.WebControls.ImageButton imgFromDate;

    protected DJDropDownList ddlRange;

    protected RefreshButton btnRefresh;

    protected System.Web.UI.WebControls.TextBox txtToDate;

    protected System.Web.UI.WebControls.ImageButton imgToDate;

    protected ucCalendar ucCalendar1;
}
