// Controls of the ucItemAccounts markup (declared nowhere in the code-behind parts).
public partial class ucItemAccounts
{
    protected global::System.Web.UI.WebControls.Panel pnlAccountsGridContainer;
    protected global::System.Web.UI.HtmlControls.HtmlTableRow rowNoAccounts;
    protected global::System.Web.UI.WebControls.Repeater rptAccounts;
    protected global::System.Web.UI.WebControls.TextBox txtAmountToDebitTotal;
    protected global::ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
}
