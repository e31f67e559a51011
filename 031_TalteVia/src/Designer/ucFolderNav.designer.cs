// Controls of the ucFolderNav markup (declared nowhere in the code-behind parts).
public partial class ucFolderNav
{
    protected global::System.Web.UI.WebControls.Table TableMain;
}
