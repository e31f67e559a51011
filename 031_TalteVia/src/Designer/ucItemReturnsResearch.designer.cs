// Controls of the ucItemReturnsResearch markup (declared nowhere in the code-behind parts).
public partial class ucItemReturnsResearch
{
    protected global::System.Web.UI.WebControls.FormView frmReturnsResearch;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
