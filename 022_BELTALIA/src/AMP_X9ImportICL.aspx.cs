/*
 * Saves an uploaded file into the folder named by the DropImportFolder app setting and switches
 * the page between a file-selection panel and an activity-log panel. Page_Load runs before the
 * click handlers on each request, so it sets the master page reference they post messages through.
 * Upload hides selection and shows the log, and Return reverses that.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.IO;

public partial class AMP_X9ImportICL : AuthorizedPageBase
{
    public new X9MasterPage Master { get { return (X9MasterPage)base.Master; } }

    /// <summary>
    /// Master page reference, assigned in Page_Load on each request.
    /// </summary>
    X9MasterPage myMP;
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = this.Master;
            if (myMP != null)
            {
                myMP.PageTitle = "Import File";
                myMP.PageName = "X9ImportICL";
            }
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for importing ICL", ex);
        }

    }
    protected void btnUpload_Click(object sender, EventArgs e)
    {
        if (fupImport.HasFile)
        {
            // Keeps only the last path segment, so a name like "sub\a.icl" becomes "a.icl" and
            // cannot steer the save outside the drop folder.
            string sFile = System.IO.Path.GetFileName(fupImport.FileName);
            if (string.IsNullOrEmpty(sFile) || sFile == "." || sFile == "..")
            {
                myMP.PostMessage("Invalid file name.");
                return;
            }
            string sPath = System.Configuration.ConfigurationManager.AppSettings["DropImportFolder"].ToString();
            string filePath = System.IO.Path.Combine(sPath, sFile);
            try
            {
                fupImport.SaveAs(filePath);
                myMP.PostMessage("Import process has been initiated. View the activity log for status updates.");
                pnlDisplayLog.Visible = true;
                // The panels swap only after a successful save, so on any failure the selection
                // panel stays visible.
                pnlSelectFile.Visible = false;
            }
            catch (HttpException hex) {
                // Each failure is reported through the master page rather than rethrown, so the
                // page still renders.
                myMP.PostMessage(hex.Message);
            }
            catch (IOException ioEx)
            {
                myMP.PostMessage("IO Exception: " + ioEx.Message);
            }
            catch (Exception ex)
            {
                myMP.PostMessage(ex.Message);
            }
        }
    }
    protected void btnReturn_Click(object sender, EventArgs e)
    {
        pnlSelectFile.Visible = true;
        pnlDisplayLog.Visible = false;

    }
}
