/*
 * A date picker control: a text box holds the date as short-date text, and a calendar panel is
 * opened or closed by switching its CSS display style. The drop-down button opens the panel and
 * points the calendar at the text box date, or at today if the text doesn't parse. Picking a day
 * writes it back to the box, closes the panel and raises DateChanged. TabIndex and
 * DefaultPresentDate are kept in ViewState, so they survive postbacks.
 */
using System.Web.UI;
using System.Web.UI.WebControls;

using System;
using System.Web;
using System.Web.Security;
using System.Web.UI.HtmlControls;


public partial class ucPopupCalendar : System.Web.UI.UserControl
{
    public short TabIndex
    {
        // Returns 0 when the value was never set; the unboxing cast needs the stored value to be a
        // short.
        get { return (short)(ViewState["TabIndex"] ?? (short)0); }
        set { ViewState["TabIndex"] = value; }
    }
    public bool DefaultPresentDate
    {
        get
        {
            // The first read stores true, so a control left unset starts out showing today's date.
            if (ViewState["DefaultPresentDate"] == null) ViewState["DefaultPresentDate"] = true;
            return (bool)(ViewState["DefaultPresentDate"]);
        }
        set
        {
            ViewState["DefaultPresentDate"] = value;
        }
    }
    protected void Page_Load(object sender, EventArgs e)
    {
        TextBoxDate.TabIndex = this.TabIndex;

        // Runs on every load but fills only an empty box, so a date the user typed or picked is
        // not overwritten.
        if (TextBoxDate.Text == "" && DefaultPresentDate) TextBoxDate.Text = string.Format("{0:d}", DateTime.Now);
    }
    public DateTime? SelectedDate
    {
        get
        {
            DateTime date;
            // Uses the current culture; an empty or unparsable box gives null instead of an
            // exception.
            if (DateTime.TryParse(TextBoxDate.Text, out date)) return date;
            return null;
        }
        set
        {
            // Clearing first means a null value leaves the box empty.
            TextBoxDate.Text = string.Empty;
            if (value.HasValue) TextBoxDate.Text = value.Value.ToString("d");
        }
    }

    public event EventHandler DateChanged;

    protected void OnDateChanged()
    {
        if (DateChanged != null) DateChanged(this, null);
    }

    protected void Calendar_SelectionChanged(object sender, EventArgs e)
    {
        TextBoxDate.Text = Calendar.SelectedDate.ToString("d");
        MakeCalendarVisible(false);

        OnDateChanged();
    }

    protected void ButtonDateDropDown_Click(object sender, EventArgs e)
    {
        MakeCalendarVisible(true);

        DateTime date = DateTime.Now;

        if (!DateTime.TryParse(TextBoxDate.Text, out date))
        {
            date = DateTime.Now;
        }

        // VisibleDate picks the month that is shown, and SelectedDate highlights the day within
        // it.
        Calendar.VisibleDate = date;
        Calendar.SelectedDate = date;
    }

    protected void ButtonCloseDateDropDown_Click(object sender, EventArgs e)
    {
        MakeCalendarVisible(false);
    }

    protected void MakeCalendarVisible(bool visible)
    {
        if (visible)
        {
            // An empty display value lets the panel fall back to its normal display, which makes
            // it visible.
            CalendarContent.Style.Add(HtmlTextWriterStyle.Display, "");
        }
        else
        {
            CalendarContent.Style.Add(HtmlTextWriterStyle.Display, "none");
        }
    }
}
