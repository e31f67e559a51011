namespace TalteVia
{
    public partial class Recalc
    {
        protected global::System.Web.UI.WebControls.Button btnConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
