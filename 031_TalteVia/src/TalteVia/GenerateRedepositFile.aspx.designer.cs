namespace TalteVia
{
    public partial class GenerateRedepositFile
    {
        protected global::System.Web.UI.WebControls.Panel PanelTimeframe;
        protected global::System.Web.UI.WebControls.DropDownList ddlDaysAgo;
        protected global::System.Web.UI.WebControls.Button btnConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
