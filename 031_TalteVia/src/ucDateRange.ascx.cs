/*
 * Keeps a pair of from/to date text boxes in step with a preset range dropdown. Reset computes
 * both dates from today's date for the chosen DateRange and selects the matching dropdown item.
 * Page_Load applies the dropdown's initial preset on the first request, and a dropdown change
 * reapplies it and then raises DateSelected. FromDate and ToDate parse the text boxes on each
 * read, so callers see whatever the user last typed. Dates pass between the helpers as
 * current-culture short date strings that are parsed back with DateTime.Parse, so the round trip
 * depends on the culture staying the same within a request.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using UtilityWeb;
using System.Web.UI.WebControls;
using GaltaVia;

public class ucDateRange : System.Web.UI.UserControl
{
    #region vars

    /// <summary>
    /// Backing values for the date properties; each getter replaces its value with the parsed text
    /// whenever its box is non-empty, so a value set through the setter is returned only while the
    /// box is empty, and DateTime.MinValue if nothing was ever set.
    /// </summary>
    private DateTime _fromDate;
    private DateTime _toDate;

    protected UpdatePanel udpDateRange;
    protected DJTextBox txtFromDate;
    protected AjaxControlToolkit.CalendarExtender calFromDate;
    protected DJTextBox txtToDate;
    protected AjaxControlToolkit.CalendarExtender calToDate;
    protected DJDropDownList ddlRange;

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
        Unknown
    };

    /// <summary>
    /// Set only by CheckDates, which records the first problem found; nothing in the control clears
    /// it again.
    /// </summary>
    private string _ErrorMessage = "";

    /// <summary>
    /// Reads come from the dropdown value, so an unrecognised value reads as Unknown; writes go
    /// through Reset, which rewrites both text boxes.
    /// </summary>
    public DateRange SelectedDateRange
    {
        get { return DateRangeFromString(ddlRange.SelectedValue.ToString()); }
        set { Reset(value); }
    }

    public string ErrorMessage
    {
        get { return _ErrorMessage; }
    }

    #endregion
    #region Properties

    public DateTime FromDate
    {
        get
        {
            // An empty box is not an error and returns the last stored value; a parse failure
            // surfaces as PodiumException with a field-specific message.
            if (!string.IsNullOrEmpty(txtFromDate.Text))
            {
                try
                {
                    _fromDate = DateTime.Parse(txtFromDate.Text);
                }
                catch
                {
                    throw new PodiumException("Invalid date format in FROM Date field");
                }
            }
            return _fromDate;
        }
        set { _fromDate = value; }
    }

    public DateTime ToDate
    {
        get
        {
            if (!string.IsNullOrEmpty(txtToDate.Text))
            {
                try
                {
                    _toDate = DateTime.Parse(txtToDate.Text.ToString());
                }
                catch
                {
                    throw new PodiumException("Invalid date format in TO Date field");
                }
            }
            return _toDate;
        }
        set { _toDate = value; }
    }

    public bool FromDatePostBack
    {
        get { return txtFromDate.AutoPostBack; }
        set { txtFromDate.AutoPostBack = value; }
    }

    public bool ToDatePostBack
    {
        get { return txtToDate.AutoPostBack; }
        set { txtToDate.AutoPostBack = value; }
    }

    #endregion

    #region Reset Methods

    public void Reset()
    {
            Reset(DateRange.MonthToDate);

    }

    public void Reset(DateRange Range)
    {
            // Default end date for presets that only set a start: ToShortDateString drops the
            // 23:59:59, so the box holds just today's date. For Unknown the switch matches
            // nothing, so only this change happens and the From box and dropdown stay as they
            // were.
            txtToDate.Text = DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToShortDateString();

            switch (Range)
            {
                case DateRange.All:
                    // All starts at the configured EarliestDate and ends 99 years after today;
                    // AllToDate below starts there too but ends today.
                    DateTime Date = DateTime.Parse(Globals.ConfigValue("EarliestDate", true));
                    txtFromDate.Text = Date.ToShortDateString();
                    txtToDate.Text = DateTime.Today.AddYears(99).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All"));
                    break;

                case DateRange.AllToDate:
                    DateTime Date2 = DateTime.Parse( Globals.ConfigValue("EarliestDate", true));

                    txtFromDate.Text = Date2.ToShortDateString();
                    txtToDate.Text = DateTime.Today.ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All To Date"));
                    break;

                case DateRange.ThisMonth:
                    txtFromDate.Text = FirstDayOfCurrentMonth();
                    // Adding a month to the 1st and stepping back one second lands on the month's
                    // last day, e.g. starting from the 1st of a 30-day month the end becomes the
                    // 30th; only the date part is kept.
                    txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(1).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Month"));
                    break;

                case DateRange.ThisYear:
                    txtFromDate.Text = FirstDayOfCurrentYear();
                    txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(12).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Year"));
                    break;

                case DateRange.NextMonth:
                    // Next Month starts on the 1st of the following month, with AddMonths rolling
                    // December over into January of next year, and ends on that month's last day.
                    txtFromDate.Text = DateTime.Parse(FirstDayOfCurrentMonth()).AddMonths(1).ToShortDateString();
                    txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(1).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Month"));
                    break;

                case DateRange.NextYear:
                    txtFromDate.Text = DateTime.Parse(FirstDayOfCurrentYear()).AddMonths(12).ToShortDateString();
                    txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(12).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Year"));
                    break;

                case DateRange.Month:
                    // A rolling month ending today; AddMonths clamps the day, so on the 31st of
                    // March the start is the last day of February.
                    txtFromDate.Text = DateTime.Today.AddMonths(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month"));
                    break;

                case DateRange.MonthToDate:
                    txtFromDate.Text = FirstDayOfCurrentMonth();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month To Date"));
                    break;

                case DateRange.LastMonth:
                    DateTime dt2 = DateTime.Parse(FirstDayOfCurrentMonth()).AddMonths(-1);
                    txtFromDate.Text = dt2.ToShortDateString();
                    txtToDate.Text = dt2.AddMonths(1).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Month"));
                    break;

                case DateRange.Week:
                    txtFromDate.Text = DateTime.Today.AddDays(-7).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week"));
                    break;

                case DateRange.WeekToDate:
                    // Calc the first day of the week
                    DayOfWeek dw = DateTime.Today.DayOfWeek;
                    // Weeks start on Sunday, whose DayOfWeek value is 0, so the offset equals
                    // today's day number: on a Wednesday (3) the start moves back three days, and
                    // on a Sunday it stays today.
                    int startWeekDay = (int)DayOfWeek.Sunday;
                    int offset = (int)dw - startWeekDay;
                    txtFromDate.Text = DateTime.Today.AddDays(-offset).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week To Date"));
                    break;

                case DateRange.LastWeek:
                    // Calc the first day of the week
                    DayOfWeek dw1 = DateTime.Today.DayOfWeek;
                    int startWeekDay1 = (int)DayOfWeek.Sunday;
                    int offset1 = (int)dw1 - startWeekDay1;
                    // Last week runs from the Sunday seven days before this week's Sunday to the
                    // Saturday before it; one second before this week's Sunday midnight is
                    // Saturday 23:59:59, shown as Saturday.
                    DateTime Week1Start = DateTime.Today.AddDays(-offset1);
                    txtFromDate.Text = Week1Start.AddDays(-7).ToShortDateString();
                    txtToDate.Text = Week1Start.AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Week"));
                    break;

                case DateRange.YearToDate:
                    txtFromDate.Text = FirstDayOfCurrentYear();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Year To Date"));
                    break;

                case DateRange.LastYear:
                    // Set date range to last year.
                    DateTime year = DateTime.Parse(FirstDayOfCurrentYear()).AddYears(-1 );
                    txtFromDate.Text = year.ToShortDateString();
                    txtToDate.Text = year.AddYears(1).AddSeconds(-1).ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Year"));
                    break;

                case DateRange.Today:
                    txtFromDate.Text = DateTime.Today.ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Today"));
                    break;

                case DateRange.Yesterday:
                    txtFromDate.Text = DateTime.Today.AddDays(-1).ToShortDateString();
                    txtToDate.Text = txtFromDate.Text;
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Yesterday"));
                    break;

                case DateRange.FirstHalfMonth:
                    txtFromDate.Text = DateTime.Today.AddDays(-DateTime.Today.Day+1).ToShortDateString();

                    int month=DateTime.Today.Month;
                    // First half runs from the 1st to the 15th, or to the 14th in February.
                    int day = (month == 2 ? 14 : 15);

                    DateTime dt = new DateTime(DateTime.Today.Year, month, day, 23, 59, 59) ;
                    txtToDate.Text = dt.ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("First Half Month"));
                    break;

                case DateRange.LastHalfMonth:
                    // Last Half Month is always the second half of the previous month, whatever
                    // today's date; January steps back to December of the prior year.
                    int year2 = DateTime.Today.Year;
                    int month2 = DateTime.Today.Month;
                    if (month2 == 1)
                    {
                        month2 = 12;
                        year2--;
                    }
                    else
                        month2--;

                    //Calc Days in month
                    int dim = 31;
                    // Month length is worked out by hand, with February following the leap-year
                    // rule for year2, e.g. 29 days in a leap year.
                    if (month2 == 2)
                        dim = (DateTime.IsLeapYear(year2) ? 29 : 28);
                    else if (month2 == 9 || month2 == 4 || month2 == 6 || month2 == 11)
                        dim = 30;

                    DateTime dt1 = new DateTime(year2, month2, dim, 23, 59, 59);
                    txtToDate.Text = dt1.ToShortDateString();

                    // The second half starts on the 16th, or the 15th in February, so it picks up
                    // where First Half Month ends.
                    dim = (month2 == 2 ? 15 : 16);
                   dt1 = new DateTime(year2, month2, dim, 0, 0, 0);
                    txtFromDate.Text = dt1.ToShortDateString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Half Month"));
                    break;
            }
    }

    #endregion

    public event EventHandler DateSelected;
    /// <summary>
    /// Raises DateSelected only when a handler is attached.
    /// </summary>
    private void DateSelectedHandler()
    {
        if (DateSelected != null)
            DateSelected(this, new EventArgs());
    }

    private void DateValidator(object source, ServerValidateEventArgs args)
    {
        // Marks the value valid when DateTime.Parse accepts it in the current culture, and invalid
        // on any parse exception.
        try
        {
            DateTime dt = DateTime.Parse(args.Value);
            args.IsValid = true;
        }
        catch
        {
            args.IsValid = false;
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // Only on the first request, so dates typed or picked before a postback are not
        // overwritten by the preset.
        if (!Page.IsPostBack)
            Reset(DateRangeFromString(ddlRange.SelectedValue));
    }
    protected void ddlRange_SelectedIndexChanged(object sender, EventArgs e)
    {
        DateRange Range = DateRange.All;
        Range = DateRangeFromString(ddlRange.SelectedValue);
        // Both boxes are recalculated before DateSelected fires, so handlers reading FromDate and
        // ToDate see the new range.
        Reset(Range);
        DateSelectedHandler();
    }

    #region Validation and Utility Methods

    /// <summary>
    /// Stops at the first problem, leaving it in _ErrorMessage; an empty To box is accepted and
    /// skips the order check.
    /// </summary>
    private void CheckDates()
    {
        DateTime from;
        DateTime to;
        try
        {
            from = DateTime.Parse(txtFromDate.Text.ToString());
        }
        catch
        {
            _ErrorMessage = "From Date is not valid";
            return;
        }
        try
        {
            //User might not put a value in the To box
            if (txtToDate.Text.Length == 0)
                return;
            to = DateTime.Parse(txtToDate.Text.ToString());
        }
        catch
        {
            _ErrorMessage = "To Date is not valid";
            return;
        }
        // Compares whole days: From one day after To gives -1 and is flagged, while a gap under 24
        // hours truncates to 0 and passes.
        if (to.Subtract(from).Days < 0)
            _ErrorMessage = "FROM Date is after TO Date";
    }

    private DateRange DateRangeFromString(string DRValue)
    {
        // Matching is case-insensitive; both "all to date" and "alltodate" map to AllToDate, and
        // anything else becomes Unknown, which no case in Reset handles.
        switch (DRValue.ToLower())
        {
            case "all":
                return DateRange.All;

            case "all to date":
                return DateRange.AllToDate;

            case "alltodate":
                return DateRange.AllToDate;

            case "today":
                return DateRange.Today;

            case "yesterday":
                return DateRange.Yesterday;

            case "week":
                return DateRange.Week;

            case "last week":
                return DateRange.LastWeek;

            case "month":
                return DateRange.Month;

            case "last month":
                return DateRange.LastMonth;

            case "week to date":
                return DateRange.WeekToDate;

            case "month to date":
                return DateRange.MonthToDate;

            case "year to date":
                return DateRange.YearToDate;

            case "last year":
                return DateRange.LastYear;

            case "last half month":
                return DateRange.LastHalfMonth;

            case "first half month":
                return DateRange.FirstHalfMonth;

            case "this month":
                return DateRange.ThisMonth;

            case "this year":
                return DateRange.ThisYear;

            case "next month":
                return DateRange.NextMonth;

            case "next year":
                return DateRange.NextYear;

            default:
                return DateRange.Unknown;
        }
    }

    private string FirstDayOfCurrentMonth()
    {
        DateTime dt = DateTime.Today;
        // Stepping back Day - 1 days lands on the 1st, e.g. from the 20th back 19 days; the date
        // goes out as a current-culture short date string that callers parse again.
        dt = dt.AddDays(-dt.Day + 1);
        return string.Format("{0:d}", dt.ToShortDateString());
    }

    private string FirstDayOfCurrentYear()
    {
        DateTime dt = DateTime.Today;
        dt = dt.AddDays(-dt.Day + 1);
        // After moving to the 1st, stepping back Month - 1 months lands on January 1.
        dt = dt.AddMonths(-dt.Month + 1);
        return string.Format("{0:d}", dt.ToShortDateString());
    }

    #endregion
}
