// Controls of the BELTALIA_X9UsageReport markup (declared nowhere in the code-behind parts).
public partial class BELTALIA_X9UsageReport
{
    protected global::Microsoft.Reporting.WebForms.ReportViewer ReportViewer1;
}
