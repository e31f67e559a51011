/*
 * Lists summaries of loaded X9 files in a grid and lets a user queue an export task for one of
 * them. LoadGrid queries item summaries, drops exported files unless asked to show them, binds the
 * grid and picks which show/hide button is visible. gvFileList_RowDataBound then turns each row's
 * checkbox columns into one status word. The show and hide buttons rebind with the flag set either
 * way, and the Generate command queues an ExportICLTask and rebinds without exported files.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using MelsaRia.X9SQL;
using GaltaVia;

public partial class X9ExportMICR : AuthorizedPageBase
{
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = this.Master as X9MasterPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Generate MICR File";
                myMP.PageName = "X9ExportMICR";
            }
            if (!Page.IsPostBack)
            {
                LoadGrid(false);
            }
            // This runs on every request after the first-load LoadGrid call, so it overrides the
            // visibility LoadGrid chose. Click handlers run later and set it again through
            // LoadGrid.
            this.btnShowExported.Visible = Globals.IsSuperUser() || X9Settings.ArchiveImagesAfterFileLoad;
        }

        catch (Exception exc)
        {
            throw (new Exception("Error loading page for exporting MICR", exc));
        }

    }

    private void LoadGrid(bool ShowExported)
    {
        X9Query db = new X9Query(Globals.ConnectionString);
        QueryOptions qo = new QueryOptions();
        qo.QueryRows = EQueryRows.All;

        int loadedItems = 0;
        // This is passed to the query as the exported filter: true while exported files are
        // hidden, false while they are shown.
        bool exportedFilter = true;
        if (ShowExported)
            exportedFilter = false;

        bool isCashLetterWindow = true;
        bool? excludeSameFileForward = false;
        DateTime? startDate = null;
        DateTime? endDate = null;
        // With this setting the query covers every direction from seven days ago to tomorrow, and
        // excludeSameFileForward is null. Otherwise it asks for incoming files only, with no date
        // bounds and excludeSameFileForward false.
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            isCashLetterWindow = false;
            excludeSameFileForward = null;
            startDate = DateTime.Now.AddDays(-7);
            endDate = DateTime.Now.AddDays(+1);
        }


        List<ItemSummary> summaries = db.GetItemSummaryByFile(
            qo,
            startDate,
            endDate,
            excludeSameFileForward,
            isCashLetterWindow ? EFileDirection.Incoming : EFileDirection.All,
            EItemType.All,
            exportedFilter
            );

        List<ItemSummary> shownSummaries = new List<ItemSummary>();
        foreach (ItemSummary summary in summaries)
        {
            // A summary is dropped only when exported files are hidden and its FileExported is
            // true. A FileExported of false or null is always kept.
            if (((ShowExported == false && summary.FileExported == true) == false))
            {
                shownSummaries.Add(summary);
            }
            // This counts the rows that will carry a status word. The count decides below whether
            // column 3's header is renamed.
            if (summary.IsProcessing == true
                || (summary.FileExported == true && ShowExported))
            {
                loadedItems += 1;
            }
        }

        gvFileList.DataSource = shownSummaries;
        gvFileList.DataBind();
        if (loadedItems > 0 && gvFileList.HeaderRow != null)
        {
            gvFileList.HeaderRow.Cells[3].Text = "Status";
        }
        // Super users and the return-deposits setting get exactly one toggle button, matching the
        // current mode. Everyone else gets neither button.
        if ((Globals.IsSuperUser() || X9Settings.ReturnDeposits_Routing_InReturns_OutForwards) && ShowExported == false)
        {
            btnShowExported.Visible = true;
        }
        else
        {
            btnShowExported.Visible = false;
        }
        if ((Globals.IsSuperUser() || X9Settings.ReturnDeposits_Routing_InReturns_OutForwards) && ShowExported)
        {
            btnHideExported.Visible = true;
        }
        else
        {
            btnHideExported.Visible = false;
        }
    }

    /// <summary>
    /// Columns 3, 4 and 5 are read as the exported, processing and loaded flags. Later checks
    /// overwrite earlier text, so Loading beats Exported, which beats Processing. A row that is not
    /// yet loaded also has its Generate button disabled. Columns 4 and 5 are hidden in the row and
    /// the header after being read.
    /// </summary>
    protected void gvFileList_RowDataBound(object sender, GridViewRowEventArgs e)
    {
        if (e.Row.RowType == DataControlRowType.DataRow)
        {
            CheckBox ChkBoxExported = (CheckBox)e.Row.Cells[3].Controls[0];
            bool exported = ChkBoxExported.Checked;

            CheckBox ChkBoxProcessing = (CheckBox)e.Row.Cells[4].Controls[0];
            bool processing = ChkBoxProcessing.Checked;

            CheckBox ChkBoxLoaded = (CheckBox)e.Row.Cells[5].Controls[0];
            bool loading = ChkBoxLoaded.Checked == false;

            Button btnGenerate = (Button)e.Row.Cells[0].Controls[1];

            if (processing)
            {
                e.Row.Cells[3].Controls[0].Visible = false;
                e.Row.Cells[3].Text = "Processing";
            }
            if (exported)
            {
                e.Row.Cells[3].Text = "Exported";
            }
            if (loading)
            {
                btnGenerate.Enabled = false;
                e.Row.Cells[3].Text = "Loading";
            }
            if(exported == false && processing == false && loading == false)
            {
                e.Row.Cells[3].Text = "";
            }


            e.Row.Cells[4].Visible = false;
            e.Row.Cells[5].Visible = false;
            gvFileList.HeaderRow.Cells[4].Visible = false;
            gvFileList.HeaderRow.Cells[5].Visible = false;
        }
    }

    protected void btnShowExported_Click(object sender, EventArgs e)
    {
        LoadGrid(true);
    }

    protected void btnHideExported_Click(object sender, EventArgs e)
    {
        LoadGrid(false);
    }

    protected void gvFileList_RowCommand(object sender, GridViewCommandEventArgs e)
    {
        if (e.CommandName == "Generate")
        {

            // The row's command argument carries the file ID given to the export task.
            int fileId = Convert.ToInt32(e.CommandArgument);

            X9Queue mq = new X9Queue(Globals.ConnectionString);
            ExportICLTask eiTask = new ExportICLTask();
            eiTask.FileID = fileId;
            // The task is set to drop duplicate, returned and marked-for-return items before
            // QueueGenerateICLFile receives it. This page does not wait for the export.
            eiTask.RemoveDuplicateItems = true;
            eiTask.RemoveReturnedItems = true;
            eiTask.RemoveMarkedForReturnItems = true;
            mq.QueueGenerateICLFile(eiTask);
            myMP.PostMessage("File Export process has been started.");
            LoadGrid(false); // so button goes away (not exported).
        }
    }

    protected void gvFileList_SelectedIndexChanged(object sender, EventArgs e)
    {

    }
}
