/*
 * Lists exported cash letter dates in a grid and lets a row's Generate command queue an image
 * export task for that date. When the global Oracle export switch is on, the same command also
 * starts an SSIS package for that date's file IDs and reports the outcome through ShowMessage.
 * ShowMessage logs every message before posting it on the master page. The grid is rebuilt after
 * each command and on the refresh button. myMP is set in Page_Load and then used by ShowMessage
 * and the row command.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using X9SQL = MelsaRia.X9SQL;
using X9Export = MelsaRia.X9SQL.Export;
using X9SQLQuery = MelsaRia.X9SQL.Query;
using X9ExportTask = MelsaRia.X9SQL.Tasks;
using GaltaVia;

public partial class BELTALIA_X9ExportImages : AuthorizedPageBase
{
    /// <summary>
    /// Cast of the master page, done in Page_Load; it is null when the master is not an
    /// X9MasterPage, and then the title and name are left unset.
    /// </summary>
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = this.Master as X9MasterPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Export Images";
                myMP.PageName = "X9ExportImages";
            }
            // The grid is loaded only on the first request; on later requests it is reloaded by
            // the refresh button or after a row command.
            if (!this.Page.IsPostBack)
            {
                // Set values to display.
                LoadGrid();
            }
        }
        catch (Exception exc)
        {
            ShowMessage("Error loading page for exporting images", exc);
        }
    }

    private void ShowMessage(string messageIn,
        Exception exIn = null, bool exceptionOnScreen = false)
    {
        // Every message is logged: errors with their exception, and all other messages as FileLoad
        // information entries.
        X9SQL.DBLogger log = new X9SQL.DBLogger("Screen Message/Export");
        log.UserID = Globals.CurrentUser.UserID;

        string messageScreen = messageIn;
        try
        {
            log.AuditType = X9SQL.EAuditType.FileLoad;

            // If requested, append the exception message to the screen message.
            if (exceptionOnScreen)
            {
                messageScreen = messageIn + " " + exIn.Message;
            }
            if (exIn != null)
            {
                log.LogErrorMessage(exIn, messageScreen);
            }
            else
            {
                log.LogInformationMessage(
                    X9SQL.EAuditType.FileLoad, messageScreen);
            }

            // Show message box on screen.
            myMP.PostMessage(messageScreen);
        }
        catch (Exception exc)
        {
            // A failure while logging or posting is logged with the same screen text rather than
            // passed back to the caller.
            log.LogErrorMessage(exc, messageScreen);
        }
    }

    private void LoadGrid()
    {
        try
        {
            // This tells us which db to connect to.
            X9SQLQuery.X9Query query = new X9SQLQuery.X9Query(Globals.ConnectionString);
            // Each date returned becomes one grid row; an empty list binds an empty grid.
            List<DateTime> dates = query.GetExportedCashLetterDates();

            List<ExportImagesItem> items = new List<ExportImagesItem>();
            foreach (DateTime d in dates)
            {
                items.Add(new ExportImagesItem(d));
            }

            gvFileList.DataSource = items;
            gvFileList.DataBind();
        }
        catch (Exception exc)
        {
            ShowMessage("Error loading list for exporting images", exc);
        }
    }

    protected void btnShowExported_Click(object sender, EventArgs e)
    {
        LoadGrid();
    }

    protected void gvFileList_RowCommand(object sender, GridViewCommandEventArgs e)
    {
        if (e.CommandName == "Generate") // Generate Export Images
        {
            // This tells us which db to connect to.
            string connectionString = Globals.ConnectionString;
            // The command argument carries the row's cash letter date; an unparseable value throws
            // here, and nothing in this handler catches it.
            DateTime cashLetterDate = Convert.ToDateTime(e.CommandArgument);

            // Call process
            X9Export.X9Queue exportQueue = new X9Export.X9Queue(connectionString);
            X9ExportTask.ExportImagesTask task = new X9ExportTask.ExportImagesTask();
            task.CashLetterDate = cashLetterDate;
            exportQueue.QueueExtractImages(task);
            // This is posted once the task is queued; the export itself runs outside this request.
            myMP.PostMessage("Image Export process has been started.");

            // If enabled, start Oracle job.
            if (Globals.ExportToOracle)
            {
                ExportImagesItem item = new ExportImagesItem(cashLetterDate);
                // Start Oracle job
                X9ToOracle.X9ToOracleConnection x9ToOracleConnection = new X9ToOracle.X9ToOracleConnection();
                // An empty return string means the package started; any other text is shown first,
                // followed by a generic failure line.
                string returnMessage = x9ToOracleConnection.StartX9ToOracleSSISPackage(item.FileIDList, connectionString);
                if (returnMessage.Length == 0)
                {
                    ShowMessage("Export to Oracle process has been started.");
                }
                else
                {
                    ShowMessage(returnMessage);
                    ShowMessage("Error starting Export to Oracle process.");
                }
            }

            // Refresh grid
            LoadGrid();
        }
    }
}
