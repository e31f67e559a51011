using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;
using MelsaRia.X9SQL;
using GaltaVia;

namespace BELTALIA
{
    public partial class DownLoadFiles : AuthorizedPageBase
    {
        /// <summary>
        /// Row shape bound to the file grid; timestamps are UTC, taken from the file system.
        /// </summary>
        protected class FileMetaData
        {
            public string Name { get; set; }
            public DateTime CreatedTimestamp { get; set; }
            public DateTime ModifiedTimestamp { get; set; }
        }
        /// <summary>
        /// Set on every request from the T query value; stays null for an unknown or missing type,
        /// which BindFilesGrid reports and DownloadFile would fail on.
        /// </summary>
        private string _folder;

        private X9MasterPage X9MasterPage
        {
            get { return (X9MasterPage)Page.Master; }
        }

        #region (-) Page_Load ()

        protected void Page_Load(object sender, EventArgs e)
        {
            // Setup the page based on the query string.
            string queryType = Request.QueryString["T"];
            // The folder must be chosen on postbacks too, since row commands and paging read it
            // before any grid binding.
            if (queryType == "ReturnICL")
            {
                X9MasterPage.PageTitle = "Download Return ICL File";
                _folder = Globals.ReturnICLDestinationFolder;
            }
            else if (queryType == "Reports")
            {
                X9MasterPage.PageTitle = "Download Reports";
                _folder = Globals.ReportDestinationFolder;
            }
            else if (queryType == "Posting")
            {
                X9MasterPage.PageTitle = "Download Posting File";
                _folder = Globals.InclearingPostingFolder;
            }

            // Bind only on first load; later binds come from paging, so view state keeps the grid
            // between postbacks.
            if (!Page.IsPostBack)
            {
                BindFilesGrid();
            }
        }

        #endregion

        #region (-) grdFiles_PageIndexChanged

        protected void grdFiles_OnPageIndexChanged(object sender, GridViewPageEventArgs e)
        {
            // Set the new page before rebinding, or the grid redraws the old page.
            grdFiles.PageIndex = e.NewPageIndex;
            BindFilesGrid();
        }

        #endregion

        #region (-) grdFiles_OnRowCommand

        protected void grdFiles_OnRowCommand(object sender, GridViewCommandEventArgs e)
        {
            try
            {
                if (e.CommandName == "Download")
                {
                    DownloadFile(e.CommandArgument.ToString());
                }
            }
            catch (Exception ex)
            {
                ShowMessage("Error processing command.", ex);
            }
        }

        #endregion

        #region (-) ShowMessage()

        // ShowMessage() - Sends message to the screen with the supplied message.
        // If the optional exception parameter is not null, will log the error.
        private void ShowMessage(string message, Exception ex = null)
        {
            if (ex != null)
            {
                // Log the error message plus exception.
                DBLogger log = new DBLogger("Download Files");
                log.LogErrorMessage(ex, message);
            }
            X9MasterPage.PostMessage(message);
        }

        #endregion

        #region (-) BindFilesGrid()

        private void BindFilesGrid()
        {
            // Setup the list of files to download.
            try
            {
                // Covers an absent or unrecognised T value, where no folder was chosen.
                if (string.IsNullOrWhiteSpace(_folder))
                {
                    ShowMessage("Unknown download type selected.", null);
                    return;
                }

                // Get the file names from the directory specified.
                List<FileMetaData> files = Directory.GetFiles(_folder)
                    .Select(f =>
                    {
                        FileInfo fi = new FileInfo(f);
                        return new FileMetaData
                        {
                            Name = Path.GetFileName(f),
                            CreatedTimestamp = fi.CreationTimeUtc,
                            ModifiedTimestamp = fi.LastWriteTimeUtc
                        };
                    })
                    .ToList();

                // Order by most recent date.
                files = files.OrderByDescending(f => f.ModifiedTimestamp).ToList();

                // Bind the grid to the list.
                grdFiles.DataSource = files.Count > 0 ? files : null;
                grdFiles.DataBind();
            }
            catch (Exception ex)
            {
                ShowMessage("Error loading files.", ex);
                // Clear the grid so a failed listing shows no stale rows.
                grdFiles.DataSource = null;
                grdFiles.DataBind();
            }
        }

        #endregion

        #region (-) DownloadFile()

        private void DownloadFile(string filename)
        {
            try
            {
                // Define a logger in case we run into errors.
                DBLogger log = new DBLogger("Download Files");

                // Only plain file names listed from the download folder are accepted.
                if (string.IsNullOrEmpty(filename)
                    || filename != Path.GetFileName(filename)
                    || filename == "." || filename == "..")
                {
                    ShowMessage("Error downloading file.");
                    return;
                }

                // Append the .t extension unless the file is a text, csv or pdf file.
                string downloadFilename;
                // Contains, not EndsWith: "a.txt.bak" counts as text and keeps its name, while
                // "file.dat" becomes "file.dat.t".
                if (filename.ToLower().Contains(".txt")
                    || filename.ToLower().Contains(".csv")
                    || filename.ToLower().Contains(".pdf"))
                {
                    downloadFilename = filename;
                }
                else
                {
                    downloadFilename = filename + ".t";
                }

                // Copy the original to a temp accessible folder.
                string sourceFilename = Path.Combine(_folder, filename);
                string selectedFileWww = Path.Combine(Globals.TempDirLogical, downloadFilename);
                // The copy overwrites any earlier temp file of the same name, so repeated
                // downloads of one file reuse one temp path.
                File.Copy(sourceFilename, Server.MapPath(selectedFileWww), true);

                // Setup the client side download button.
                lnkFileDownload.HRef = selectedFileWww;
                // The download attribute gives the browser the same name, including any added .t,
                // as the copied file.
                lnkFileDownload.Attributes["download"] = downloadFilename;
                lnkFileDownload.InnerText = "Download " + downloadFilename;
                pnlFileDownload.Visible = true;

                // Get extra info for audit log bubble.
                log.TechyInfo = string.Format("File:{0} FileWww:{1}", sourceFilename, selectedFileWww);
                // Forces the source and temp paths into the audit entry for this informational
                // message.
                log.ForceTechyInfo = true;

                // Build script to click link to download.
                Page.ClientScript.RegisterStartupScript(GetType(), "DownloadFile",
                                                        "DownloadFile();", true);

                // Log it.
                log.LogInformationMessage("Downloaded " + downloadFilename);
            }
            catch (Exception ex)
            {
                ShowMessage("Error downloading file.", ex);
            }
        }

        #endregion

    }
}
