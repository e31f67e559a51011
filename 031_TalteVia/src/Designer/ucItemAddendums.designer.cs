// Controls of the ucItemAddendums markup (declared nowhere in the code-behind parts).
public partial class ucItemAddendums
{
    protected global::System.Web.UI.WebControls.GridView grdAddendumRecords;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
