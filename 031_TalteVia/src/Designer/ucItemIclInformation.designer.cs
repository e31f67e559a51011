// Controls of the ucItemIclInformation markup (declared nowhere in the code-behind parts).
public partial class ucItemIclInformation
{
    protected global::System.Web.UI.WebControls.FormView frmIclInformation;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
