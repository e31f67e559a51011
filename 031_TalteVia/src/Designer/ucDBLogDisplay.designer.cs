// Controls of the ucDBLogDisplay markup (declared nowhere in the code-behind parts).
public partial class ucDBLogDisplay
{
    protected global::System.Web.UI.WebControls.Button btnBack;
    protected global::System.Web.UI.WebControls.CheckBoxList chkLstFileTypes;
    protected global::System.Web.UI.WebControls.CheckBox chkShowDetails;
    protected global::System.Web.UI.WebControls.CheckBox chkShowErrors;
    protected global::System.Web.UI.WebControls.CheckBox chkShowInformation;
    protected global::System.Web.UI.WebControls.CheckBox chkShowItemAudit;
    protected global::System.Web.UI.WebControls.CheckBox chkShowItemInfo;
    protected global::System.Web.UI.WebControls.CheckBox chkShowTechy;
    protected global::System.Web.UI.WebControls.CheckBox chkShowWarnings;
    protected global::System.Web.UI.WebControls.DropDownList ddlPageSize;
    protected global::System.Web.UI.WebControls.DropDownList ddlUsers;
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl fieldSetAuditTypes;
    protected global::UtilityWeb.PagingGridView gvwDBLog;
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl legendDIN;
    protected global::System.Web.UI.WebControls.Panel pnlDIN;
    protected global::System.Web.UI.WebControls.Panel pnlRRN;
    protected global::System.Web.UI.WebControls.Repeater rptAuditTypes;
    protected global::System.Web.UI.WebControls.TextBox txtDinHigh;
    protected global::System.Web.UI.WebControls.TextBox txtDinLow;
    protected global::System.Web.UI.WebControls.TextBox txtRrnHigh;
    protected global::System.Web.UI.WebControls.TextBox txtRrnLow;
    protected global::ucDateRangeFilter ucDateRangeFilter1;
}
