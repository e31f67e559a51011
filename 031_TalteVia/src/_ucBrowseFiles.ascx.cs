/*
 * Lists loaded files as repeater rows, each with links that drill into the file's cash letters,
 * duplicates, waiting-review or returned items, and passes the chosen action up through
 * NotifyParent. Rows come from one of two sources: DisplayFiles stores a date range and binds to
 * odsFiles, whose Selecting handler turns that range and ShowReturnFiles into query parameters,
 * while ShowItems binds the in-memory ItemList filled by AddItem. For each row,
 * rptFiles_ItemDataBound decides which links or plain labels show, based on the file's load,
 * deletion and export state and its counts. On the first request, Page_Load recalculates the
 * per-file summaries before any binding.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;
using GaltaVia.BrowseEventArgs;

public partial class ucBrowseFiles : BrowseBaseControl
{
    /// <summary>
    /// Set by DisplayFiles and read by odsFiles_Selecting during that same bind; until then they
    /// hold DateTime.MinValue.
    /// </summary>
    private System.DateTime StartDate;
    private System.DateTime EndDate;

    #region Construction

    public ucBrowseFiles()
        : base()
    {
        // Builds the child controls when the object is constructed instead of waiting for the page
        // lifecycle.
        this.CreateChildControls();
        return;
    }

    #endregion

    #region Properties

    protected override BrowseLevel BrowseLevel
    {
        get { return BrowseLevel.File; }
    }


    /// <summary>
    /// Read only by ShowItems for the header text; null gives "No Date Specified."
    /// </summary>
    public DateTime? ShowDate { get; set; }

    /// <summary>
    /// When true, a fully loaded file that is not being deleted is selectable even after export;
    /// when false, only files not yet exported are selectable.
    /// </summary>
    private bool _AllowSelectReturned = true;
    public bool AllowSelectReturned
    {
        get { return _AllowSelectReturned; }
        set { _AllowSelectReturned = value; }
    }

    /// <summary>
    /// When false, all five count columns show plain labels instead of links, whatever their
    /// counts.
    /// </summary>
    private bool _IncludeDupRetLinks = true;
    public bool IncludeDupRetLinks
    {
        get { return _IncludeDupRetLinks; }
        set { _IncludeDupRetLinks = value; }
    }

    /// <summary>
    /// Data source for ShowItems; AddItem appends to it and the setter replaces it whole.
    /// </summary>
    private List<ItemSummary> _ItemList = new List<ItemSummary>();
    public List<ItemSummary> ItemList
    {
        get { return _ItemList; }
        set { _ItemList = value; }
    }

    /// <summary>
    /// Sent inverted as excludeReturnFiles, so the default false leaves return files out of the
    /// query.
    /// </summary>
    private bool _showReturnFiles = false;
    public bool ShowReturnFiles
    {
        get { return _showReturnFiles; }
        set { _showReturnFiles = value; }
    }

    /// <summary>
    /// Cast of Page.Master; an InvalidCastException results if the page uses a master of another
    /// type.
    /// </summary>
    protected X9MasterPage X9MasterPage
    {
        get { return (X9MasterPage)Page.Master; }
    }

    #endregion

    #region Events

    protected void Page_Load(object sender, EventArgs e)
    {
        // Skipped on postbacks, so the recalculation grouped by file runs once per fresh visit.
        if (Page.IsPostBack == false)
            MelsaRia.X9SQL.Maintain.X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.File, false, false, null);
    }

    protected void rptFiles_ItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        // this is needed or data bind error
        if (e.Item.DataItem == null)
            return;

        ItemSummary data = (ItemSummary) e.Item.DataItem;

        // Check if the file is being deleted
        if (data.FlagForDeletion == true)
        {
            // Deletion is checked first, so a file being deleted is never also labelled as
            // loading.
            data.FileName = "Deleting: " + data.FileName;
        }
        // This just deals with recently added files that haven't been updated yet
        else if (data.FileLoadIsComplete == false || data.NumItems == null)
        {
            // Zeroing the counts lets the later count comparisons and the display work on numbers.
            // A row with NumItems null but FileLoadIsComplete true still gets the "Loading:"
            // prefix and can remain selectable. NumItemsWaitingReview is not reset here.
            data.FileName = "Loading: " + data.FileName;
            data.NumItems = 0;
            data.NumCashLetters = 0;
            data.TotalDuplicateItemAmount = 0;
            data.TotalItemAmount = 0;
            data.TotalReturnedItemAmount = 0;
            data.TotalReturnedWithMarkedItemAmount = 0;
            data.NumDuplicateItemsDetected = 0;
            data.NumDuplicateItemsMarkedForReturn = 0;
            data.NumDuplicateItemsReturned = 0;
            data.NumItemsReturned = 0;
            data.NumItemsMarkedForReturn = 0;
        }

        // .Value throws InvalidOperationException when FileExported is null.
        bool FileExported = data.FileExported.Value;

        bool selectable = false;

        // Example: loaded, not deleting, exported, AllowSelectReturned false gives selectable =
        // false || false = false.
        if (data.FileLoadIsComplete == true && data.FlagForDeletion == false)
            selectable = AllowSelectReturned || (FileExported == false);

        ((LinkButton) e.Item.FindControl("hylFile")).Visible = selectable;
        ((Label) e.Item.FindControl("lblFile")).Visible = (selectable == false);
        // A non-selectable row shows its name as a label and dashes for the item count and
        // amounts.
        if (selectable == false)
        {
            ((Label) e.Item.FindControl("lblFile")).Text = data.FileName;
            ((Label) e.Item.FindControl("lblNumItems")).Text = "-";
            ((Label) e.Item.FindControl("lblAmount")).Text = "-";
            ((Label) e.Item.FindControl("lblTotalReturnedItemAmount")).Text = "-";
        }
        else
        {
            ((LinkButton) e.Item.FindControl("hylFile")).Text = data.FileName;
        }

        // Duplicates
        // Duplicates require that something has been scanned so they don't show up
        // unless some result is guaranteed.
        ((LinkButton) e.Item.FindControl("hylFileDuplicates")).Visible = data.NumDuplicateItemsDetected > 0 && _IncludeDupRetLinks;
        ((Label) e.Item.FindControl("lblFileDuplicates")).Visible = data.NumDuplicateItemsDetected == 0 || _IncludeDupRetLinks == false;

        // Duplicates already returned
        ((LinkButton) e.Item.FindControl("hylFileDupsReturned")).Visible = data.NumDuplicateItemsReturned > 0 && _IncludeDupRetLinks;
        ((Label) e.Item.FindControl("lblFileDupsReturned")).Visible = data.NumDuplicateItemsReturned == 0 || _IncludeDupRetLinks == false;

        // Waiting Review
        ((LinkButton) e.Item.FindControl("hylFileWaitingReview")).Visible = data.NumItemsWaitingReview > 0 && _IncludeDupRetLinks;
        ((Label) e.Item.FindControl("lblFileWaitingReview")).Visible = data.NumItemsWaitingReview == 0 || _IncludeDupRetLinks == false;

        // Items marked for return
        ((LinkButton) e.Item.FindControl("hylFileMarkedReturn")).Visible = data.NumItemsMarkedForReturn > 0 && _IncludeDupRetLinks;
        ((Label) e.Item.FindControl("lblFileMarkedReturn")).Visible = data.NumItemsMarkedForReturn == 0 || _IncludeDupRetLinks == false;

        // Returned
        ((LinkButton) e.Item.FindControl("hylFileReturned")).Visible = data.NumItemsReturned > 0 && _IncludeDupRetLinks;
        ((Label) e.Item.FindControl("lblFileReturned")).Visible = data.NumItemsReturned == 0 || _IncludeDupRetLinks == false;

        // Remove File
        // Only show remove link if the IsRemove user is a user allowed to remove a file 
        // and if processing hasn't started (either marked for return or processed)
        if (X9Settings.ReturnDepositMode || !Globals.RemoveFileLimitToNonProcessed)
        {
            // If in archieved / or processed mode only show the remove file link to Remove users
            // without restricting it to those with no nothing happening to the file
            ((LinkButton) e.Item.FindControl("hylFileRemove")).Visible = Globals.IsRemoveFileUser();
        }
        else
        {
            ((LinkButton) e.Item.FindControl("hylFileRemove")).Visible = (data.NumItemsMarkedForReturn.GetValueOrDefault() + data.NumItemsReturned.GetValueOrDefault() == 0) && selectable && Globals.IsRemoveFileUser();
        }
        // Each count column above shows its link only when the count is above zero and
        // IncludeDupRetLinks is true, and otherwise its label. A null count fails both tests and
        // hides both. Outside ReturnDepositMode, and when removal is limited to unprocessed files,
        // the remove link also needs zero marked and returned items and a selectable row.
        return;
    }

    /// <summary>
    /// Every branch takes the file id from CommandArgument and the file name from the LinkButton at
    /// Controls[1], which depends on the template's control order.
    /// </summary>
    protected void rptFiles_ItemCommand(object source, RepeaterCommandEventArgs e)
    {
        int itemCount = 0;

        switch (e.CommandName)
        {
            case "Select":
                // A non-numeric label falls back to a count of 0. The other count cases below use
                // int.Parse with no fallback and throw FormatException on non-numeric text.
                try // Apparently once in a great while the lblNumItems is coming back empty.
                {
                    itemCount = int.Parse(((Label)e.Item.FindControl("lblNumItems")).Text);
                }
                catch
                {
                    itemCount = 0;
                }
                NotifyParent(BrowseAction.ShowCashLetters, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            // The count is parsed from the link's own text, which the template fills.
            case "ShowDuplicates":
                itemCount = int.Parse(((LinkButton) e.Item.FindControl("hylFileDuplicates")).Text);
                NotifyParent(BrowseAction.ShowDuplicates, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "ShowDupsReturned":
                itemCount = int.Parse(((LinkButton) e.Item.FindControl("hylFileDupsReturned")).Text);
                NotifyParent(BrowseAction.ShowDupsReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "ShowWaitingReview":
                itemCount = int.Parse(((LinkButton) e.Item.FindControl("hylFileWaitingReview")).Text);
                NotifyParent(BrowseAction.ShowWaitingReview, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "ShowMarkedReturn":
                itemCount = int.Parse(((LinkButton) e.Item.FindControl("hylFileMarkedReturn")).Text);
                NotifyParent(BrowseAction.ShowMarkedReturn, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "ShowReturned":
                itemCount = int.Parse(((LinkButton) e.Item.FindControl("hylFileReturned")).Text);
                NotifyParent(BrowseAction.ShowReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            // The role is checked again on the server before notifying, and itemCount stays 0 for
            // remove and print.
            case "RemoveFile":
                if (Globals.IsRemoveFileUser())
                    NotifyParent(BrowseAction.RemoveFile, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "PrintFile":
                if (Globals.IsRemoveFileUser())
                    NotifyParent(BrowseAction.PrintFile, int.Parse(e.CommandArgument.ToString()), ((LinkButton) e.Item.Controls[1]).Text, itemCount, e.Item.ItemIndex, 0);
                break;

            case "PrepareAll":
                // Converted to Int64 rather than int, unlike the other commands' ids.
                Int64 FileId = Convert.ToInt64(e.CommandArgument);
                MelsaRia.X9SQL.Export.X9Export Exporter = new MelsaRia.X9SQL.Export.X9Export(Globals.ConnectionString);
                // Queues preparation of all waiting letters for this one file; the parent is not
                // notified, and the only feedback is the master page message.
                Exporter.QueuePrepareLetters(0, true, MelsaRia.X9SQL.ELettersToProcess.WaitingAll, FileId);

                this.X9MasterPage.PostMessage("Queued prepare all letters for file");
                break;
        }
        return;
    }

    #endregion

    #region Public Methods

    public void AddItem(ItemSummary Item)
    {
        _ItemList.Add(Item);
    }

    /// <summary>
    /// The fields must be set before DataBind, because odsFiles_Selecting reads them while the bind
    /// runs.
    /// </summary>
    public void DisplayFiles(DateTime StartDate, DateTime EndDate)
    {
        this.StartDate = StartDate;
        this.EndDate = EndDate;

        this.rptFiles.DataSource = this.odsFiles;
        try
        {
            // Bind errors are logged and not rethrown, so the page still renders.
            rptFiles.DataBind();
        }
        catch (Exception ex)
        {
            MelsaRia.X9SQL.DBLogger X9Logger = new MelsaRia.X9SQL.DBLogger("Browse Files");
            X9Logger.LogErrorMessage(ex, "Error displaying files.");
        }

        // The empty-result label shows when no rows were produced, including after a failed bind.
        lblNoneFound.Visible = (rptFiles.Items.Count == 0);
    }

    public void ShowItems()
    {
        this.rptFiles.DataSource = this._ItemList;
        this.rptFiles.DataBind();

        // Controls[0].Controls[0] is taken as the header item holding lblDate, so the template
        // needs a header.
        Label lblDate = (Label) this.rptFiles.Controls[0].Controls[0].FindControl("lblDate");

        string friendlyDate = "";
        // Equality with DateTime.Today only matches midnight values. For example, yesterday at
        // 00:00 gives "Files Loaded:  Yesterday, " plus the short date, while a value with a time
        // part gets no friendly prefix.
        if (this.ShowDate == DateTime.Today)
            friendlyDate = "Today, ";
        else if (this.ShowDate == DateTime.Today.AddDays(-1))
            friendlyDate = "Yesterday, ";
        else if (this.ShowDate == DateTime.Today.AddDays(-2))
            friendlyDate = "Two Days Ago, ";

        if (this.ShowDate != null)
        {
            lblDate.Text = "Files Loaded:  " + friendlyDate + ShowDate.Value.ToShortDateString();
        }
        else
        {
            lblDate.Text = "No Date Specified.";
        }
    }

    #endregion

    #region New ODS
    /// <summary>
    /// Supplies the select method's arguments by name, so these keys must match its parameter
    /// names.
    /// </summary>
    protected void odsFiles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        QueryOptions o = new QueryOptions();
        // MaxRows is the row limit passed to the query.
        o.QueryRows = EQueryRows.MaxRows;

        e.InputParameters["o"] = o;
        e.InputParameters["StartDate"] = this.StartDate;
        e.InputParameters["EndDate"] = this.EndDate;
        e.InputParameters["excludeReturnFiles"] = !this._showReturnFiles;
        // False asks the select method for its descending order.
        e.InputParameters["ascending"] = false;
    }
    #endregion

    

   
}
