// Controls of the BELTALIA_X9Reports markup (declared nowhere in the code-behind parts).
public partial class BELTALIA_X9Reports
{
    protected global::Microsoft.Reporting.WebForms.ReportViewer ReportViewer1;
    protected global::ucDateRangeFilter ucDateRangeFilter1;
}
