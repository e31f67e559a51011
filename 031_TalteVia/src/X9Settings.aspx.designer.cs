public partial class TalteVia_X9Settings
{
    protected global::System.Web.UI.WebControls.CheckBox cbTraceSQL;

    protected global::System.Web.UI.WebControls.Label labelPercent;

    protected global::System.Web.UI.WebControls.TextBox tbMonitorPercent;

    protected global::System.Web.UI.WebControls.Button btnSave;

    protected global::System.Web.UI.WebControls.Button btnReloadConfiguration;

    protected global::System.Web.UI.WebControls.Button btnCheckSOAHealth;
}
