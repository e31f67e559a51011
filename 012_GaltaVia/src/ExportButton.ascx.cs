/*
 * Lets a page open a report in a new browser window. Clicking the button only raises
 * ExportButtonClicked. The page's handler is expected to set Report and ReportType, call
 * AddParameter for each extra value, and then call Export. Export builds the report URL and
 * registers a window.open script that runs when the response loads. Page_Load copies ImageUrl onto
 * the button, so changes made after load don't show until the next request.
 */
using UtilityWeb;
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

public partial class ExportButton : System.Web.UI.UserControl
{
    private string WebReportURL = "http://reports.example/WebReports/WebReportViewer.aspx";
    private string imageUrl = "~/images/btnExport.png";

    private string WebReportParameters;
    private string _report;
    private string _reportPath;
    public string ReportType;
    
    public string Report
    {
        set
        {
            _report = value;
        }
        get
        {
            return(_report);
        }
    }

    public string ReportPath
    {
        set
        {
            _reportPath = value;
        }
        get
        {
            return (_reportPath);
        }
    }
    public event EventHandler ExportButtonClicked;

    protected void OnExportButtonClicked()
    {
        // With no subscriber the click does nothing; subscribers get null event args.
        if (ExportButtonClicked != null)
        {
            ExportButtonClicked(this, null);
        }
    }
    public string ImageUrl
    {
        set
        {
            imageUrl = value;
        }
        get
        {
            return (imageUrl);
        }
    }
    protected void Page_Load(object sender, EventArgs e)
    {
        this.btnExport.ImageUrl = ImageUrl;
    }

    /// <summary>
    /// Launch a report with the built URL
    /// </summary>
    public void Export()
    {
        // The accumulated parameter string goes straight after the Report value, which is why each
        // piece starts with "&".
        ScriptManager.RegisterStartupScript(this, this.GetType(), "LaunchReport",
            string.Format("window.open('{0}?ReportType={1}&Export=true&Report={2}{3}','','location=no,status=no,height=630');",
        WebReportURL, ReportType, Report, WebReportParameters), true);
    }
    /// <summary>
    /// The button is clicked
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    public void btnExport_Click(object sender, EventArgs e)
    {
        OnExportButtonClicked();
    }

    /// <summary>
    /// Set up a parameter
    /// </summary>
    /// <param name="ParameterName"></param>
    /// <param name="ParameterValue"></param>
    public void AddParameter(string ParameterName, string ParameterValue)
    {
        // Starting from null, which string.Format treats as empty, calls with ("Year","2020") then
        // ("Id","7") give "&Year=2020&Id=7".
        WebReportParameters = string.Format("{0}&{1}={2}", WebReportParameters, ParameterName, ParameterValue);
    }
}
