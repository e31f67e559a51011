// Controls of the ucItemClearingHistory markup (declared nowhere in the code-behind parts).
public partial class ucItemClearingHistory
{
    protected global::System.Web.UI.WebControls.GridView grdClearingHistory;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
