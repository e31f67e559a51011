/*
 * Lists files ready for MICR export and lets the user queue ICL and ECP generation, or, in
 * recovery mode, redo either part or force a file complete. LoadGrid queries item summaries per
 * file and filters out exported files unless asked to show them. It keeps the result in view state
 * and binds it to gvFileList. gvFileList_RowDataBound then turns each row's hidden exported,
 * processing and ready flags into a status text in column 3. Each row command carries the file ID,
 * queues an export task, posts a message to the master page and rebinds the grid.
 */
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using GaltaVia;
using Button = System.Web.UI.WebControls.Button;
using CheckBox = System.Web.UI.WebControls.CheckBox;

public partial class X9ExportMICR : AuthorizedPageBase
{
    private X9MasterPage myMP;
    protected bool RecoveryMode
    {
        get { return Request.QueryString["T"] == "Recovery"; }
    }
    /// <summary>
    /// Kept in view state so the filtered list survives postbacks. LoadGrid's local variable of the
    /// same name shadows this property, hence the this. qualifier where the list is saved.
    /// </summary>
    protected List<ItemSummary> ItemSummaryList
    {
        get { return (List<ItemSummary>) ViewState["ItemSummaryList"]; }
        set { ViewState["ItemSummaryList"] = value; }
    }

    /// <summary>
    /// This field is never assigned, so the Generate button is read from column 0.
    /// </summary>
    private int _generateColIndex;
    private int _redoIclColIndex = 6;
    private int _redoEcpColIndex = 7;
    private int _forceCompleteColIndex = 8;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = Master as X9MasterPage;
            if (myMP != null)
            {
                myMP.PageTitle = "Generate MICR File";
                myMP.PageName = "X9ExportMICR";
                string titleNode = SiteMap.CurrentNode.Title;
                if (!string.IsNullOrEmpty(titleNode))
                {
                    myMP.PageTitle = titleNode;
                }
            }

