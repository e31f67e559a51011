// Controls of the ucBrowseItems markup (declared nowhere in the code-behind parts).
public partial class ucBrowseItems
{
    protected global::System.Web.UI.WebControls.Button btnRefresh;
    protected global::System.Web.UI.WebControls.DropDownList ddlPageSize;
    protected global::UtilityWeb.PagingGridView grdMatches;
    protected global::System.Web.UI.WebControls.Panel pnlPageSizeSelector;
    protected global::System.Web.UI.WebControls.Panel pnlStatusFilter;
    protected global::System.Web.UI.WebControls.RadioButtonList rblStatus;
}
