namespace TalteVia
{
    public partial class MoveItemToExceptionQueue
    {
        protected global::System.Web.UI.WebControls.Panel PanelTimeframe;
        protected global::System.Web.UI.WebControls.TextBox txtRRN;
        protected global::System.Web.UI.WebControls.Button btnConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
