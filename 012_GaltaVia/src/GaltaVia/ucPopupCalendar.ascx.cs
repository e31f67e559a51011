namespace GaltaVia
{
    using System;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    /// <summary>
    /// This helper user control allows you to show a calendar that shows itself
    /// when the text box or button are pushed. This control includes the text
    /// box itself and validation for the format dd/mm/yyyy (UK format).
    /// </summary>
    public partial class ucPopupCalendar : System.Web.UI.UserControl
    {
        #region public properties
        /// <summary>
        /// The tab index that tabs into the text box.
        /// </summary>
        public short TabIndex
        {
            // The ViewState value must be a short; a boxed int stored under this key would fail
            // the unboxing cast.
            get { return (short)(this.ViewState["TabIndex"] ?? (short)0); }
            set { this.ViewState["TabIndex"] = value; }
        }

       /// <summary>
       /// Whether to default today's date on the date picker.
       /// </summary>
        public bool DefaultPresentDate
        {
            get 
            {
                if( this.ViewState["DefaultPresentDate"] == null )
                {
                    // Writes the default into ViewState on first read, so it persists across
                    // postbacks once read.
                    this.ViewState["DefaultPresentDate"] = true;
                }
                return ((bool)this.ViewState["DefaultPresentDate"]); 
            }
            set { this.ViewState["DefaultPresentDate"] = value; }
        }
        #endregion

        #region Page events       
        /// <summary>
        /// Standard page load event
        /// </summary>
        /// <param name="sender">sender which executed this event, i.e. the Page</param>
        /// <param name="e">event arguments</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            // update the tab index if the text box is blank
            this.TextBoxDate.TabIndex = this.TabIndex;
            // Fills in today's date only when the box is empty, so a typed or posted value is
            // never overwritten.
            if (this.TextBoxDate.Text == "" && DefaultPresentDate)
            {
                this.TextBoxDate.Text = String.Format("{0:d}", DateTime.Now);
            }
        }
        #endregion
        #region calendar click event

        /// <summary>
        /// Returns the selected date in the text box or null if the text box is blank or invalid
        /// Sets the date picker calendar to the specified date in the text box or blanks the text box if None.
        /// </summary>
        public DateTime? SelectedDate
        {
            get
            {
                DateTime dateTimeValue;
                // Uses the server's current culture, so the accepted format follows the thread
                // culture and may not be dd/mm/yyyy.
                if (DateTime.TryParse(this.TextBoxDate.Text, out dateTimeValue))
                {
                    return dateTimeValue;
                }
                return null;
            }
            set
            {
                // Cleared first so a null value leaves the box empty.
                this.TextBoxDate.Text = string.Empty;
                if (value != null)
                {
                    this.TextBoxDate.Text = value.Value.ToString("d");    
                }

            }
        }

        /// <summary>
        /// Event handler that is overwritten if the date changes
        /// </summary>
        public event EventHandler DateChanged;

        /// <summary>
        /// Date changed handler - executes if the date changes as a result of a postback event
        /// </summary>
        protected void OnDateChanged()
        {
            if (this.DateChanged != null)
            {
                // The event passes null for its arguments, so handlers must not read e.
                this.DateChanged.Invoke(this, null);
            }
        }

        /// <summary>
        /// Handles the selection changed event for the calendar control that handles date selections
        /// </summary>  
        /// <param name="sender">sender which executed this event, i.e. the Page</param>
        /// <param name="e">event arguments</param>
        protected void Calendar_SelectionChanged(object sender, EventArgs e)
        {
            // Update the TextBox with the calendar  
            TextBoxDate.Text = Calendar.SelectedDate.ToString("d");
            MakeCalendarVisible(false);
            OnDateChanged();
        }

        /// <summary>
        /// Drops down the calendar if the user clicks the dropdown button
        /// </summary>
        /// <param name="sender">sender which executed this event, i.e. the Page</param>
        /// <param name="e">event arguments</param>
        protected void ButtonDateDropDown_Click(object sender, EventArgs e)
        {
            this.MakeCalendarVisible(true);

            // update the calendar control reflect th new datetime or today if the text is not parsable
            DateTime date = DateTime.Now;
            // TryParse sets date to DateTime.MinValue on failure, overwriting the DateTime.Now set
            // above. Today's date is then restored before the calendar opens.
            if (!DateTime.TryParse(TextBoxDate.Text, out date ))
            {
                date = DateTime.Now;
            }
            this.Calendar.VisibleDate = date;
            this.Calendar.SelectedDate = date;

        }

        /// <summary>
        /// Closes the calendar drop down if the user clicks the close dropdown button
        /// </summary>
        /// <param name="sender">sender which executed this event, i.e. the Page</param>
        /// <param name="e">event arguments</param>
        protected void ButtonCloseDateDropDown_Click(object sender, EventArgs e)
        {
            this.MakeCalendarVisible(false);
        }
        #endregion

        /// <summary>
        /// Helper procedure that hides/unhides the calendar and changes the style class as needed.
        /// </summary>
        /// <param name="visible">whether to show the calendar</param>
        protected void MakeCalendarVisible(bool visible)
        {
            if (visible)
            {
                // An empty display value removes the hidden state and lets the default layout
                // apply.
                this.CalendarContent.Style.Add(HtmlTextWriterStyle.Display, "");
            }
            else
            {
                this.CalendarContent.Style.Add(HtmlTextWriterStyle.Display, "none");
            }
        }
    }
}
