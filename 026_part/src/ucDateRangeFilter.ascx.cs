/*
 * Lets a page pick a date range, either from a dropdown of named ranges or by typing or
 * calendar-picking the From and To dates, and reports changes to its parent through the
 * NotifyParentHandler event. Choosing a dropdown entry runs Reset, which fills both text boxes and
 * reselects the entry. Editing a box or picking a calendar date switches the dropdown to Custom.
 * The text boxes are the only store of the dates: the From/To properties parse them on every read
 * and write them on every set. The setters clear ErrorMessage, run CheckDates to flag a From later
 * than To, and then notify the parent; reads that fail to parse also set ErrorMessage.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class ucDateRangeFilter : System.Web.UI.UserControl
{
    /// <summary>
    /// Holds the latest validation message, and empty means no error. Setters clear it first; parse
    /// failures in setters, in some getters and in CheckDates fill it.
    /// </summary>
    private string _ErrorMessage = "";

    /// <summary>
    /// Predefined selection of date ranges
    /// </summary>
    public enum DateRange
    {
        All,
        AllToDate,
        Today, Yesterday, WeekToDate, Week, LastWeek, LastHalfMonth, FirstHalfMonth, MonthToDate, Month, LastMonth, YearToDate, LastYear, ThisMonth, ThisYear, NextMonth, NextYear,
        /// <summary>
        /// Custom has no case in Reset, so selecting it leaves the typed dates as they are; it is
        /// also what DateRangeFromString returns for any value it does not recognise.
        /// </summary>
        Custom
    }

    /// <summary>
    /// Get or Set the selected date range.  Setting by this property will 
    /// populate the From and To date assocated with the date range enum 
    /// selected
    /// </summary>
    public DateRange SelectedDateRange
    {
        // Maps the dropdown's current value text back to the enum, so an unrecognised value reads
        // as Custom.
        get { return this.DateRangeFromString(this.ddlRange.SelectedValue); }
        // Assigns the enum name with spaces between words (for example "Month To Date") as the
        // dropdown value, matching the values DateRangeFromString maps back; the list's All To
        // Date item has the value AllToDate, the value Reset selects.
        set { ddlRange.SelectedValue = value == DateRange.AllToDate ? value.ToString() : System.Text.RegularExpressions.Regex.Replace(value.ToString(), "\\B([A-Z])", " $1"); }
    }

    /// <summary>
    /// Validation message for the filter
    /// </summary>
    public string ErrorMessage
    {
        // Read-only to callers; it reflects only the most recent setter, failed read or date
        // check.
        get { return _ErrorMessage; }

    }

    /// <summary>
    /// From date as datetime
    /// </summary>
    public DateTime? FromDateTime
    {
        // Parses the From box on every read. On failure it sets ErrorMessage, notifies the parent
        // and returns null, and the box text is left as it was.
        get
        {
            DateTime dtFrom;

            try
            {
                dtFrom = DateTime.Parse(txtFromDate.Text);
                return (dtFrom);
            }
            catch
            {
                _ErrorMessage = "Invalid date format in FROM Date field";
                NotifyParent();
                return null;
            }
        }
        // A null value writes today's date. CheckDates runs only when writing the box succeeded,
        // and the parent is notified either way.
        set
        {
            _ErrorMessage = "";

            try
            {
                DateTime DateToSet;
                DateToSet = value.HasValue ? value.Value : DateTime.Today;
                txtFromDate.Text =
                    string.Format("{0:" + "d" + "}", DateToSet.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in From Date field";
            }

            if (_ErrorMessage.Length <= 0)
            {
                CheckDates();
            }

            NotifyParent();
        }
    }

    /// <summary>
    /// From date as string
    /// </summary>
    public string FromDate
    {
        // Unlike FromDateTime, a parse failure here sets ErrorMessage without notifying the parent
        // and returns the raw box text, so callers always get a string.
        get
        {
            DateTime dtFrom;
            try
            {
                dtFrom = DateTime.Parse(txtFromDate.Text);
                return (dtFrom.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in FROM Date field";
                return (txtFromDate.Text);
            }
        }

        // Accepts any string DateTime.Parse understands. On failure the box is reset to today's
        // short date and CheckDates is skipped, so ErrorMessage keeps the format message.
        set
        {
            _ErrorMessage = "";

            try
            {
                DateTime DateToSet;
                DateToSet = DateTime.Parse(value.ToString());
                txtFromDate.Text =
                    string.Format("{0:" + "d" + "}", DateToSet.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in From Date field";
                txtFromDate.Text = DateTime.Today.ToShortDateString();
            }

            if (_ErrorMessage.Length <= 0)
            {
                CheckDates();
            }

            NotifyParent();
        }
    }

    /// <summary>
    /// To date as datetime
    /// </summary>
    public DateTime? ToDateTime
    {
        // On a parse failure the To box is overwritten with today at 23:59:59, so the next read
        // succeeds; this read still notifies the parent and returns null.
        get
        {
            DateTime dtTo;

            try
            {
                dtTo = DateTime.Parse(txtToDate.Text);
                return (dtTo);
            }
            catch
            {
                txtToDate.Text =
                    string.Format(
                        "{0:" + "d" + "}",
                        DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
                _ErrorMessage = "Invalid date format in TO Date field";
                NotifyParent();
                return null;
            }
        }
        // A null value writes today. If writing fails, the box ends up at today 23:59:59 and
        // CheckDates is skipped.
        set
        {
            _ErrorMessage = "";

            try
            {
                DateTime DateToSet;
                DateToSet = value.HasValue ? value.Value : DateTime.Today;
                txtToDate.Text =
                    string.Format("{0:" + "d" + "}", DateToSet.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in To Date field";
                txtToDate.Text = DateTime.Today.AddDays(1).ToShortDateString();
            }

            if (_ErrorMessage.Length > 0)
            {
                txtToDate.Text =
                    string.Format(
                        "{0:" + "d" + "}",
                        DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());

            }
            else
            {
                CheckDates();
            }

            NotifyParent();
        }
    }

    /// <summary>
    /// To date as string
    /// </summary>
    public string ToDate
    {
        // Parses only to validate: on success the box text itself is returned, not a reformatted
        // date.
        get
        {
            try
            {
                DateTime dtTo = DateTime.Parse(txtToDate.Text);
                return string.Format("{0:" + "d" + "}", txtToDate.Text);
            }
            catch
            {
                // Same recovery as ToDateTime: the bad text is replaced with today's end of day,
                // the error is flagged and the parent notified, and then the replacement text is
                // returned.
                txtToDate.Text =
                    string.Format(
                        "{0:" + "d" + "}",
                        DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
                _ErrorMessage = "Invalid date format in TO Date field";
                NotifyParent();
                return (txtToDate.Text);
            }
        }
        // A parse failure leaves the box at today 23:59:59 with the format message. Otherwise
        // CheckDates compares the new To against the current From box.
        set
        {
            _ErrorMessage = "";

            try
            {
                DateTime dtTo = DateTime.Parse(value.ToString());
                txtToDate.Text = string.Format("{0:" + "d" + "}", dtTo.ToString());
            }
            catch
            {
                _ErrorMessage = "Invalid date format in To Date field";
            }

            if (_ErrorMessage.Length > 0)
            {
                txtToDate.Text =
                    string.Format(
                        "{0:" + "d" + "}",
                        DateTime.Today.AddHours(23).AddMinutes(59).AddSeconds(59).ToString());
            }
            else
            {
                CheckDates();
            }

            NotifyParent();

        }
    }

    /// <summary>
    /// Indicates if From Date triggers a form post back.  This is normally
    /// disabled if the refresh button is on.  When it is turned off, the
    /// user will be notified to press refresh as appropriate.
    /// </summary>
    public bool FromDatePostBack
    {
        get
        {
            // Maps straight onto the text box's AutoPostBack, so when it is true each edit posts
            // back at once and raises txtFromDate_TextChanged.
            return this.txtFromDate.AutoPostBack;
        }
        set
        {
            this.txtFromDate.AutoPostBack = value;
        }
    }

    /// <summary>
    /// Indicates if To Date triggers a form post back.  This is normally
    /// disabled if the refresh button is on.  When it is turned off, the
    /// user will be notified to press refresh as appropriate.
    /// </summary>
    public bool ToDatePostBack
    {
        get
        {
            return this.txtToDate.AutoPostBack;
        }
        set
        {
            this.txtToDate.AutoPostBack = value;
        }
    }

    /// <summary>
    /// Turns on and off the postback sub menus
    /// </summary>
    /// <param name="OnOff">Postback state</param>
    public void PostBack(Boolean OnOff)
    {
        // Both boxes share one setting. The refresh button is shown only when automatic postback
        // is off, so only one way to apply edits is offered at a time.
        FromDatePostBack = OnOff;
        ToDatePostBack = OnOff;
        this.btnRefresh.Visible = !OnOff;
    }

    /// <summary>
    /// Resets the date range back to default or the selected range.
    /// </summary>
    public void Reset()
    {
        // MonthToDate is the default range.
        Reset(DateRange.MonthToDate);
    }

    /// <summary>
    /// Resets the date range back for the given range.
    /// </summary>
    /// <param name="Range">If an unknown range is given, nothing is changed</param>
    public void Reset(DateRange Range)
    {
        // Sunday is 0 and Saturday 6, so subtracting this from today lands on the most recent
        // Sunday, or on today itself when today is a Sunday.
        DayOfWeek tempDayOfWeek = DateTime.Today.DayOfWeek;
        int intDayOfWeek = (int)tempDayOfWeek; // get sunday=0, saturday=6

        switch (Range)
        {
            // Spans ten years before today to ten years after it.
            case DateRange.All:
                txtFromDate.Text = DateTime.Today.AddYears(-10).ToString();
                txtToDate.Text = DateTime.Today.AddYears(10).ToString();
                // Each case reselects its dropdown item by value. These values are the spaced
                // display names, except for All and AllToDate.
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("All"));
                break;

            case DateRange.AllToDate:
                txtFromDate.Text = DateTime.Today.AddYears(-10).ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("AllToDate"));
                break;

            // Adding a month to the first and stepping back one second lands on the month's last
            // second; in March this gives 1 March 00:00:00 to 31 March 23:59:59.
            case DateRange.ThisMonth:
                txtFromDate.Text = this.FirstDayOfCurrentMonth().ToString();
                txtToDate.Text = this.FirstDayOfCurrentMonth().AddMonths(1).AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Month"));
                break;

            case DateRange.ThisYear:
                txtFromDate.Text = this.FirstDayOfCurrentYear().ToString();
                txtToDate.Text = this.FirstDayOfCurrentYear().AddMonths(12).AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("This Year"));
                break;

            // In March this gives 1 April 00:00:00 to 30 April 23:59:59.
            case DateRange.NextMonth:
                txtFromDate.Text = this.FirstDayOfCurrentMonth().AddMonths(1).ToString();
                txtToDate.Text = this.FirstDayOfCurrentMonth().AddMonths(2).AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Month"));
                break;

            case DateRange.NextYear:
                txtFromDate.Text = this.FirstDayOfCurrentYear().AddYears(1).ToString();
                txtToDate.Text = this.FirstDayOfCurrentYear().AddYears(2).AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Next Year"));
                break;

            // Month and Week are rolling periods that end now, while the ...ToDate cases start at
            // a calendar boundary.
            case DateRange.Month:
                txtFromDate.Text = DateTime.Now.AddMonths(-1).ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month"));
                break;

            case DateRange.MonthToDate:
                txtFromDate.Text = this.FirstDayOfCurrentMonth().ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Month To Date"));
                break;

            case DateRange.LastMonth:
                txtFromDate.Text = this.FirstDayOfCurrentMonth().AddMonths(-1).ToString();
                txtToDate.Text = this.FirstDayOfCurrentMonth().AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Month"));
                break;

            case DateRange.Week:
                txtFromDate.Text = DateTime.Today.AddDays(-7).ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week"));
                break;

            // On a Wednesday (3) this starts at today minus 3 days, the Sunday at midnight, and
            // runs to now.
            case DateRange.WeekToDate:
                txtFromDate.Text = DateTime.Today.AddDays(0 - intDayOfWeek).ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Week To Date"));
                break;

            // Starts on the Sunday before the current week's Sunday and ends one second before the
            // current week's Sunday, at Saturday 23:59:59.
            case DateRange.LastWeek:
                DateTime d = DateTime.Today.AddDays(0 - intDayOfWeek).AddDays(-7);
                txtFromDate.Text = d.ToString();
                d = d.AddDays(7).AddSeconds(-1);
                txtToDate.Text = d.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Week"));
                break;

            case DateRange.YearToDate:
                txtFromDate.Text = this.FirstDayOfCurrentYear().ToString();
                txtToDate.Text = DateTime.Now.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Year To Date"));
                break;

            case DateRange.LastYear:
                // Reuses d from the LastWeek case, because a variable declared in one case is in
                // scope for the whole switch.
                d = this.FirstDayOfCurrentYear().AddYears(-1);
                txtFromDate.Text = d.ToString();
                d = d.AddYears(1).AddSeconds(-1);
                txtToDate.Text = d.ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Year"));
                break;

            // From 00:00:00 to 23:59:59 today.
            case DateRange.Today:
                txtFromDate.Text = DateTime.Today.ToString();
                txtToDate.Text = DateTime.Today.AddDays(1).AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Today"));
                break;

            case DateRange.Yesterday:
                txtFromDate.Text = DateTime.Today.AddDays(-1).ToString();
                txtToDate.Text = DateTime.Today.AddSeconds(-1).ToString();
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Yesterday"));
                break;

            case DateRange.FirstHalfMonth:
                // Today minus (Day - 1) days is the first of the month; on the 20th that is 19
                // days back.
                txtFromDate.Text = string.Format("{0:" + "d" + "}", DateTime.Today.AddDays(-DateTime.Today.Day + 1).ToString());

                int vMonth = DateTime.Today.Month;
                int vDay;
                // The range ends on the 15th, or on the 14th in February, at 23:59:59.
                if (vMonth == 2)
                {
                    vDay = 14;
                }
                else
                {
                    vDay = 15;
                }

                d = new DateTime(DateTime.Today.Year, vMonth, vDay, 23, 59, 59);
                txtToDate.Text = string.Format("{0:" + "d" + "}", d.ToString());
                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("First Half Month"));
                break;

            case DateRange.LastHalfMonth:

                // Works on the previous month, wrapping January back to December of the prior
                // year.
                int previousYear = DateTime.Today.Year;
                int previousMonth = DateTime.Today.Month;
                if (previousMonth == 1)
                {
                    previousMonth = 12;
                    previousYear--;
                }
                else
                {
                    previousMonth--;
                }

                // The month's last day is worked out by hand, and February follows the leap-year
                // rule.
                vDay = 31;
                if (previousMonth == 2)
                {
                    vDay = DateTime.IsLeapYear(previousYear) ? 29 : 28;
                }
                else if (previousMonth == 9 || previousMonth == 4 || previousMonth == 6 || previousMonth == 11)
                {
                    vDay = 30;
                }

                d = new DateTime(previousYear, previousMonth, vDay, 23, 59, 59);
                txtToDate.Text = string.Format("{0:" + "d" + "}", d.ToString());

                // The second half starts on the 16th, or on the 15th in February. On 10 March 2024
                // this gives 15 Feb 2024 00:00:00 to 29 Feb 2024 23:59:59; on 5 January 2025 it
                // gives 16 Dec 2024 to 31 Dec 2024.
                vDay = previousMonth == 2 ? 15 : 16;
                d = new DateTime(previousYear, previousMonth, vDay, 0, 0, 0);
                txtFromDate.Text = string.Format("{0:" + "d" + "}", d.ToString());

                ddlRange.SelectedIndex = ddlRange.Items.IndexOf(ddlRange.Items.FindByValue("Last Half Month"));
                break;

            default:
                // Custom and any other value leave the boxes and the dropdown untouched.
                return;
        }
    }

    /// <summary>
    /// Validates user input that it is in a date format that is recognizable
    /// by the server
    /// </summary>
    /// <param name="source">Not Used</param>
    /// <param name="args">Check Date Argument</param>
    private void DateValidator(object source, ServerValidateEventArgs args)
    {

        // Accepts any value DateTime.Parse takes in the current culture. Only the validity flag is
        // set, and nothing is written to the boxes.
        try
        {
            DateTime.Parse(args.Value);
            args.IsValid = true;
        }
        catch
        {
            args.IsValid = false;
        }

    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // On the first request only, the refresh button is shown and the boxes do not post back
        // automatically; later loads do not reapply this.
        if (IsPostBack == false)
        {
            this.PostBack(false);
        }
        // Event subscriptions do not last between requests, so the calendar handler is attached on
        // every load, postbacks included.
        ucCalendar1.NotifyParentHandler += new EventHandler(this.CalendarNotification);
    }

    public event EventHandler NotifyParentHandler;

    private void NotifyParent()
    {
        // Raises the event only when something has subscribed to it.
        if (NotifyParentHandler != null)
        {
            NotifyParentHandler(this, new EventArgs());
        }
    }

    private void CalendarNotification(object sender, EventArgs e)
    {
        // Any calendar pick turns the range into Custom before the chosen date is written.
        this.SelectedDateRange = DateRange.Custom;

        // The image click that opened the calendar set DateName to FR or TO; anything other than
        // FR is treated as the To date.
        if (ucCalendar1.DateName.Equals("FR"))
        {
            DateTime dtFrom = DateTime.Parse(ucCalendar1.SelectedDate);
            // From is set to midnight and To to 23:59:59, so a picked day covers the whole day.
            this.FromDate = new DateTime(dtFrom.Year, dtFrom.Month, dtFrom.Day, 0, 0, 0).ToString();
        }
        else
        {
            DateTime dtTo = DateTime.Parse(ucCalendar1.SelectedDate);
            this.ToDate = new DateTime(dtTo.Year, dtTo.Month, dtTo.Day, 23, 59, 59).ToString();
        }
        ucCalendar1.Visible = false;
        // Clearing here drops any message the setter's CheckDates left, so this final notification
        // carries an empty ErrorMessage.
        _ErrorMessage = "";
        NotifyParent();
    }

    protected void imgFromDate_Click(object sender, ImageClickEventArgs e)
    {
        // The tag tells CalendarNotification which box the later pick belongs to; the calendar
        // opens on the current From text.
        ucCalendar1.DateName = "FR";
        ucCalendar1.Show(this.FromDate);
    }
    protected void imgToDate_Click(object sender, ImageClickEventArgs e)
    {
        ucCalendar1.DateName = "TO";
        ucCalendar1.Show(this.ToDate);
    }

    protected void txtFromDate_TextChanged(object sender, EventArgs e)
    {
        // A hand edit marks the range Custom without touching the dates or notifying the parent.
        this.SelectedDateRange = DateRange.Custom;
    }

    protected void txtToDate_TextChanged(object sender, EventArgs e)
    {
        this.SelectedDateRange = DateRange.Custom;
    }

    protected void ddlRange_SelectedIndexChanged(object sender, EventArgs e)
    {
        DateRange vDateRange = DateRange.All;
        vDateRange = this.DateRangeFromString(ddlRange.SelectedValue);
        // Reset fills the boxes for the chosen range, or leaves them alone for Custom, before the
        // parent is told.
        this.Reset(vDateRange);
        NotifyParent();
    }

    private void CheckDates()
    {
        // Writes ErrorMessage only on a problem, so callers clear it beforehand. A bad From is
        // reported first; an empty To box ends the check with no message.
        DateTime vDateFrom;
        try
        {
            vDateFrom = DateTime.Parse(txtFromDate.Text);
        }
        catch
        {
            _ErrorMessage = "From Date is not valid";
            return;
        }

        DateTime vDateTo;
        try
        {
            if (txtToDate.Text.Length == 0)
            {
                return;
            }
            vDateTo = DateTime.Parse(txtToDate.Text);
        }
        catch
        {
            _ErrorMessage = "To Date is not valid";
            return;

        }

        // Any From later than To is reported, even by less than a full day.
        TimeSpan aDay = vDateTo.Subtract(vDateFrom);
        if (aDay.Ticks < 0)
        {
            _ErrorMessage = "FROM Date is after TO Date";
        }

    }

    /// <summary>
    /// Keys are lowercase display names with spaces, and "alltodate"; an empty string maps to Custom.
    /// </summary>
    private DateRange DateRangeFromString(string DRValue)
    {

        // Matching ignores case, and each key is the lowercased output of the SelectedDateRange
        // setter: MonthToDate is set as "Month To Date" and matched as "month to date".
        switch (DRValue.ToLower())
        {
            case "all":
                return DateRange.All;
            case "all to date":
            case "alltodate": // the list's value, which Reset selects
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

    /// <summary>
    /// Returns the date of the first day for the current month as
    /// a DateTime object.
    /// </summary>
    /// <returns>DateTime object for the first day of the current month.</returns>
    private DateTime FirstDayOfCurrentMonth()
    {
        // Midnight on the 1st, since Today has no time part; Reset builds month boundaries by
        // adding months to this value.
        DateTime tempTime = DateTime.Today;
        return new DateTime(tempTime.Year, DateTime.Today.Month, 1);
    }

    /// <summary>
    /// Returns the date of the first day for the current year as
    /// a DateTime object.
    /// </summary>
    /// <returns>DateTime object for the first day of the current year.</returns>
    private DateTime FirstDayOfCurrentYear()
    {
        // Midnight on 1 January of the current year, the base for the year ranges in Reset.
        return new DateTime(DateTime.Today.Year, 1, 1);
    }


    protected void btnRefresh_RefreshButtonClicked(object sender, EventArgs e)
    {
        // The parent is notified only when every validator on the page passes; otherwise nothing
        // is reported.
        if (this.Page.IsValid)
        {
            this.NotifyParent();
        }
    }
}
