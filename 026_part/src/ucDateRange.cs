/*
 * A web user control that turns a named date range chosen in a drop-down into From and To date
 * text boxes, and reads those boxes back as DateTime values. Reset fills both boxes for a range
 * and selects the matching drop-down item. It runs on the first page load with the drop-down's
 * initial value, and again whenever the drop-down changes, after which DateSelected is raised. The
 * FromDate and ToDate getters parse the boxes on every read, so typed edits take precedence over
 * values assigned through the setters. Drop-down values reach the enum through
 * DateRangeFromString, which matches them case-insensitively.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using AjaxControlToolkit;
using UtilityWeb;

public class ucDateRange : System.Web.UI.UserControl {
    /// <summary>
    /// Backing values returned by FromDate and ToDate only while the matching text box is empty; a
    /// non-empty box overwrites them on each read.
    /// </summary>
    private DateTime _fromDate;
    private DateTime _toDate;
    /// <summary>
    /// Written only by CheckDates with the first problem it finds; otherwise stays empty.
    /// </summary>
    private string _ErrorMessage = "";

    protected DJTextBox txtFromDate;
    protected CalendarExtender calFromDate;
    protected DJTextBox txtToDate;
    protected CalendarExtender calToDate;
    protected DJDropDownList ddlRange;
    protected UpdatePanel udpDateRange;

    /// <summary>
    /// DateRangeFromString returns Unknown for unrecognised text; Reset has no case for it, so
    /// Unknown only sets the To box to today.
    /// </summary>
    public enum DateRange {
        All = 0,
        AllToDate = 1,
        Today = 2,
        Yesterday = 3,
        WeekToDate = 4,
        Week = 5,
        LastWeek = 6,
        LastHalfMonth = 7,
        FirstHalfMonth = 8,
        MonthToDate = 9,
        Month = 10,
        LastMonth = 11,
        YearToDate = 12,
        LastYear = 13,
        ThisMonth = 14,
        ThisYear = 15,
        NextMonth = 16,
        NextYear = 17,
        Unknown = 18,
    }

    public event EventHandler DateSelected;

    /// <summary>
    /// The setter calls Reset, which rewrites both boxes and reselects the drop-down item, so a
    /// later read returns the assigned range when the drop-down has an item with the matching
    /// value.
    /// </summary>
    public DateRange SelectedDateRange {
        get {
            return DateRangeFromString(ddlRange.SelectedValue.ToString());
        }
        set {
            Reset(value);
        }
    }

    public string ErrorMessage {
        get {
            return _ErrorMessage;
        }
    }

    public DateTime FromDate {
        get {
            // Parsed with DateTime.Parse in the current culture; a parse failure surfaces as a
            // PodiumException naming the field.
            if (!string.IsNullOrEmpty(txtFromDate.Text)) {
                try {
                    _fromDate = DateTime.Parse(txtFromDate.Text);
                }
                catch {
                    throw new PodiumException("Invalid date format in FROM Date field");
                }
            }
            return _fromDate;
        }
        set {
            _fromDate = value;
        }
    }

    public DateTime ToDate {
        get {
            if (!string.IsNullOrEmpty(txtToDate.Text)) {
                try {
                    _toDate = DateTime.Parse(txtToDate.Text.ToString());
                }
                catch {
                    throw new PodiumException("Invalid date format in TO Date field");
                }
            }
            return _toDate;
        }
        set {
            _toDate = value;
        }
    }

    /// <summary>
    /// Passes straight through to the text box's AutoPostBack, so a change to the box posts the
    /// page back immediately.
    /// </summary>
    public bool FromDatePostBack {
        get {
            return txtFromDate.AutoPostBack;
        }
        set {
            txtFromDate.AutoPostBack = value;
        }
    }

    public bool ToDatePostBack {
        get {
            return txtToDate.AutoPostBack;
        }
        set {
            txtToDate.AutoPostBack = value;
        }
    }

    public void Reset() {
        // MonthToDate is the default range.
        Reset(DateRange.MonthToDate);
    }

    public void Reset(DateRange Range) {
        // Default To date for every case that does not set it (Month, MonthToDate, Week,
        // WeekToDate, YearToDate, Today). ToShortDateString keeps only the date, so the added
        // end-of-day time does not show in the text.
        txtToDate.Text = DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToShortDateString();
        // DayOfWeek counts from Sunday = 0, so subtracting it lands on this week's Sunday; on a
        // Wednesday (3) the week starts three days back.
        int dayOfWeek = (int)DateTime.Today.DayOfWeek;
        DateTime date;
        int year, month, day;

        switch (Range) {
            case DateRange.All:
                // The earliest selectable date comes from the EarliestDate config value and must
                // parse as a date.
                txtFromDate.Text = DateTime.Parse(GaltaVia.Globals.ConfigValue("EarliestDate", true)).ToShortDateString();
                // All reaches 99 years past today.
                txtToDate.Text = DateTime.Today.AddYears(99).ToShortDateString();
                // FindByValue finds the drop-down item by its value text; with no match IndexOf
                // yields -1.
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All"));
                break;
            case DateRange.AllToDate:
                txtFromDate.Text = DateTime.Parse(GaltaVia.Globals.ConfigValue("EarliestDate", true)).ToShortDateString();
                txtToDate.Text = DateTime.Today.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All To Date"));
                break;
            case DateRange.ThisMonth:
                txtFromDate.Text = FirstDayOfCurrentMonth();
                // First of the month plus one month minus one second is the month's last day; 1
                // March gives 31 March 23:59:59, shown as 31 March.
                txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(1).AddSeconds(-1).ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Month"));
                break;
            case DateRange.ThisYear:
                txtFromDate.Text = FirstDayOfCurrentYear();
                txtToDate.Text = DateTime.Parse(txtFromDate.Text).AddMonths(12).AddSeconds(-1).ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Year"));
                break;
            case DateRange.NextMonth:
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
                // A rolling month back from today; AddMonths clamps the day, so from 31 March it
                // starts on the last day of February.
                txtFromDate.Text = DateTime.Today.AddMonths(-1).ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month"));
                break;
            case DateRange.MonthToDate:
                txtFromDate.Text = FirstDayOfCurrentMonth();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month To Date"));
                break;
            case DateRange.LastMonth:
                // From today in January 2024 this gives 1 December 2023 through 31 December 2023.
                date = DateTime.Parse(FirstDayOfCurrentMonth()).AddMonths(-1);
                txtFromDate.Text = date.ToShortDateString();
                date = date.AddMonths(1).AddSeconds(-1);
                txtToDate.Text = date.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Month"));
                break;
            case DateRange.Week:
                txtFromDate.Text = DateTime.Today.AddDays(-7).ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week"));
                break;
            case DateRange.WeekToDate:
                txtFromDate.Text = DateTime.Today.AddDays(-dayOfWeek).ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week To Date"));
                break;
            case DateRange.LastWeek:
                // Starts on the Sunday seven days before this week's Sunday and ends on the
                // following Saturday.
                date = DateTime.Today.AddDays(-dayOfWeek).AddDays(-7);
                txtFromDate.Text = date.ToShortDateString();
                date = date.AddDays(7).AddSeconds(-1);
                txtToDate.Text = date.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Week"));
                break;
            case DateRange.YearToDate:
                txtFromDate.Text = FirstDayOfCurrentYear();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Year To Date"));
                break;
            case DateRange.LastYear:
                date = DateTime.Parse(FirstDayOfCurrentYear()).AddYears(-1);
                txtFromDate.Text = date.ToShortDateString();
                date = date.AddYears(1).AddSeconds(-1);
                txtToDate.Text = date.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Year"));
                break;
            case DateRange.Today:
                txtFromDate.Text = DateTime.Today.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Today"));
                break;
            case DateRange.Yesterday:
                txtFromDate.Text = DateTime.Today.AddDays(-1).ToShortDateString();
                // Yesterday uses the same day for both boxes.
                txtToDate.Text = txtFromDate.Text;
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Yesterday"));
                break;
            case DateRange.FirstHalfMonth:
                // From the first of the current month to the 15th, or the 14th in February.
                txtFromDate.Text = DateTime.Today.AddDays(-DateTime.Today.Day + 1).ToShortDateString();
                month = DateTime.Today.Month;
                day = month == 2 ? 14 : 15;
                year = DateTime.Today.Year;
                date = new DateTime(year, month, day, 23, 59, 59);
                txtToDate.Text = date.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("First Half Month"));
                break;
            // Second half of the previous month, stepping back a year in January. In March 2024
            // this gives 15 to 29 February; in January 2025, 16 to 31 December 2024.
            case DateRange.LastHalfMonth:
                year = DateTime.Today.Year;
                month = DateTime.Today.Month;
                if (month == 1) {
                    month = 12;
                    year--;
                }
                else {
                    month--;
                }
                // Month length: February follows the leap-year rule, April, June, September and
                // November have 30 days, and the rest have 31.
                day = 31;
                if (month == 2) {
                    day = DateTime.IsLeapYear(year) ? 29 : 28;
                }
                else if (month == 9 || month == 4 || month == 6 || month == 11) {
                    day = 30;
                }
                date = new DateTime(year, month, day, 23, 59, 59);
                txtToDate.Text = date.ToShortDateString();
                day = month == 2 ? 15 : 16;
                date = new DateTime(year, month, day, 0, 0, 0);
                txtFromDate.Text = date.ToShortDateString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Half Month"));
                break;
        }
    }

    /// <summary>
    /// Raises DateSelected only when it has subscribers.
    /// </summary>
    private void DateSelectedHandler() {
        if (DateSelected != null) {
            DateSelected(this, new EventArgs());
        }
    }

    /// <summary>
    /// Marks the value valid exactly when DateTime.Parse accepts it.
    /// </summary>
    private void DateValidator(object source, ServerValidateEventArgs args) {
        try {
            DateTime.Parse(args.Value);
            args.IsValid = true;
        }
        catch {
            args.IsValid = false;
        }
    }

    protected void Page_Load(object sender, EventArgs e) {
        // Only on the first request, so postbacks do not overwrite dates the user typed.
        if (!Page.IsPostBack) {
            Reset(DateRangeFromString(ddlRange.SelectedValue));
        }
    }

    protected void ddlRange_SelectedIndexChanged(object sender, EventArgs e) {
        DateRange range = DateRangeFromString(ddlRange.SelectedValue);
        // Reset runs before the event is raised, so handlers reading FromDate and ToDate see the
        // new range.
        Reset(range);
        DateSelectedHandler();
    }

    /// <summary>
    /// Stops at the first problem: an unparseable From date, an empty To date (no comparison is
    /// made), or an unparseable To date. A negative whole-day difference means the To date is
    /// before the From date.
    /// </summary>
    private void CheckDates() {
        DateTime fromDate;
        try {
            fromDate = DateTime.Parse(txtFromDate.Text.ToString());
        }
        catch {
            _ErrorMessage = "From Date is not valid";
            return;
        }
        DateTime toDate;
        try {
            if (txtToDate.Text.Length == 0) {
                return;
            }
            toDate = DateTime.Parse(txtToDate.Text.ToString());
        }
        catch {
            _ErrorMessage = "To Date is not valid";
            return;
        }
        if (toDate.Subtract(fromDate).Days < 0) {
            _ErrorMessage = "FROM Date is after TO Date";
        }
    }

    private DateRange DateRangeFromString(string DRValue) {
        // Lower-casing makes matching case-insensitive. "all to date" and "alltodate" both map to
        // AllToDate, and any other text maps to Unknown.
        switch (DRValue.ToLower()) {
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

    /// <summary>
    /// Moves back Day - 1 days; on the 17th it steps back 16 days to the 1st. Returns
    /// current-culture short date text, which callers parse back with DateTime.Parse.
    /// </summary>
    private string FirstDayOfCurrentMonth() {
        DateTime date = DateTime.Today;
        date = date.AddDays(-date.Day + 1);
        return string.Format("{0:d}", date.ToShortDateString());
    }

    private string FirstDayOfCurrentYear() {
        DateTime date = DateTime.Today;
        date = date.AddDays(-date.Day + 1);
        // After moving to the first of the month, steps back Month - 1 months to reach 1 January.
        date = date.AddMonths(-date.Month + 1);
        return string.Format("{0:d}", date.ToShortDateString());
    }
}
