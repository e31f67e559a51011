// Controls of the SystemUsage markup (declared nowhere in the code-behind parts).
public partial class SystemUsage
{
    protected global::System.Web.UI.WebControls.Button btnClose;
    protected global::System.Web.UI.WebControls.CheckBox cbxPaging;
    protected global::System.Web.UI.WebControls.DataGrid grdUsage;
    protected global::System.Web.UI.WebControls.Label lblUser;
    protected global::System.Web.UI.WebControls.Panel pnlDetail;
    protected global::System.Web.UI.WebControls.Panel pnlSummary;
    protected global::System.Web.UI.WebControls.RadioButtonList rblRange;
    protected global::System.Web.UI.WebControls.TextBox txtOrderBy;
    protected global::System.Web.UI.WebControls.TextBox txtPrevOrderBy;
    protected global::System.Web.UI.WebControls.TextBox txtUpDown;
    protected global::ucDateRangeFilter ucDateRangeFilter1;
}
