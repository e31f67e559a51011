using System;
using System.Web;
using System.Web.Profile;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class PrintButton : System.Web.UI.UserControl
{
    // private variables for the report parameters since
    // there may be more then just the default
    private String WebReportParameters;

    private string _report;
    private string _reportPath;
    public string ReportType = null;

    #region - Control Prop(s) -

    public string Report
    {
        get { return _report; }

        //allow overide
        set { _report = value; }
    }

    public string ReportPath
    {
        get { return _reportPath; }
        //allow overide

        set { _reportPath = value; }
    }

    #endregion

    #region - Event OnPrintButtonClicked -
    public event EventHandler PrintButtonClicked;
    protected void OnPrintButtonClicked()
    {
        if (PrintButtonClicked != null)
        {
            // Passes null rather than EventArgs.Empty, so handlers must not use the args.
            PrintButtonClicked(this, null);
        }
    }
    #endregion
    
    // allow for the overriding of default image.
    private string imageUrl = "~/images/Aluminum/btnPrint.png";
    public string ImageUrl
    {
        get { return imageUrl; }
        set { imageUrl = value; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {

    }

    /// <summary>
    /// This will open the sites width 900 and height 750, 
    /// </summary>
    public void Print()
    {
        // Must be called during a postback before rendering; the script key "LaunchReport" means
        // only one print script is registered per request. ReportType and Report go into the URL
        // as given, and the dialog is 900 by 750.
        ScriptManager.RegisterStartupScript(
            this
            ,this.GetType()
            ,"LaunchReport"
            ,string.Format("top.HideProgress();ShowModalIFrame('{0}?Title=Print&Modal=true&ReportType={1}&Export=true&Height=750&Width=900&Report={2}{3}', 900, 750);"
                , Page.ResolveClientUrl("~/ReportViewer.aspx")
                , ReportType
                , Report
                , WebReportParameters)
                , true);
    }

    public void btnPrint_Click(object sender, EventArgs e)
    {
        OnPrintButtonClicked();
    }

    /// <summary>
    /// Adds parameters to a report.
    /// </summary>
    /// <param name="ParameterName"></param>
    /// <param name="ParameterValue"></param>
    public void AddParameter(string ParameterName, string ParameterValue)
    {
        // Each call appends "&name=value" to the query string, so AddParameter("Id","5") then
        // AddParameter("Y","2") gives "&Id=5&Y=2". Values are URL-encoded, and there is no way
        // to remove a parameter.
        this.WebReportParameters = string.Format("{0}&{1}={2}",
            this.WebReportParameters,
            ParameterName,
            HttpUtility.UrlEncode(ParameterValue ?? string.Empty).Replace("'", "%27"));
    }
}
