/*
 * Uploads a user-chosen file into the folder named by the DropImportRecoveryFolder app setting.
 * The upload handler reduces the client's file name to its last path part and uses IsFileInFolder
 * to check that the result resolves directly inside that folder before saving. After saving, the
 * page swaps the file-selection panel for the log panel, and the return button swaps them back.
 * All feedback goes through the master page's PostMessage.
 */
using System;
using System.Configuration;
using System.IO;

public partial class X9ImportICLForRecovery : AuthorizedPageBase
{

    protected void Page_Load(object sender, EventArgs e)
    {
        if (Master != null)
        {
            Master.PageTitle = @"Import ICL File for Recovery";
        }
    }

    protected void btnUpload_Click(object sender, EventArgs e)
    {
       
        if (!string.IsNullOrWhiteSpace(fupImport.FileName))
        {
            // Strips any directory part the browser sent, so for example "C:\in\a.icl" becomes
            // "a.icl".
            string fileName = Path.GetFileName(fupImport.FileName);
            string importPath = ConfigurationManager.AppSettings["DropImportRecoveryFolder"];

            try
            {
                if (!IsFileInFolder(importPath, fileName))
                {
                    Master.PostMessage(@"Invalid file name for import.");
                    return;
                }

                string fullPath = Path.Combine(importPath, fileName);
                fupImport.SaveAs(fullPath);
                
                Master.PostMessage("Import process has been initiated. View the activity log for status updates.");
                pnlDisplayLog.Visible = true;
                pnlSelectFile.Visible = false;
            }
            catch (System.Web.HttpException hex)
            {
                Master.PostMessage(hex.Message);
            }
            catch (System.IO.IOException ioex)
            {
                Master.PostMessage(@"IO Exception: " + ioex.Message);
            }
            catch (Exception ex)
            {
                Master.PostMessage(ex.Message);
            }
        }
        else
        {
            Master.PostMessage(@"No file selected for import.");
        }
    }

    /// <summary>
    /// Resolves both the folder and folder+file to absolute paths, trims trailing separators and
    /// compares the target's directory with the folder. For example, folder "D:\drop\" with "a.icl"
    /// gives "D:\drop" on both sides, so the result is true. "." and ".." are rejected first
    /// because combining them would resolve to the folder itself or its parent.
    /// </summary>
    private static bool IsFileInFolder(string folder, string fileName)
    {
        if (string.IsNullOrWhiteSpace(fileName) || fileName == "." || fileName == "..")
        {
            return false;
        }

        // A null or empty folder falls back to the current directory, matching what Combine with
        // an empty string resolves to on the target side.
        string baseFolder = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder)
            .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
        string target = Path.GetFullPath(Path.Combine(folder ?? string.Empty, fileName));
        string targetFolder = (Path.GetDirectoryName(target) ?? string.Empty)
            .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

        // The comparison ignores case, so "D:\Drop" and "d:\drop" count as the same folder.
        return string.Equals(baseFolder, targetFolder, StringComparison.OrdinalIgnoreCase);
    }

    protected void btnReturn_Click(object sender, EventArgs e)
    {
        pnlSelectFile.Visible = true;
        pnlDisplayLog.Visible = false;
    }

    public X9MasterPage Master
    {
        get { return (X9MasterPage)base.Master; }
    }
}
