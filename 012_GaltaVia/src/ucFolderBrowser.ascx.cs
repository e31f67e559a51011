/*
 * Lists the files of one server folder in a sortable, pageable grid and lets the user pick one.
 * DisplayFolderBrowser stores the folder and an optional search pattern in ViewState and binds the
 * grid. Paging and sorting events update grid or ViewState state and rebind through
 * RefreshFilesGrid, which rereads the folder each time. A SelectFile row command is accepted only
 * when its path lies directly in the stored folder; then SelectedFilePath is set and FileSelected
 * is raised. Errors while listing are logged and posted to the master page instead of being
 * thrown.
 */
using System;
using System.Data;
using System.Linq;
using System.IO;
using MelsaRia.X9SQL.Utils;
using MelsaRia.X9SQL;
using System.Web.Profile;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class ucFolderBrowser : System.Web.UI.UserControl 
{

    public event EventHandler<EventArgs> FileSelected;
    
    public string SelectedFilePath
    {
        get { return ViewState["SelectedFilePath"] as string; }
        set { ViewState["SelectedFilePath"] = value; }
    }
    
    protected string FolderPath
    {
        get { return ViewState["FolderPath"] as string; }
        set { ViewState["FolderPath"] = value; }
    }

    protected string FilterExpression
    {
        get { return ViewState["FilterExpression"] as string; }
        set { ViewState["FilterExpression"] = value; }
    }

    protected string SortExpression
    {
        // With no stored value the grid sorts by FileName ascending.
        get { return (ViewState["SortExpression"] == null) ? "FileName" : (string)ViewState["SortExpression"]; }
        set { ViewState["SortExpression"] = value; }
    }

    protected bool SortAscending
    {
        get { return (ViewState["SortAscending"] == null) ? true : (bool)ViewState["SortAscending"]; }
        set { ViewState["SortAscending"] = value; }
    }

    public void DisplayFolderBrowser(string folderPath, string filterExpression = null)
    {
        FolderPath = folderPath;
        FilterExpression = filterExpression;

        RefreshFilesGrid();
    }

    #region Grid events

    protected void grdFiles_OnRowDataBound(object sender, GridViewRowEventArgs e)
    {
        // Only the header row gets a sort arrow. The loop matches the current SortExpression
        // against each column's SortExpression, so a column without one never matches.
        if(e.Row.RowType != DataControlRowType.Header) { return; }
        if(string.IsNullOrWhiteSpace(SortExpression)) { return; }

        for (int i = 0; i < grdFiles.Columns.Count; i++)
        {
            string sortExpression = grdFiles.Columns[i].SortExpression;
            if (SortExpression == sortExpression)
            {
                System.Web.UI.WebControls.Image sortImage = new System.Web.UI.WebControls.Image()
                {
                    ImageUrl = SortAscending ? "~/Images/sort_up.gif" : "~/Images/sort_down.gif"
                };

                sortImage.Style.Add("margin-left", "3px");
                e.Row.Cells[i].Controls.Add(sortImage);
            }
        }
    }

    protected void grdFiles_OnPageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        grdFiles.PageIndex = e.NewPageIndex;
        // The grid's data source is not kept across postbacks, so the grid must be rebound after
        // PageIndex changes or it would show no rows.
        RefreshFilesGrid();
    }

    protected void grdFiles_OnSorting(object sender, GridViewSortEventArgs e)
    {
        // Clicking the sorted column again flips the direction. Clicking another column keeps the
        // current direction, e.g. FileSize descending followed by a click on Created stays
        // descending.
        if (SortExpression == e.SortExpression)
        {
            SortAscending = !SortAscending;
        }

        SortExpression = e.SortExpression;
        RefreshFilesGrid();
    }

    protected void grdFiles_OnRowCommand(object sender, GridViewCommandEventArgs e)
    {
        string commandName = e.CommandName;
        string commandArgument = e.CommandArgument as string;

        if(commandName != "SelectFile") { return; }
        // The command argument comes back with the postback, so the path is checked against the
        // folder before it is used.
        if (string.IsNullOrWhiteSpace(commandArgument) == false && IsFileInFolder(commandArgument))
        {
            // SelectedFilePath is set only when a handler is subscribed; without one, the click
            // changes nothing.
            if (FileSelected != null)
            {
                SelectedFilePath = commandArgument;
                FileSelected(this, System.EventArgs.Empty);
            }
        }
    }

    #endregion

    private bool IsFileInFolder(string filePath)
    {
        if (string.IsNullOrEmpty(FolderPath)) { return false; }
        try
        {
            char[] separators = { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
            // Compares the file's parent directory with the folder, ignoring case and trailing
            // separators, so files in subfolders fail. E.g. folder C:\Data\ and file C:\Data\a.txt
            // match, but C:\Data\Sub\a.txt does not. Paths that make GetFullPath throw return
            // false.
            string folder = Path.GetFullPath(FolderPath).TrimEnd(separators);
            string directory = Path.GetDirectoryName(Path.GetFullPath(filePath));
            return directory != null
                && string.Equals(folder, directory.TrimEnd(separators), StringComparison.OrdinalIgnoreCase);
        }
        catch (Exception)
        {
            return false;
        }
    }

    private void RefreshFilesGrid()
    {
        try
        {
            // A null filter lists all files in the folder.
            var query = from f in new DirectoryInfo(FolderPath).GetFiles(FilterExpression ?? "*")
                        select new
                        {
                            FileName = Path.GetFileName(f.Name),
                            FullPath = f.FullName,
                            Created = f.CreationTime,
                            LastWrite = f.LastWriteTime,
                            FileSize = f.Length,
                        };

            if (string.IsNullOrWhiteSpace(SortExpression) == false)
            {
                // Sorts by the name held in SortExpression, which is either a column's
                // SortExpression set in grdFiles_OnSorting or the FileName default.
                query = query.OrderBy(SortExpression, SortAscending);
            }

            grdFiles.DataSource = query.ToList();
            grdFiles.DataBind();
        }
        catch (Exception ex)
        {
            LogAndShowMessage("Error refreshing folder browser.", ex);
        }
    }

    private void LogAndShowMessage(string message, Exception ex = null)
    {
        // Only failures that carry an exception are written to the database log. The message is
        // shown only when the page's master is an X9MasterPage; otherwise it is dropped.
        if (ex != null)
        {
            var logger = new DBLogger("Folder Browser");
            logger.LogErrorMessage(ex, message);
        }

        X9MasterPage master = this.Page.Master as X9MasterPage;
        if (master != null)
        {
            master.PostMessage(message);
        }
    }
}
