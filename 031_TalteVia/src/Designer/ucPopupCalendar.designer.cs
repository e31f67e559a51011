// Controls of the ucPopupCalendar markup (declared nowhere in the code-behind parts).
namespace GaltaVia
{
    public partial class ucPopupCalendar
    {
        protected global::System.Web.UI.WebControls.Calendar Calendar;
        protected global::System.Web.UI.WebControls.Calendar CalendarContent;
        protected global::System.Web.UI.WebControls.TextBox TextBoxDate;
    }
}