            if (!Page.IsPostBack)
            {
                LoadGrid(false);
            }
        }
        catch (Exception ex)
        {
            // Unlike the image export page, a load failure here is rethrown wrapped rather than
            // posted as a message.
            throw new Exception("Error loading page for exporting MICR", ex);
        }
    }
    private void LoadGrid(bool ShowExported)
    {
        X9Query query = new X9Query(Globals.ConnectionString);

        QueryOptions options = new QueryOptions();
        options.QueryRows = EQueryRows.ItemSummaryByFile;
        List<ItemSummary> ItemSummaryList = null;

        int Count = 0; //count the records that are ready for export

        // HideExported is passed to the query as the inverse of ShowExported.
        bool HideExported = true;
        if (ShowExported)
        {
            HideExported = false;
        }

        bool IncludeProcessing = true;

        //hide exported by default
        bool? ExportedOnly = false;

        DateTime? StartDate = null;
        DateTime? EndDate = null;

        // In return deposit mode the query drops the exported-only filter by passing null and
        // limits the range to seven days back through tomorrow. Because IncludeProcessing becomes
        // false, it also asks for Outgoing instead of Incoming files.
        if (X9Settings.ReturnDepositMode)
        {
            IncludeProcessing = false;
            ExportedOnly = null;
            StartDate = DateTime.Now.AddDays(-7);
            EndDate = DateTime.Now.AddDays(1);
        }

        ItemSummaryList = query.GetItemSummaryByFile(
            options,
            StartDate,
            EndDate,
            ExportedOnly,
            (IncludeProcessing) ? EFileDirection.Incoming : EFileDirection.Outgoing,
            EItemType.All,
            HideExported);

        List<ItemSummary> ReturnList = new List<ItemSummary>();

        foreach (var x in ItemSummaryList)
        {
            //filter the items that show up in the grid
            if (ShowExported || (!x.FileExported.GetValueOrDefault()))
            {
                ReturnList.Add(x);
            }

            // A null FileExported or IsProcessing counts as false. For example, with ShowExported
            // false, a file that is exported and not processing is neither listed nor counted,
            // while a file still processing is both listed and counted.
            if (x.IsProcessing.GetValueOrDefault() || (x.FileExported.GetValueOrDefault() && ShowExported))
            {
                //Also count the ones that are still processing.
                Count++;
            }
        }
        //save the final returnlist so other functions can use it as well off the db
        this.ItemSummaryList = ReturnList;
        gvFileList.DataSource = ReturnList;
        gvFileList.DataBind();
        //Change Checked/Production column to a status text when we know the data
        if (Count > 0 || RecoveryMode)
        {
            // HeaderRow is null when no rows were bound, so the rename is skipped for an empty
            // grid.
            if (gvFileList.HeaderRow != null)
            {
                gvFileList.HeaderRow.Cells[3].Text = "Status";
            }
        }
        // Both buttons appear only for super users or in return deposit mode. Show is offered
        // while exported files are hidden and Hide while they are shown, so exactly one of them is
        // visible in those cases.
        btnShowExported.Visible = (Globals.IsSuperUser() || X9Settings.ReturnDepositMode) && !ShowExported;
        btnHideExported.Visible = (!Globals.IsSuperUser() && !X9Settings.ReturnDepositMode ? false : ShowExported);
    }

    protected void gvFileList_RowDataBound(object sender, GridViewRowEventArgs e)
    {
        if (e.Row.RowType == DataControlRowType.DataRow)
        {
            //Change the data the user sees from checkboxes to text controlled by types of checkboxes
            // there are three cells to check checkboxes=3 processing=4 complete=5
            CheckBox c = (CheckBox)e.Row.Cells[3].Controls[0];
            bool Exported = c.Checked;
            CheckBox p = (CheckBox)e.Row.Cells[4].Controls[0];
            bool IsProcessing = p.Checked;
            CheckBox l = (CheckBox)e.Row.Cells[5].Controls[0];
            bool ReadyForExport = l.Checked;

            Button b = (Button)e.Row.Cells[_generateColIndex].Controls[1];
            if (b != null && RecoveryMode)
            {
                b.Text = "Generate (ICL & ECP)";
            }

            // The checks run in order and later ones overwrite the text. A row that is processing
            // but not ready ends as "Loading", and an exported, ready row ends as "Exported". "Not
            // Generated" is set only when the row is not processing, not exported and ready.
            if (IsProcessing)
            {
                // hide the Controls and set the Text
                e.Row.Cells[3].Controls[0].Visible = false;
                e.Row.Cells[3].Text = "Processing";
            }

            if (Exported)
            {
                e.Row.Cells[3].Text = "Exported";
            }

            if (!ReadyForExport)
            {
                //disable button, otherwise user will click on it prematurely
                b.Enabled = false;
                e.Row.Cells[3].Text = "Loading";
            }

            if (!IsProcessing && !Exported && ReadyForExport)
            {
                e.Row.Cells[3].Text = "Not Generated";
            }
        }

        if (e.Row.RowType == DataControlRowType.Header || e.Row.RowType == DataControlRowType.DataRow)
        {
            // Columns 4 and 5 only feed the status text, so they are hidden on header and data
            // rows alike.
            e.Row.Cells[4].Visible = false;
            e.Row.Cells[5].Visible = false;
            e.Row.Cells[_redoIclColIndex].Visible = RecoveryMode;
            e.Row.Cells[_redoEcpColIndex].Visible = RecoveryMode;
            e.Row.Cells[_forceCompleteColIndex].Visible = RecoveryMode;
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
        // Generate builds both ICL and ECP, then rebinds with exported files hidden.
        if (e.CommandName == "Generate")
        {
            int FileID = Convert.ToInt32(e.CommandArgument);
            X9Export export = new X9Export(Globals.ConnectionString);
            var task = new ExportICLTask();
            task.FileID = FileID;
            // Generate, RedoICL and RedoECP set the same three removal flags and differ only in
            // which of ICL and ECP they enable.
            task.RemoveDuplicateItems = true;
            task.RemoveReturnedItems = true;
            task.RemoveMarkedForReturnItems = true;
            task.EnableECP = true;
            task.EnableICL = true;
            export.QueueGenerateICLFile(task);
            myMP.PostMessage("File Export process has been started.");
            LoadGrid(false);
        }
        if (e.CommandName == "RedoICL")
        {
            int FileID = Convert.ToInt32(e.CommandArgument);
            X9Export export = new X9Export(Globals.ConnectionString);
            var task = new ExportICLTask();
            task.FileID = FileID;
            task.RemoveDuplicateItems = true;
            task.RemoveReturnedItems = true;
            task.RemoveMarkedForReturnItems = true;
            task.EnableECP = false;
            task.EnableICL = true;
            export.QueueGenerateICLFile(task);
            myMP.PostMessage("Regenerating ICL only without ECP.");
            // Hide Exported is visible only while exported files are shown, so passing its
            // visibility rebinds in the current view.
            LoadGrid(btnHideExported.Visible);
        }
        if (e.CommandName == "RedoECP")
        {
            int FileID = Convert.ToInt32(e.CommandArgument);
            X9Export export = new X9Export(Globals.ConnectionString);
            var task = new ExportICLTask();
            task.FileID = FileID;
            task.RemoveDuplicateItems = true;
            task.RemoveReturnedItems = true;
            task.RemoveMarkedForReturnItems = true;
            task.EnableECP = true;
            task.EnableICL = false;
            export.QueueGenerateICLFile(task);
            myMP.PostMessage("Regenerating ECP only.");
            LoadGrid(btnHideExported.Visible);
        }
        if (e.CommandName == "ForceComplete")
        {
            int FileID = Convert.ToInt32(e.CommandArgument);
            X9Export export = new X9Export(Globals.ConnectionString);
            // ForceComplete reuses the image extraction task, keyed by file ID rather than by cash
            // letter date, with ForceCompleteOnly set.
            var task = new ExportImagesTask();
            task.FileID = FileID;
            task.ForceCompleteOnly = true;
            export.QueueExtractImages(task);
            myMP.PostMessage("Forcing complete without exporting images.");
            LoadGrid(btnHideExported.Visible);
        }
    }
}
