public partial class ReportLetterViewer
{
    protected global::Microsoft.Reporting.WebForms.ReportViewer ReportViewer1;

    protected global::System.Web.UI.WebControls.ObjectDataSource ObjectDataSource1;
}
