/*
 * Pop-up date picker that a parent opens with Show, optionally seeding the date. Picking a date
 * records it as a short date string, hides the control and raises NotifyParentHandler, so the
 * parent can then read SelectedDate.
 */
using System;
using System.Web.UI.WebControls;

public class ucCalendar : System.Web.UI.UserControl
{
    protected Calendar Calendar;
    protected Button btnClose;
    protected TextBox txtDateName;

    #region Public Properties
    
    /// <summary>
    /// An empty or null value changes nothing. Text that cannot be parsed selects today instead. In
    /// both valid cases the calendar also moves to that month, and the stored string is the
    /// normalized short date, not the raw input.
    /// </summary>
    public string SelectedDate
    {
        get { return _SelectedDate; }
        set
        {
            if (!String.IsNullOrEmpty(value))
            {
                try
                {
                    Calendar.SelectedDate = DateTime.Parse(value.ToString());
                    Calendar.VisibleDate = Calendar.SelectedDate;
                }
                catch
                {
                    Calendar.SelectedDate = DateTime.Today;
                    Calendar.VisibleDate = Calendar.SelectedDate;
                }
                
                _SelectedDate = Calendar.SelectedDate.ToShortDateString();
            }
        }
    }
    string _SelectedDate;

    public string DateName
    {
        get { return txtDateName.Text; }
        set { txtDateName.Text = value.ToString(); }
    }

    public void Show()
    {
        Visible = true;
    }
    #endregion
    
    #region Public Methods
    public void Show(string Date)
    {
        SelectedDate = Date;
        Visible = true;
    }

    public void Hide()
    {
        Visible = false;
    }

    #endregion

    #region Handlers
    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public event EventHandler NotifyParentHandler;

    void NotifyParent()
    {
        if (NotifyParentHandler != null)
        {
            NotifyParentHandler(this, new EventArgs());
        }
    }

    /// <summary>
    /// Ignored while hidden. The date is captured before hiding and notifying, so the parent
    /// handler already sees the new SelectedDate.
    /// </summary>
    protected void Calendar_SelectionChanged(object sender, EventArgs e)
    {
        if (Visible)
        {
            _SelectedDate = Calendar.SelectedDate.ToShortDateString();
            Visible = false;
            NotifyParent();
        }
    }

    protected void btnClose_Click(object sender, EventArgs e)
    {
        Visible = false;
    }

    #endregion Handlers

}
