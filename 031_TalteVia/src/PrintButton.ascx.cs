/*
 * A print button control: a click raises PrintButtonClicked for the host page, which then calls
 * Print to open ReportViewer.aspx in a modal iframe through a startup script. Report parameters
 * collected by AddParameter are added to the end of that URL's query string.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;


public partial class PrintButton : System.Web.UI.UserControl
{
    private string imageUrl = "~/images/Aluminum/btnPrint.png";
    /// <summary>
    /// Query-string suffix built by AddParameter; it starts as null and each call adds
    /// "&amp;name=value".
    /// </summary>
    private string WebReportParameters;
    private string _report;
    private string _reportPath;
    public string ReportType;
    public event EventHandler PrintButtonClicked;
    public string Report { get { return _report; } set { _report = value; } }

    public string ReportPath { get { return _reportPath; } set { _reportPath = value; } }

    protected void OnPrintButtonClicked()
    {
        if (PrintButtonClicked != null)
        {
            PrintButtonClicked(this, null);
        }
    }
    public string ImageUrl
    {
        get { return imageUrl; }
        set { imageUrl = value; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    /// <summary>
    /// The script hides the progress indicator before it opens the modal; the key "LaunchReport"
    /// means one registration per control type and request.
    /// </summary>
    public void Print()
    {
        // ReportType and Report are concatenated into the URL and script without encoding, so
        // values containing quotes, "&" or "#" change the resulting URL or script.
        ScriptManager.RegisterStartupScript(this, GetType(), "LaunchReport",
            string.Format("top.HideProgress();" +
                "ShowModalIFrame('{0}?Title=Print&Modal=true&ReportType={1}&Export=true&Height=750&Width=900&Report={2}{3}', 900, 750);",
                this.Page.ResolveClientUrl("~/ReportViewer.aspx"), ReportType, Report, WebReportParameters),
            true
        );
    }

    public void btnPrint_Click(object sender, EventArgs e)
    {
        OnPrintButtonClicked();
    }

    public void AddParameter(string ParameterName, string ParameterValue)
    {
        // A null first argument to string.Format becomes empty, so AddParameter("Id", "a b") on a
        // new control gives "&Id=a+b". A null value becomes empty, and any apostrophe left after
        // UrlEncode becomes %27, so it can't end the quoted JavaScript string in Print.
        WebReportParameters = string.Format("{0}&{1}={2}", WebReportParameters, ParameterName, System.Web.HttpUtility.UrlEncode(ParameterValue ?? string.Empty).Replace("'", "%27"));
    }
}
