/*
 * Lists the cash letter dates that have already been exported and lets the user start image
 * extraction and the Oracle load for a chosen date. LoadGrid builds one ExportImagesItem per date
 * and binds the list to gvFileList. Row buttons raise gvFileList_RowCommand with the date as the
 * command argument, which queues the work and then rebinds the grid. RecoveryMode is read from the
 * query string and decides the Generate button label and whether the separate redo columns are
 * shown. ShowMessage both logs each status or error text and posts it to the master page.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using GaltaVia;

public partial class AMP_X9ExportImages : AuthorizedPageBase
{
    private X9MasterPage myMP;
    /// <summary>
    /// True only when the T query parameter equals "Recovery" exactly; a missing parameter gives
    /// null and so false. It is read again on every access, so a postback stays in recovery mode
    /// only if the URL still carries the parameter.
    /// </summary>
    protected bool RecoveryMode
    {
        get { return Request.QueryString["T"] == "Recovery"; }
    }

    /// <summary>
    /// This field is never assigned, so it stays 0 and the Generate button is taken from the first
    /// column.
    /// </summary>
    private int _generateColIndex;
    /// <summary>
    /// These are the columns that hold the Redo Images and Redo Oracle buttons; RowDataBound hides
    /// them outside recovery mode.
    /// </summary>
    private int _exportImagesColIndex = 4;
    private int _exportOracleColIndex = 5;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = Master as X9MasterPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Export Images";
                myMP.PageName = "X9ExportImages";
                // A non-empty site map title replaces the fixed title set just above.
                string titleNode = SiteMap.CurrentNode.Title;
                if (!string.IsNullOrEmpty(titleNode))
                {
                    myMP.PageTitle = titleNode;
                }
            }

            // The grid is bound only on first load. On a postback, the event handlers call
            // LoadGrid themselves after they act.
            if (!Page.IsPostBack)
            {
                LoadGrid();
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Error loading page for exporting images", ex);
        }
    }
    /// <summary>
    /// Logs the text as an error when an exception is given and as information otherwise, then
    /// posts it to the master page. The exception's message is added to the shown text only when
    /// exceptionOnScreen is true. Any failure inside is logged against the same text rather than
    /// rethrown.
    /// </summary>
    private void ShowMessage(string messageIn, Exception exIn = null, bool exceptionOnScreen = false)
    {
        DBLogger logger2 = new DBLogger("Screen Message/Export");
        logger2.UserID = GaltaVia.Globals.CurrentUser.UserID;
        string outMessage = messageIn;
        try
        {
            logger2.AuditType = EAuditType.Export;
            if (exceptionOnScreen)
            {
                outMessage = messageIn + " " + exIn.Message;
            }

            if (exIn != null)
            {
                logger2.LogErrorMessage(exIn, outMessage);
            }
            else
            {
                logger2.LogInformationMessage(EAuditType.Export, outMessage);
            }

            myMP.PostMessage(outMessage);
        }
        catch (Exception exLast)
        {
            logger2.LogErrorMessage(exLast, outMessage);
        }
    }

    private void LoadGrid()
    {
        try
        {
            X9Query query = new X9Query(Globals.ConnectionString);
            List<DateTime> CLDateList = query.GetExportedCashLetterDates();
            List<ExportImagesItem> list = new List<ExportImagesItem>();

            foreach (var cl in CLDateList)
            {
                list.Add(new ExportImagesItem(cl));
            }

            if (RecoveryMode)
            {
                // This text is shown instead of rows when no exported dates exist.
                gvFileList.EmptyDataText = "To Redo Images or Redo Oracle, first Redo ICL in Recovery->Re-Generate MICR File.";
            }

            gvFileList.DataSource = list;
            gvFileList.DataBind();
        }
        catch (Exception ex)
        {
            ShowMessage("Error loading list for exporting images", ex);
        }
    }

    protected void btnShowExported_Click(object sender, EventArgs e)
    {
        LoadGrid();
    }

    protected void gvFileList_RowCommand(object sender, GridViewCommandEventArgs e)
    {
        if (e.CommandName == "Generate")
        {
            // generate the export images file
            string conn = Globals.ConnectionString;
            // CommandArgument carries the cash letter date of the clicked row.
            DateTime cashLetterDate = Convert.ToDateTime(e.CommandArgument);
            X9Export export = new X9Export(conn);
            var task = new ExportImagesTask();
            task.CashLetterDate = cashLetterDate;
            export.QueueExtractImages(task);
            myMP.PostMessage("Image Export process has been started.");
            // import the export images file
            var ef = new ExportImagesItem(cashLetterDate);
            X9ToOracle.X9ToOracleConnection o2o = new X9ToOracle.X9ToOracleConnection();
            // The Oracle package is started straight after queuing, using the file IDs gathered
            // for the same date. An empty error string means the package started.
            string err = o2o.StartX9ToOracleSSISPackage(ef.FileIDList, conn);
            if (err.Length == 0)
            {
                ShowMessage("Export to Oracle process has been started.");
            }
            else
            {
                ShowMessage(string.Format("Error starting Export to Oracle process.{0} FileIDList{1}", err, ef.FileIDList));
            }
            LoadGrid();
        }//Generate
        if (e.CommandName == "RedoImages")
        {
            // generate the export images file
            string conn = Globals.ConnectionString;
            DateTime cashLetterDate = Convert.ToDateTime(e.CommandArgument);
            X9Export export = new X9Export(conn);
            var task = new ExportImagesTask();
            task.CashLetterDate = cashLetterDate;
            export.QueueExtractImages(task);
            myMP.PostMessage("Image Export process has been started.");
            LoadGrid();
        }//RedoImages
        if (e.CommandName == "RedoOracle")
        {
            // import the export images file
            string conn = Globals.ConnectionString;
            DateTime cashLetterDate = Convert.ToDateTime(e.CommandArgument);
            var ef = new ExportImagesItem(cashLetterDate);
            X9ToOracle.X9ToOracleConnection o2o = new X9ToOracle.X9ToOracleConnection();
            string err = o2o.StartX9ToOracleSSISPackage(ef.FileIDList, conn);
            if (err.Length == 0)
            {
                ShowMessage("Export to Oracle process has been started.");
            }
            else
            {
                ShowMessage(string.Format("Error starting Export to Oracle process.{0} FileIDList{1}", err, ef.FileIDList));
            }
            LoadGrid();
        }//RedoOracle
    }

    protected void gvFileList_RowDataBound(object sender, GridViewRowEventArgs e)
    {
        if (e.Row.RowType == DataControlRowType.DataRow)
        {
            Button g = (Button)e.Row.Cells[_generateColIndex].Controls[1];
            if (RecoveryMode)
            {
                g.Text = "Generate (Images & Oracle)";
            }
        }
        if (e.Row.RowType == DataControlRowType.Header || e.Row.RowType == DataControlRowType.DataRow)
        {
            // Header and data cells are hidden together so the column headings stay aligned with
            // the row cells.
            e.Row.Cells[_exportImagesColIndex].Visible = RecoveryMode;
            e.Row.Cells[_exportOracleColIndex].Visible = RecoveryMode;
        }
    }
}
