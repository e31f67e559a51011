using System.Web.UI.WebControls;

namespace UtilityWeb
{
    /// <summary>Drop-down list of the date-range filter (ucDateRangeFilter.ddlRange).</summary>
    public class DJDropDownList : DropDownList
    {
    }
}
