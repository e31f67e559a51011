/*
 * Saves an uploaded ICL file into the folder named by the DropImportFolder app setting, then swaps
 * the file picker panel for the activity log panel. The page makes no import call itself, so the
 * reported start depends on whatever reads that folder.
 */
using System;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using GaltaVia;
using System.Configuration;

public partial class AMP_X9ImportICL : AuthorizedPageBase
{
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = Master;

            if (myMP != null)
            {
                myMP.PageTitle = @"Import ICL File";
                myMP.PageName = @"X9ImportICL";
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
            String fileName = Path.GetFileName(fupImport.FileName);

            // Rejects names that are blank or made only of dots, such as "." or "..", which would
            // combine into a directory path rather than a file path.
            if (String.IsNullOrWhiteSpace(fileName) || fileName.Trim('.').Length == 0)
            {
                myMP.PostMessage("Invalid file name.");
                return;
            }

            String path = ConfigurationManager.AppSettings["DropImportFolder"].ToString();
            String localPath = Path.Combine(path, fileName);

            try
            {
                fupImport.SaveAs(localPath);

                myMP.PostMessage("Import process has been initiated. View the activity log for status updates.");
            
                pnlDisplayLog.Visible = true;
                pnlSelectFile.Visible = false;
            }
            catch (HttpException ex)
            {
                // Upload and IO failures are posted to the master page instead of thrown, so the
                // file picker stays visible for another try.
                myMP.PostMessage(ex.Message);
            }
            catch (IOException ex)
            {
                myMP.PostMessage("IO Exception: " +ex.Message);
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
