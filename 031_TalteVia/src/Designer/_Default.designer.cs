// Controls of the _Default markup (declared nowhere in the code-behind parts).
public partial class _Default
{
    protected global::System.Web.UI.WebControls.Panel pnlLogin;
    protected global::System.Web.UI.WebControls.Panel pnlNotAuthorized;
}
