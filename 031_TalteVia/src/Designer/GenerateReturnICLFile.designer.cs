// Controls of the GenerateReturnICLFile markup (declared nowhere in the code-behind parts).
namespace TalteVia
{
    public partial class GenerateReturnICLFile
    {
        protected global::System.Web.UI.WebControls.Panel PanelTimeframe;
        protected global::System.Web.UI.WebControls.Button btnConfirm;
        protected global::System.Web.UI.WebControls.DropDownList ddlDaysAgo;
        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
