/*
 * Shows an image button and opens an export view of a web report in a new browser window. A click
 * is passed on to the hosting page as the ExportButtonClicked event; the button itself builds no
 * URL. Export builds the viewer URL from ReportType, Report and any text added through
 * AddParameter, and registers a startup script that calls window.open with it.
 */
using System;
using System.Web;
using UtilityWeb;
using System.Web.UI.WebControls;


public partial class ExportButton : System.Web.UI.UserControl
{
    private string WebReportURL = "http://reportserver.example/WebReports/WebReportViewer.aspx";

    string WebReportParameters;
    string imageUrl = "~/images/btnExport.png";

    private string _report;
    private string _reportPath;

    public string ReportType;

    public string Report { get { return _report; } set { _report = value; } }

    public string ReportPath { get { return _reportPath; } set { _reportPath = value; } }

    public event EventHandler ExportButtonClicked;

    protected void OnExportButtonClicked()
    {
        if (ExportButtonClicked != null)
        {
            // Subscribers receive null rather than EventArgs.Empty as the event arguments.
            ExportButtonClicked(this, null);
        }
    }

    public string ImageUrl
    {
        get { return imageUrl; }
        set { imageUrl = value; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // Runs on every request, so an ImageUrl set before the load stage is what gets rendered.
        btnExport.ImageUrl = ImageUrl;
    }

    public void Export()
    {
        // Example: ReportType "A", Report "B", AddParameter("Id","5") gives
        // "...?ReportType=A&Export=true&Report=B&Id=5"; the whole URL is then JavaScript-string
        // encoded for the quoted window.open argument.
        var reportUrl = String.Format("{0}?ReportType={1}&Export=true&Report={2}{3}", WebReportURL, ReportType, Report, WebReportParameters);
        System.Web.UI.ScriptManager.RegisterStartupScript(this, GetType(), "LaunchReport", String.Format("window.open('{0}','','location=no,status=no,height=630');", HttpUtility.JavaScriptStringEncode(reportUrl)), true);
    }

    public void btnExport_Click(object sender, EventArgs e)
    {
        // Event is fired in the parent page to export the report

        OnExportButtonClicked();
    }

    public void AddParameter(string ParameterName, string ParameterValue)
    {
        // Each call appends "&name=value"; the field starts null, which formats as empty. Fields
        // do not survive postbacks, so parameters must be added in the same request as Export.
        WebReportParameters = string.Format("{0}&{1}={2}", WebReportParameters, ParameterName, ParameterValue);
    }
}
