namespace TalteVia
{
    public partial class Purge
    {
        protected global::System.Web.UI.WebControls.Button btnConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlSuccess;
    }
}
