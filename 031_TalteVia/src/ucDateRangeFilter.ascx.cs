/*
 * Keeps a from/to date pair in two text boxes, which can be filled from a named range in the
 * drop-down, from a pop-up calendar, or by typing. Picking a named range calls Reset, which writes
 * both boxes and the drop-down selection. Typing or picking a calendar date switches the drop-down
 * to Custom. The date properties record problems in the shared _ErrorMessage field and raise
 * NotifyParentHandler so the host page can re-read the range. Page_Load subscribes to the
 * calendar's notification on every request, because event handlers attached in code are not kept
 * across postbacks.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text.RegularExpressions;


public partial class ucDateRangeFilter : System.Web.UI.UserControl
{

    /// <summary>
    /// Holds the last message written by a date property or CheckDates. Setters clear it at their
    /// start, but getters only ever set it, so a stale message survives a later successful read.
    /// </summary>
    public string ErrorMessage
    {
        get
        {
            return _ErrorMessage;
        }
    }

    #region "Properties"
    /// <summary>
    /// Read by mapping the drop-down value through DateRangeFromString. Set by the enum name with a
    /// space before each inner capital, which must match an item value in the list.
    /// </summary>
    public DateRange SelectedDateRange
    {
        get
        {
            return DateRangeFromString(ddlRange.SelectedValue.ToString());
        }
        set
        {
            // Inserts a space wherever a lowercase letter meets an uppercase one, so MonthToDate
            // becomes "Month To Date" and Custom stays "Custom".
            ddlRange.SelectedValue = Regex.Replace(value.ToString(), "(?<=[a-z])(?=[A-Z])", " ");
        }
    }

    public DateTime? FromDateTime
    {
        // On a parse failure this getter records the message and notifies the parent before
        // returning null, so a plain read can raise the parent event.
        get
        {
            try
            {
                DateTime dt = DateTime.Parse(txtFromDate.Text.ToString());
                return dt;
            }
            catch
            {
                _ErrorMessage = "Invalid date format in FROM Date field";
                NotifyParent();
                return null;
            }
        }
        set
        {
            _ErrorMessage = "";
            try
            {
                // A null value becomes today at midnight rather than clearing the box.
                DateTime dt = (value.HasValue ? value.Value : DateTime.Today);
                // The argument is already a string, so the box receives dt.ToString(), which is
                // the date and time in the current culture.
                txtFromDate.Text = string.Format("{0:d}", dt.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in From Date field";
            }
            // The order check runs only when the value was written. It may replace the empty
            // message with the out-of-order text.
            if (_ErrorMessage.Length <= 0)
            {
                CheckDates();
            }
            // The parent is notified whether or not an error was recorded.
            NotifyParent();
        }
    }

    public string FromDate
    {
        get
        {
            try
            {
                DateTime dt = DateTime.Parse(txtFromDate.Text.ToString());
                // Returns the parsed value re-rendered by DateTime.ToString, so the text may
                // differ from what was typed. Unlike FromDateTime, a failure here records the
                // message without notifying the parent.
                return (dt.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in FROM Date field";
                return txtFromDate.Text;
            }
        }
        set
        {
            _ErrorMessage = "";
            try
            {
                DateTime dt = DateTime.Parse(value.ToString());
                txtFromDate.Text = string.Format("{0:d}", dt.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in From Date field";
                // Unparseable input leaves the box holding today's short date while the message
                // stays set. CheckDates is then skipped.
                txtFromDate.Text = DateTime.Today.ToShortDateString();
            }
            if (_ErrorMessage.Length <= 0)
            {
                CheckDates();
            }
            NotifyParent();
        }
    }

    public DateTime? ToDateTime
    {
        get
        {
            try
            {
                DateTime dt = DateTime.Parse(txtToDate.Text.ToString());
                return dt;
            }
            catch
            {
                // A bad To box is overwritten with today at 23:59:59 before null is returned, so
                // the next read parses.
                txtToDate.Text = String.Format("{0:d}", DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
                _ErrorMessage = "Invalid date format in TO Date field";
                NotifyParent();
                return null;
            }
        }
        set
        {
            _ErrorMessage = "";
            DateTime dt;
            try
            {
                dt = (value.HasValue ? value.Value : DateTime.Today);
                txtToDate.Text = string.Format("{0:d}", dt.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in To Date field";
                // This fallback is always replaced by the branch below, since reaching it means
                // the message is non-empty.
                txtToDate.Text = DateTime.Today.AddDays(1).ToShortDateString();
            }
            if (_ErrorMessage.Length > 0)
            {
                txtToDate.Text = String.Format("{0:d}", DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
            }
            else
            {
                CheckDates();
            }
            NotifyParent();
        }
    }

    public string ToDate
    {
        get
        {
            try
            {
                DateTime dt = DateTime.Parse(txtToDate.Text.ToString());
                // Parsing here only validates. The raw box text is returned unchanged, unlike
                // FromDate, which returns the re-rendered value.
                return String.Format("{0:d}", txtToDate.Text.ToString());
            }
            catch
            {
                txtToDate.Text = String.Format("{0:d}", DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
                _ErrorMessage = "Invalid date format in TO Date field";
                NotifyParent();
                return txtToDate.Text;
            }
        }
        set
        {
            _ErrorMessage = "";
            try
            {
                DateTime dt = DateTime.Parse(value.ToString());
                txtToDate.Text = string.Format("{0:d}", dt.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in To Date field";
            }

            // Any failure resets the box to the end of today. Only a good value goes on to the
            // order check.
            if (_ErrorMessage.Length > 0)
            {
                txtToDate.Text = String.Format("{0:d}", DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
            }
            else
            {
                CheckDates();
            }
            NotifyParent();
        }
    }

    public bool FromDatePostBack
    {
        get
        {
            return txtFromDate.AutoPostBack;
        }
        set
        {
            txtFromDate.AutoPostBack = value;
        }
    }

    public bool ToDatePostBack
    {
        get
        {
            return txtToDate.AutoPostBack;
        }
        set
        {
            txtToDate.AutoPostBack = value;
        }
    }


    /// <summary>
    /// True makes both boxes post back on every change and hides the refresh button. False keeps
    /// the boxes quiet and shows the button so the user submits manually.
    /// </summary>
    public void PostBack(bool OnOff)
    {
        FromDatePostBack = OnOff;
        ToDatePostBack = OnOff;
        btnRefresh.Visible = !OnOff;
    }
    #endregion

    public void Reset()
    {
        // Month To Date is the range used when none is given.
        Reset(DateRange.MonthToDate);
    }
    /// <summary>
    /// Writes the boxes directly rather than through the properties, so no order check, message
    /// reset or parent notification happens here. ddlRange_SelectedIndexChanged notifies
    /// afterwards.
    /// </summary>
    public void Reset(DateRange Range)
    {
        DayOfWeek dw = DateTime.Today.DayOfWeek;
        // DayOfWeek.Sunday is 0, so dow is the number of days since Sunday. For example, Wednesday
        // gives 3, so Week To Date starts three days back.
        Int32 dow = (int)dw - (int)DayOfWeek.Sunday;

        switch (Range)
        {
            case DateRange.All:
                {
                    txtFromDate.Text = DateTime.Today.AddYears(-10).ToString();
                    txtToDate.Text = DateTime.Today.AddYears(10).ToString();
                    // FindByValue returns null for a missing item, IndexOf then gives -1, and that
                    // index clears the selection.
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All"));
                    break;
                }
            case DateRange.AllToDate:
                {
                    txtFromDate.Text = DateTime.Today.AddYears(-10).ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All To Date"));
                    break;
                }
            case DateRange.ThisMonth:
                {
                    txtFromDate.Text = FirstDayOfCurrentMonth().ToString();
                    // The start of next month minus one second ends this month. For a date in
                    // March the end is 31 March 23:59:59.
                    txtToDate.Text = FirstDayOfCurrentMonth().AddMonths(1).AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Month"));
                    break;
                }
            case DateRange.ThisYear:
                {
                    txtFromDate.Text = FirstDayOfCurrentYear().ToString();
                    txtToDate.Text = FirstDayOfCurrentYear().AddMonths(12).AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Year"));
                    break;
                }
            case DateRange.NextMonth:
                {
                    txtFromDate.Text = FirstDayOfCurrentMonth().AddMonths(1).ToString();
                    txtToDate.Text = FirstDayOfCurrentMonth().AddMonths(2).AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Month"));
                    break;
                }
            case DateRange.NextYear:
                {
                    txtFromDate.Text = FirstDayOfCurrentYear().AddYears(1).ToString();
                    txtToDate.Text = FirstDayOfCurrentYear().AddYears(2).AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Year"));
                    break;
                }
            case DateRange.Month:
                {
                    // A rolling month from this moment a month ago up to now, including the
                    // current time of day on both ends.
                    txtFromDate.Text = DateTime.Now.AddMonths(-1).ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month"));
                    break;
                }
            case DateRange.MonthToDate:
                {
                    txtFromDate.Text = FirstDayOfCurrentMonth().ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month To Date"));
                    break;
                }
            case DateRange.LastMonth:
                {
                    txtFromDate.Text = FirstDayOfCurrentMonth().AddMonths(-1).ToString();
                    txtToDate.Text = FirstDayOfCurrentMonth().AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Month"));
                    break;
                }
            case DateRange.Week:
                {
                    // Runs from midnight seven days ago until now.
                    txtFromDate.Text = DateTime.Today.AddDays(-7).ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week"));
                    break;
                }
            case DateRange.WeekToDate:
                {
                    txtFromDate.Text = DateTime.Today.AddDays(-dow).ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week To Date"));
                    break;
                }
            case DateRange.LastWeek:
                {
                    // The previous Sunday-to-Saturday week. On Wednesday the 17th, this week's
                    // Sunday is the 14th, so the range is Sunday the 7th 00:00 to Saturday the
                    // 13th 23:59:59.
                    var dtWeek = DateTime.Today.AddDays(-dow);
                    dtWeek = dtWeek.AddDays(-7);
                    txtFromDate.Text = dtWeek.ToString();
                    dtWeek = dtWeek.AddDays(7);
                    dtWeek = dtWeek.AddSeconds(-1);
                    txtToDate.Text = dtWeek.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Week"));
                    break;
                }
            case DateRange.YearToDate:
                {
                    txtFromDate.Text = FirstDayOfCurrentYear().ToString();
                    txtToDate.Text = DateTime.Now.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Year To Date"));
                    break;
                }
            case DateRange.LastYear:
                {
                    var dtYear = FirstDayOfCurrentYear();
                    dtYear = dtYear.AddYears(-1);
                    txtFromDate.Text = dtYear.ToString();
                    // One year after last year's 1 January, minus a second, gives 31 December
                    // 23:59:59 of last year.
                    dtYear = dtYear.AddYears(1).AddSeconds(-1);
                    txtToDate.Text = dtYear.ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Year"));
                    break;
                }
            case DateRange.Today:
                {
                    txtFromDate.Text = DateTime.Today.ToString();
                    txtToDate.Text = DateTime.Today.AddDays(1).AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Today"));
                    break;
                }
            case DateRange.Yesterday:
                {
                    txtFromDate.Text = DateTime.Today.AddDays(-1).ToString();
                    txtToDate.Text = DateTime.Today.AddSeconds(-1).ToString();
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Yesterday"));
                    break;
                }
            case DateRange.FirstHalfMonth:
                {
                    // Subtracting Day-1 days lands on the 1st of the current month.
                    txtFromDate.Text = string.Format("{0:d}", DateTime.Today.AddDays(-DateTime.Today.Day + 1).ToString());
                    int month = DateTime.Today.Month;
                    // The current month ends its first half on the 15th, or on the 14th when it is
                    // February.
                    int day_of_month = (month == 2 ? 14 : 15);
                    var mydate = new DateTime(DateTime.Today.Year, month, day_of_month, 23, 59, 59);
                    txtToDate.Text = string.Format("{0:d}", mydate.ToString());
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("First Half Month"));
                    break;
                }
            case DateRange.LastHalfMonth:
                {
                    // Works on the previous month and wraps January back to December of the prior
                    // year. In January 2025 the range is 16 to 31 December 2024.
                    int year = DateTime.Today.Year;
                    int month = DateTime.Today.Month;
                    if (month == 1)
                    {
                        month = 12;
                        year--;
                    }
                    else
                    {
                        month--;
                    }
                    // This gives the last day of the target month. For example, February 2024 is a
                    // leap year and gets 29.
                    int day_of_month = 31;
                    if (month == 2)
                    {
                        day_of_month = (DateTime.IsLeapYear(year) ? 29 : 28);
                    }
                    else if (month == 9 || month == 4 || month == 6 || month == 11)
                    {
                        day_of_month = 30;
                    }

                    var mydate = new DateTime(year, month, day_of_month, 23, 59, 59);
                    txtToDate.Text = string.Format("{0:d}", mydate.ToString());
                    // The second half starts on the 15th in February and on the 16th in other
                    // months. In March 2024 that gives 15 Feb 00:00 to 29 Feb 23:59:59.
                    day_of_month = (month == 2 ? 15 : 16);
                    mydate = new DateTime(year, month, day_of_month, 00, 00, 00);

                    txtFromDate.Text = string.Format("{0:d}", mydate.ToString());
                    ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Half Month"));
                    break;
                }
        }
    }
    /// <summary>
    /// Validator-style handler that passes only when the submitted text parses as a DateTime in the
    /// current culture.
    /// </summary>
    private void DateValidator(object source, ServerValidateEventArgs args)
    {
        try
        {
            var thedate = DateTime.Parse(args.Value);
            args.IsValid = true;
        }
        catch
        {
            args.IsValid = false;
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        if (!IsPostBack)
        {
            // On the first request the boxes do not auto-post and the refresh button is shown.
            PostBack(false);
        }
        ucCalendar1.NotifyParentHandler += new EventHandler(CalendarNotification);
    }
    #region "Notification to Parent Form"
    public event EventHandler NotifyParentHandler;
    private void NotifyParent()
    {
        // Sends no event arguments. Listeners read the range and ErrorMessage back from this
        // control.
        if (NotifyParentHandler != null)
            NotifyParentHandler(this, new EventArgs());
    }

    private void CalendarNotification(object sender, EventArgs e)
    {
        // The drop-down moves to Custom first, so a named range no longer describes the boxes once
        // one date is hand-picked.
        SelectedDateRange = DateRange.Custom;
        // Any DateName other than "FR" is treated as the To date.
        if (ucCalendar1.DateName.Equals("FR"))
        {
            DateTime d = DateTime.Parse(ucCalendar1.SelectedDate);
            // Goes through the FromDate setter, which runs CheckDates and notifies the parent once
            // already.
            FromDate = new DateTime(d.Year, d.Month, d.Day, 0, 0, 0).ToString();
        }
        else
        {
            DateTime d = DateTime.Parse(ucCalendar1.SelectedDate);
            // The To date is stretched to 23:59:59 so the whole chosen day falls inside the range.
            ToDate = new DateTime(d.Year, d.Month, d.Day, 23, 59, 59).ToString();
        }
        ucCalendar1.Visible = false;
        // Clearing the message after the setter ran means ErrorMessage is empty when the parent
        // handles this second notification.
        _ErrorMessage = "";
        NotifyParent();
    }
    #endregion
    protected void imgFromDate_Click(object sender, ImageClickEventArgs e)
    {
        // The "FR" tag tells CalendarNotification which box the picked date belongs to. The
        // calendar opens on the current From text.
        ucCalendar1.DateName = "FR";
        ucCalendar1.Show(FromDate);
    }
    protected void imgToDate_Click(object sender, ImageClickEventArgs e)
    {
        ucCalendar1.DateName = "TO";
        ucCalendar1.Show(ToDate);
    }


    protected void txtFromDate_TextChanged(object sender, EventArgs e)
    {
        // Fires only when a postback occurs, either through AutoPostBack or the refresh button,
        // and marks the range as hand-edited.
        SelectedDateRange = DateRange.Custom;
    }

    protected void txtToDate_TextChanged(object sender, EventArgs e)
    {
        SelectedDateRange = DateRange.Custom;
    }
    protected void ddlRange_SelectedIndexChanged(object sender, EventArgs e)
    {
        var thedaterange = DateRange.All;

        // Overwrites the All placeholder. Unknown values map to Custom, for which Reset changes
        // nothing.
        thedaterange = DateRangeFromString(ddlRange.SelectedValue);

        this.Reset(thedaterange);
        NotifyParent();
    }

    #region "Date Validation and Conversion Functions"
    /// <summary>
    /// Only sets _ErrorMessage and never notifies. An empty To box counts as no error.
    /// </summary>
    private void CheckDates()
    {
        DateTime dfrom;
        try
        {
            dfrom = DateTime.Parse(txtFromDate.Text.ToString());
        }
        catch
        {
            _ErrorMessage = "From Date is not valid";
            return;
        }
        DateTime dto;
        try
        {
            if (txtToDate.Text.Length.Equals(0))
                return;
            dto = DateTime.Parse(txtToDate.Text.ToString());
        }
        catch
        {
            _ErrorMessage = "To Date is not valid";
            return;
        }
        // Days truncates toward zero, so a From later than To by under a day is not flagged. For
        // example, From 10:00 and To 02:00 on the same day gives -8 hours, which is 0 days.
        if (dto.Subtract(dfrom).Days < 0)
        {
            _ErrorMessage = "FROM Date is after TO Date";
        }
    }

    private DateRange DateRangeFromString(string DRValue)
    {
        // Matching is case-insensitive. Any text outside this list, including "custom" or an empty
        // string, falls to Custom.
        switch (DRValue.ToLower())
        {
            case "all":
                return DateRange.All;
            case "all to date":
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
                return DateRange.Custom;

        }
    }

    private DateTime FirstDayOfCurrentMonth()
    {
        // Midnight on the 1st of the current month. Reset builds month-relative ranges from this.
        return new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
    }
    private DateTime FirstDayOfCurrentYear()
    {
        // Midnight on 1 January of the current year, the base for the year ranges.
        return new DateTime(DateTime.Today.Year, 1, 1);
    }
    #endregion
    protected void btnRefresh_RefreshButtonClicked(object sender, System.EventArgs e)
    {
        // The parent hears about a manual refresh only when every validator on the page passed.
        if (this.Page.IsValid)
            NotifyParent();
    }

    /// <summary>
    /// Starts empty, meaning no error has been recorded yet.
    /// </summary>
    private string _ErrorMessage = string.Empty;
}
