// Controls of the ucCriteriaSummary markup (declared nowhere in the code-behind parts).
namespace GaltaVia
{
    public partial class ucCriteriaSummary
    {
        protected global::System.Web.UI.WebControls.Label lblSummary;
    }
}
