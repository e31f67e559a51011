// Controls of the ucItemUnmatchedResearch markup (declared nowhere in the code-behind parts).
public partial class ucItemUnmatchedResearch
{
    protected global::System.Web.UI.WebControls.FormView frmUnmatchedResearch;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
