// Controls of the ExportButton markup (declared nowhere in the code-behind parts).
public partial class ExportButton
{
    protected global::System.Web.UI.WebControls.ImageButton btnExport;
}
