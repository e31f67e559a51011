/*
 * Lists a folder's files in a grid, with paging and sorting by column. The folder, file filter,
 * sort column, direction and last selected file are kept in ViewState, so they survive postbacks.
 * DisplayFolderBrowser sets the folder and filter, then binds the grid. Paging and sort events
 * update the state and rebind. A "SelectFile" row command stores its argument as SelectedFilePath
 * and raises FileSelected. Listing errors are logged and posted as a message on the master page.
 */
using System;
using System.IO;
using System.Linq;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Utils;

public partial class ucFolderBrowser : System.Web.UI.UserControl
{
    public event EventHandler<EventArgs> FileSelected;

    /// <summary>
    /// Public property - last file selected
    /// </summary>
    public string SelectedFilePath 
    { 
        get { return ViewState["SelectedFilePath"] as string; }
        set { ViewState["SelectedFilePath"] = value; }
    }

    /// <summary>
    /// Private property - last path selected
    /// </summary>
    protected string FolderPath 
    {
        get { return ViewState["FolderPath"] as string; }
        set { ViewState["FolderPath"] = value; }
    }

    /// <summary>
    /// Private property - last filter used
    /// </summary>
    protected string FilterExpression 
    {
        get { return ViewState["FilterExpression"] as string; }
        set { ViewState["FilterExpression"] = value; }
    }

    /// <summary>
    /// Private property - last sort expression used
    /// </summary>
    protected string SortExpression
    {
        // Sorts by "Name" until a sort is chosen.
        get { return (ViewState["SortExpression"] == null) ? "Name" : (string)ViewState["SortExpression"];  }
        set { ViewState["SortExpression"] = value; }
    }

    /// <summary>
    /// Private property - last sort order used
    /// </summary>
    protected bool SortAscending 
    {
        // Sorts ascending until toggled.
        get { return (ViewState["SortAscending"] == null) ? true : (bool)ViewState["SortAscending"]; }
        set { ViewState["SortAscending"] = value; }
    }

    /// <summary>
    /// Opens the Folder Browser on the specified folder path
    /// </summary>
    public void DisplayFolderBrowser(string folderPath, string filterExpression = null)
    {
        FolderPath = folderPath;
        FilterExpression = filterExpression;

        RefreshFilesGrid();
    }

    protected void grdFiles_OnRowDataBound(object sender, GridViewRowEventArgs e)
    {
        // Only the header row gets the arrow image. It is added to each column whose
        // SortExpression equals the current one.
        if (e.Row.RowType != DataControlRowType.Header) return;

        if (string.IsNullOrWhiteSpace(SortExpression)) return;

        for (var i = 0; i < grdFiles.Columns.Count; i++)
        {
            var sortExpression = grdFiles.Columns[i].SortExpression;
            if (SortExpression == sortExpression)
            {
                var sortImage = new Image() { ImageUrl = SortAscending ? "~/Images/sort_up.gif" : "~/Images/sort_down.gif" };
                sortImage.Style.Add("margin-left", "3px");
                e.Row.Cells[i].Controls.Add(sortImage);
            }
        }
    }

    protected void grdFiles_OnPageIndexChanging(object sender, GridViewPageEventArgs e)
    {
        grdFiles.PageIndex = e.NewPageIndex;
        RefreshFilesGrid();
    }

    protected void grdFiles_OnSorting(object sender, GridViewSortEventArgs e)
    {
        // Clicking the current column reverses the direction; a different column keeps the current
        // direction. Example: Name ascending, click Name gives descending, then click Length gives
        // Length descending.
        if (SortExpression == e.SortExpression)
        {
            SortAscending = !SortAscending;
        }

        SortExpression = e.SortExpression;
        RefreshFilesGrid();
    }

    protected void grdFiles_OnRowCommand(object sender, GridViewCommandEventArgs e)
    {
        var cmdName = e.CommandName;
        var cmdArg = e.CommandArgument as string;

        if (cmdName != "SelectFile") return;

        // The path is stored only when the argument is non-blank and a handler is attached, so
        // with no subscriber SelectedFilePath does not change.
        if (!string.IsNullOrWhiteSpace(cmdArg) && FileSelected != null)
        {
            SelectedFilePath = cmdArg;
            FileSelected(this, EventArgs.Empty);
        }
    }

    private void RefreshFilesGrid()
    {
        try
        {
            // A null filterExpression lists all files in the folder.
            // The error is caught and logged below.
            var fileInfoSeq = 
                new DirectoryInfo(FolderPath).GetFiles(FilterExpression ?? "*").Select(f => new { Name = Path.GetFileName(f.Name), f.FullName, f.CreationTime, f.LastWriteTime, f.Length });
            
            if (!string.IsNullOrWhiteSpace(SortExpression))
            {
                fileInfoSeq = fileInfoSeq.OrderBy(SortExpression, SortAscending);
            }

            // ToList runs the deferred sort inside the try, so failures there are caught too.
            grdFiles.DataSource = fileInfoSeq.ToList();
            grdFiles.DataBind();
        }
        catch (Exception ex)
        {
            LogAndShowMessage("Error refreshing folder browser.", ex);
        }
    }

    private void LogAndShowMessage(string message, Exception ex = null)
    {
        // Only failures with an exception are written to the log. The message is shown only when
        // the master page is an X9MasterPage.
        if (ex != null)
        {
            new DBLogger("Folder Browser").LogErrorMessage(ex, message);
        }

        var x9Page = Page.Master as X9MasterPage;
        if (x9Page != null) x9Page.PostMessage(message);
    }
}
