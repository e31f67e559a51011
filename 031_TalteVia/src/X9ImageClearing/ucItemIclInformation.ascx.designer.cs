namespace X9ImageClearing
{
    public partial class ucItemIclInformation
    {
        protected global::X9ImageClearing.ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;

        protected global::System.Web.UI.WebControls.FormView frmIclInformation;
    }
}
