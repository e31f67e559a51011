namespace TalteVia
{
    public partial class CloseItem
    {
        protected global::System.Web.UI.WebControls.Panel PanelTimeframe;

        protected global::System.Web.UI.WebControls.Literal literalRRN;

        protected global::System.Web.UI.WebControls.Label labelRRN;

        protected global::System.Web.UI.WebControls.TextBox tbRRN;

        protected global::System.Web.UI.WebControls.Button btnConfirm;

        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
