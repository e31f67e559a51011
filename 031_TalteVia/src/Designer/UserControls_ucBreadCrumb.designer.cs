// Controls of the UserControls_ucBreadCrumb markup (declared nowhere in the code-behind parts).
public partial class UserControls_ucBreadCrumb
{
    protected global::System.Web.UI.WebControls.LinkButton hylBCDay;
    protected global::System.Web.UI.WebControls.Panel pnlDay;
}
