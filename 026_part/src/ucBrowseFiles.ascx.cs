/*
 * Lists X9 files in a repeater, with per-row counts and actions. Rows come either from the
 * odsFiles data source over a date range (DisplayFiles) or from a list filled through AddItem
 * (ShowItems). During binding, rptFiles_ItemDataBound decides which counts show as clickable link
 * buttons and which as plain labels, and whether the remove link appears. rptFiles_ItemCommand
 * turns a clicked row command into either a NotifyParent call to the host page or a queued
 * background job, usually followed by a master-page message. DisplayFiles stores the date range in
 * fields that odsFiles_Selecting reads while the data source selects, so the dates must be set
 * before DataBind runs.
 */
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL;
using GaltaVia;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Tasks;

public partial class ucBrowseFiles : BrowseBaseControl
{
    /// <summary>
    /// Set by DisplayFiles and passed to the data source in odsFiles_Selecting; they keep
    /// DateTime's default value if DisplayFiles was not called in this request.
    /// </summary>
    private DateTime StartDate;
    private DateTime EndDate;
    /// <summary>
    /// Defaults to true, so exported files stay selectable unless the host sets this false (see
    /// hasData in rptFiles_ItemDataBound).
    /// </summary>
    private bool _AllowSelectReturned = true;
    /// <summary>
    /// When false, rptFiles_ItemDataBound shows every count as a plain label and hides every count
    /// link.
    /// </summary>
    private bool _IncludeDupRetLinks = true;
    /// <summary>
    /// Rows bound by ShowItems. AddItem appends to it, and the setter replaces the whole list.
    /// </summary>
    private List<ItemSummary> _ItemList = new List<ItemSummary>();
	/// <summary>
	/// Inverted into the excludeReturnFiles query parameter, so false (the default) leaves return
	/// files out of the listing.
	/// </summary>
	private bool _showReturnFiles;

    public ucBrowseFiles()
    {
        CreateChildControls();
    }

    protected override BrowseEventArgs.BrowseLevel BrowseLevel
    {
        get { return BrowseEventArgs.BrowseLevel.File; }
    }

    /// <summary>
    /// True only when the query string value M is exactly "Home"; the string comparison is
    /// case-sensitive.
    /// </summary>
    public bool IsHomePage
    {
        get { return Request.QueryString["M"] == "Home"; }
    }

    /// <summary>
    /// Fed to the data source as inReturnsMode in odsFiles_Selecting.
    /// </summary>
    public bool IsInclearingReturnFileMode
    {
        get { return Request.QueryString["M"] == "InReturns"; }
    }

    /// <summary>
    /// Used only by ShowItems for the date heading; null produces "No Date Specified."
    /// </summary>
    public DateTime? ShowDate { get; set; }

    public bool AllowSelectReturned
    {
        get { return _AllowSelectReturned; }
        set { _AllowSelectReturned = value; }
    }

    public bool IncludeDupRetLinks
    {
        get { return _IncludeDupRetLinks; }
        set { _IncludeDupRetLinks = value; }
    }

    public List<ItemSummary> ItemList
    {
        get { return _ItemList; }
        set { _ItemList = value; }
    }

    public bool ShowReturnFiles
    {
        get
        {
            return _showReturnFiles;
        }
        set
        {
            _showReturnFiles = value;
        }
    }

    /// <summary>
    /// Direct cast, so a master page of any other type throws InvalidCastException.
    /// </summary>
    protected X9MasterPage X9MasterPage
    {
        get
        {
            return (X9MasterPage)Page.Master;
        }
    }

    /// <summary>
    /// The recalculation runs only on the first request, not on postbacks caused by row commands.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.None, false, false);
        }
    }

    /// <summary>
    /// Each count has a link button and a label paired by name (for example hylFileReturned and
    /// lblFileReturned), and exactly one of the pair is made visible. A null count compares false
    /// against &gt; 0 and becomes 0 through ??, so it shows the label. For example,
    /// NumItemsReturned = 3 with IncludeDupRetLinks true shows the link, while 0 or null shows the
    /// label.
    /// </summary>
    protected void rptFiles_ItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        // Header, footer and separator items carry no DataItem, so only data rows are processed.
        if (e.Item.DataItem == null)
            return;

        ItemSummary itemSum;
        bool hasData;
        bool exported;

        itemSum = (ItemSummary)e.Item.DataItem;

        // The deletion check comes first, so a file that is both flagged and still loading gets
        // only the "Deleting:" prefix and keeps its counts.
        if (itemSum.FlagForDeletion == true)
        {
            itemSum.FileName = "Deleting: " + itemSum.FileName;
        }
        else if (itemSum.FileLoadIsComplete == false || itemSum.NumItems == null)
        {
            // The bound ItemSummary object is changed in place. Partial counts from an unfinished
            // load are zeroed, so the link checks below treat every count as empty.
            itemSum.FileName = "Loading: " + itemSum.FileName;
            itemSum.NumItems = 0;
            itemSum.NumCashLetters = 0;
            itemSum.TotalDuplicateItemAmount = 0;
            itemSum.TotalItemAmount = 0;
            itemSum.TotalReturnedItemAmount = 0;
            itemSum.TotalReturnedWithMarkedItemAmount = 0;
            itemSum.NumDuplicateItemsDetected = 0;
            itemSum.NumDuplicateItemsMarkedForReturn = 0;
            itemSum.NumDuplicateItemsReturned = 0;
            itemSum.NumItemsReturned = 0;
            itemSum.NumItemsMarkedForReturn = 0;

			itemSum.NumDuplicateItemsDeposited = 0;
			itemSum.TotalDepositedItemAmount = 0;
			itemSum.TotalMarkedForDepositItemAmount = 0;
			itemSum.NumItemsDeposited = 0;
			itemSum.NumItemsMarkedForDeposit = 0;
        }

        exported = (bool)itemSum.FileExported;
        // A row is selectable only if loading finished, it is not flagged for deletion, and either
        // returned selection is allowed or the file is not exported. For example, an exported file
        // with AllowSelectReturned false shows its name as a label.
        hasData = (itemSum.FileLoadIsComplete && itemSum.FlagForDeletion == false && (AllowSelectReturned == true || exported == false));

        ((LinkButton)e.Item.FindControl("hylFile")).Visible = hasData;
        ((Label)e.Item.FindControl("lblFile")).Visible = !hasData;

        // Non-selectable rows show dashes. The "-" in lblNumItems later makes the Select command's
        // int.Parse fail and fall back to 0.
        if (hasData == false)
        {
            ((Label)e.Item.FindControl("lblFile")).Text = itemSum.FileName;
            ((Label)e.Item.FindControl("lblNumItems")).Text = "-";
            ((Label)e.Item.FindControl("lblAmount")).Text = "-";
            ((Label)e.Item.FindControl("lblTotalReturnedItemAmount")).Text = "-";
        }
        else
        {
            ((LinkButton)e.Item.FindControl("hylFile")).Text = itemSum.FileName;
        }


        ((LinkButton)e.Item.FindControl("hylNumItems")).Visible = (itemSum.NumItems > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblNumItems")).Visible = ((itemSum.NumItems ?? 0) == 0 || IncludeDupRetLinks == false);

        ((LinkButton)e.Item.FindControl("hylFileDuplicates")).Visible = (itemSum.NumDuplicateItemsDetected > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblFileDuplicates")).Visible = ((itemSum.NumDuplicateItemsDetected ?? 0) == 0 || IncludeDupRetLinks == false);

        ((LinkButton)e.Item.FindControl("hylFileDupsReturned")).Visible = (itemSum.NumDuplicateItemsReturned > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblFileDupsReturned")).Visible = ((itemSum.NumDuplicateItemsReturned ?? 0) == 0 || IncludeDupRetLinks == false);

        ((LinkButton)e.Item.FindControl("hylFileWaitingReview")).Visible = (itemSum.NumItemsWaitingReview > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblFileWaitingReview")).Visible = ((itemSum.NumItemsWaitingReview ?? 0) == 0 || IncludeDupRetLinks == false);

        ((LinkButton)e.Item.FindControl("hylFileMarkedReturn")).Visible = (itemSum.NumItemsMarkedForReturn > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblFileMarkedReturn")).Visible = ((itemSum.NumItemsMarkedForReturn ?? 0) == 0 || IncludeDupRetLinks == false);

        ((LinkButton)e.Item.FindControl("hylFileReturned")).Visible = (itemSum.NumItemsReturned > 0 && IncludeDupRetLinks == true);
        ((Label)e.Item.FindControl("lblFileReturned")).Visible = ((itemSum.NumItemsReturned ?? 0) == 0 || IncludeDupRetLinks == false);

		((LinkButton)e.Item.FindControl("hylFileDupsDeposited")).Visible = (itemSum.NumDuplicateItemsDeposited > 0 && IncludeDupRetLinks == true);
		((Label)e.Item.FindControl("lblFileDupsDeposited")).Visible = ((itemSum.NumDuplicateItemsDeposited ?? 0) == 0 || IncludeDupRetLinks == false);

		((LinkButton)e.Item.FindControl("hylFileMarkedDeposit")).Visible = (itemSum.NumItemsMarkedForDeposit > 0 && IncludeDupRetLinks == true);
		((Label)e.Item.FindControl("lblFileMarkedDeposit")).Visible = ((itemSum.NumItemsMarkedForDeposit ?? 0) == 0 || IncludeDupRetLinks == false);

		((LinkButton)e.Item.FindControl("hylFileDeposited")).Visible = (itemSum.NumItemsDeposited > 0 && IncludeDupRetLinks == true);
		((Label)e.Item.FindControl("lblFileDeposited")).Visible = ((itemSum.NumItemsDeposited ?? 0) == 0 || IncludeDupRetLinks == false);

        // When either setting applies, any remove-file user sees the link. Otherwise the link also
        // requires a selectable row with no marked or returned items. For example, 2 marked plus 0
        // returned hides it.
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards == true || Globals.RemoveFileLimitToNonProcessed == false)
        {
            ((LinkButton)e.Item.FindControl("hylFileRemove")).Visible = Globals.IsRemoveFileUser(); 
        }
        else
        {
            ((LinkButton)e.Item.FindControl("hylFileRemove")).Visible = ((itemSum.NumItemsMarkedForReturn.GetValueOrDefault() + itemSum.NumItemsReturned.GetValueOrDefault()) == 0
                && hasData == true && Globals.IsRemoveFileUser());
        }
    }

    /// <summary>
    /// Navigation cases parse CommandArgument as an int file ID and pass the text of
    /// e.Item.Controls[1] as the file name. This relies on the row template's second control being
    /// the file LinkButton. Queue cases convert the same argument to Int64 and run no navigation.
    /// </summary>
    protected void rptFiles_ItemCommand(object source, RepeaterCommandEventArgs e)
    {
        // Stays 0 for RemoveFile and PrintFile, which read no count.
        int recordCount = 0;

        switch(e.CommandName)
        {
            case "Select":
                // The count is read back from the row's label text, so a "-" or any other
                // non-numeric text becomes 0.
                try
                {
                    recordCount = int.Parse(((Label)e.Item.FindControl("lblNumItems")).Text);
                }
                catch
                {
                    recordCount = 0;
                }
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFile, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                break;

            case "ShowDuplicates":
                // Unlike Select, there is no fallback here, so the link text must parse as an
                // integer. The same holds for the other Show cases.
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileDuplicates")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileDuplicates, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowDupsReturned":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileDupsReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileDupsReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

			case "ShowDupsDeposited":
				recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileDupsDeposited")).Text);
				NotifyParent(BrowseEventArgs.BrowseAction.SelectFileDupsDeposited, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
				return;

            case "ShowItems":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylNumItems")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileItems, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowItemsByLevel":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylNumItems")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileItemsByGroupLevel, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowWaitingReview":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileWaitingReview")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileWaitingReview, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowMarkedReturn":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileMarkedReturn")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileMarkedReturn, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowMarkedDeposit":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileMarkedDeposit")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileMarkedDeposit, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

            case "ShowReturned":
                recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.SelectFileReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                return;

			case "ShowDeposited":
				recordCount = int.Parse(((LinkButton)e.Item.FindControl("hylFileDeposited")).Text);
				NotifyParent(BrowseEventArgs.BrowseAction.SelectFileDeposited, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
				return;

            case "RemoveFile":
                // The remove-file permission is checked again on postback, not only through the
                // link's visibility. PrintFile uses the same check.
                if (Globals.IsRemoveFileUser())
                    NotifyParent(BrowseEventArgs.BrowseAction.RemoveFile, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                break;

            case "PrintFile":
                if (Globals.IsRemoveFileUser())
                    NotifyParent(BrowseEventArgs.BrowseAction.PrintFile, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, recordCount, e.Item.ItemIndex);
                break;

            case "PrepareAll":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    X9Queue queue = new X9Queue();

                    // Only queues the work for every letter of the file, and the message confirms
                    // the queueing, not completion.
                    queue.QueuePrepareLetters(0, true, ELettersToProcess.All, fileID);

                    X9MasterPage.PostMessage("Queued prepare all letters for file");
                }
                break;

            case "RetryMemberAdjustments":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);
                    // Each Retry case and Rematch only queues work for the file and posts a
                    // confirmation.
                    X9Queue.QueueRetryMemberAdjustFailures(fileID);
                    X9MasterPage.PostMessage("Retry member adjust failures queued.");
                }
                break;

            case "RetryPostingNotes":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);
                    X9Queue.QueueRetryPostingNoteFailures(fileID);
                    X9MasterPage.PostMessage("Retry posting note failures queued.");
                }
                break;

            case "RetryHolds":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);
                    X9Queue.QueueRetryHoldFailures(fileID);
                    X9MasterPage.PostMessage("Retry hold failures queued.");
                }
                break;

            case "Rematch":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);
                    X9Queue.QueueRematchUnmatchedItems(fileID);
                    X9MasterPage.PostMessage("Rematch items queued.");
                }
                break;

            case "ExportICL":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    X9Queue queue = new X9Queue(Globals.ConnectionString);

                    // The task carries only the file ID; the posted text comes from
                    // Globals.ExportForwardICLText.
                    ExportICLTask task = new ExportICLTask();

                    task.FileID = fileID;

                    queue.QueueGenerateICLFile(task);

                    this.X9MasterPage.PostMessage(string.Format("Started {0} process.", Globals.ExportForwardICLText(true, false)));
                }
                break;

            case "ExportReturnICL":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    X9Queue queue = new X9Queue(Globals.ConnectionString);

                    // Builds an ExportICLTask with just the file ID, as in the ExportICL case, and
                    // differs only in its message.
                    ExportICLTask task = new ExportICLTask();

                    task.FileID = fileID;

                    queue.QueueGenerateICLFile(task);

                    this.X9MasterPage.PostMessage("Started Export Return ICL process.");
                }
                break;

            case "RecalcSummary":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    // Called directly rather than queued, before the message is posted.
                    X9Calc.RecalcFile(fileID);

                    this.X9MasterPage.PostMessage("Recalculating file summaries");
                }
                break;

            case "ArchiveICLImages":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    X9Queue queue = new X9Queue(Globals.ConnectionString);

                    queue.QueueArchiveImages(fileID, null, null, null);

                    this.X9MasterPage.PostMessage("Archiving Images for File");
                }
                break;

            case "ReviewStuckItems":
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    // Moves the file's items from Presented to WaitingReview under the
                    // GeneralReview rule. The category stays the same because both category
                    // arguments are the default. No message is posted.
                    X9MaintainClient.MoveItemsInFile(
                        fileID,
                        X9Settings.DefaultItemCategoryID,
                        X9Settings.DefaultItemCategoryID,
                        EItemStatus.Presented,
                        EItemStatus.WaitingReview,
                        ERoutingRule.GeneralReview);
                }
                break;

            case "ReReceiveItems":
                // Declared outside the try so the catch can log to it. Errors are only logged and
                // no message is posted to the page.
                DBLogger logger = new DBLogger("ReReceive");
                try
                {
                    Int64 fileID = Convert.ToInt64(e.CommandArgument);

                    X9Query query = new X9Query(X9Settings.ConnectionString);

                    var list = query.GetItemsForReVerify(fileID);

                    logger.LogInformationMessage(string.Format("Re-receving {0} items", list.Count));

                    // Sends one load task per item. If a send throws partway, tasks already sent
                    // stay queued and the rest are skipped. A missing capture user is sent as -1.
                    foreach (ItemRoutingInfo item in list)
                    {
                        ItemLoadTask task = new ItemLoadTask
                        {
                            ItemID = item.ItemIdentifier.ForwardItemIDAsNeg1,
                            FileID = fileID,
                            SequenceNum = item.SequenceNum,
                            UserID = item.PaperCaptureUserID ?? -1
                        };

                        X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.XmlTask);
                        logger.Subject = "Retry " + item.SequenceNum;
                        logger.LogItemInformationMessage(item.ItemIdentifier, EAuditType.FileLoad, null, "Retrying item " + item.SequenceNum);
                    }
                }
                catch (Exception ex)
                {
                    logger.LogErrorMessage(ex, "Error re-receiving items");
                }
                break;

            default:
                break;
        }
    }

    /// <summary>
    /// Appends to the list that ShowItems binds; nothing is displayed until ShowItems runs.
    /// </summary>
    public void AddItem(ItemSummary Item)
    {
        _ItemList.Add(Item);
    }

    /// <summary>
    /// Parameters shadow the fields, so this. is needed to store them before binding reads them in
    /// odsFiles_Selecting.
    /// </summary>
    public void DisplayFiles(DateTime StartDate, DateTime EndDate)
    {
        this.StartDate = StartDate;
        this.EndDate = EndDate;

        rptFiles.DataSource = odsFiles;

        try
        {
            // A failed bind is logged rather than thrown. The repeater then usually has no items,
            // so the "none found" label appears.
            rptFiles.DataBind();
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger("Browse Files");

            logger.LogErrorMessage(ex, "Error displaying files.");
        }

        lblNoneFound.Visible = (rptFiles.Items.Count == 0);
    }

    /// <summary>
    /// Binds ItemList instead of the data source and then fills the header's date text.
    /// </summary>
    public void ShowItems()
    {
        rptFiles.DataSource = ItemList;
        rptFiles.DataBind();

        // Find the control manually
        Label lblDate = (Label)rptFiles.Controls[0].Controls[0].FindControl("lblDate");
        // Looks up lblDate in the first child of the repeater's first control, assuming that
        // control is the header item.
        string sDatePrefix = "";

        // Compared against DateTime.Today, which has no time part. A ShowDate with a time of day
        // matches none of these and gets no prefix. For example, today at midnight gives "Files
        // Loaded:  Today, " followed by the short date.
        if (ShowDate.HasValue && ShowDate == DateTime.Today)
        {
            sDatePrefix = "Today, ";
        }
        else if (ShowDate.HasValue && ShowDate == DateTime.Today.AddDays(-1))
        {
            sDatePrefix = "Yesterday, ";
        }
        else if (ShowDate.HasValue && ShowDate == DateTime.Today.AddDays(-2))
        {
            sDatePrefix = "Two Days Ago, ";
        }
        if (ShowDate.HasValue)
        {
            lblDate.Text = "Files Loaded:  " + sDatePrefix + ShowDate.Value.ToShortDateString();
        }
        else
        {
            lblDate.Text = "No Date Specified.";
        }
    }

    /// <summary>
    /// The parameter names must match the data source's select method parameters. All rows are
    /// requested, newest first, because ascending is false.
    /// </summary>
    protected void odsFiles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        QueryOptions qOpt = new QueryOptions();

        qOpt.QueryRows = EQueryRows.All;
        e.InputParameters["o"] = qOpt;

        e.InputParameters["StartDate"] = this.StartDate;
        e.InputParameters["EndDate"] = this.EndDate;
        e.InputParameters["excludeReturnFiles"] = !_showReturnFiles;
        e.InputParameters["ascending"] = false;
        e.InputParameters["inReturnsMode"] = this.IsInclearingReturnFileMode;
    }

    /// <summary>
    /// Finds the category by ID in TotalItemCategories and takes SubCount[statusIndex] as the
    /// count; a missing category gives 0. With no link name, only the label text is set, to "-" or
    /// the number. Otherwise the link gets the number and is shown only for counts above 0. Any
    /// exception, such as an out-of-range statusIndex, is logged with the link name.
    /// </summary>
    private void UpdateCount(RepeaterItemEventArgs e, ItemSummary itemSum, List<ItemSummary> bundleList, int categoryID, int statusIndex, string hyl, string lbl)
    {
        bool hasData = false;

        try
        {
            int total = 0;

            var categorySum = itemSum.TotalItemCategories.Find(cat => cat.ItemCategoryID == categoryID);

            if(categorySum != null)            
            {
                total = categorySum.SubCount[statusIndex];
                hasData = total > 0;
            }

            if (hyl == null)
            {
                Label label = (Label)e.Item.FindControl(lbl);
                if (label != null)
                {
                    if (total == 0)
                        label.Text = "-";
                    else
                        label.Text = total.ToString();
                }
            }
            else
            {
                LinkButton hyperLink = (LinkButton)e.Item.FindControl(hyl);
                Label label = (Label)e.Item.FindControl(lbl);
                if (hyperLink != null && label != null)
                {
                    hyperLink.Text = total.ToString();
                    hyperLink.Visible = hasData;
                    label.Visible = !hasData;
                }
            }
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing count for " + hyl);
        }
    }

    /// <summary>
    /// A null or zero NumItems shows "-" instead of a number; errors are logged, not thrown.
    /// </summary>
    private void UpdateTotalCount(RepeaterItemEventArgs e, ItemSummary itemSum, List<ItemSummary> bundleList, Label label)
    {
        int total = 0;

        try
        {
            total = 0;
            total = itemSum.NumItems.GetValueOrDefault(0);
            if (total > 0)
                label.Text = total.ToString();
            else
                label.Text = "-";
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing total count ");
        }
    }

    /// <summary>
    /// Same link/label toggle as in rptFiles_ItemDataBound, but without the IncludeDupRetLinks
    /// check. The link text is set even when it is 0 and hidden.
    /// </summary>
    private void UpdateWaitingCount(RepeaterItemEventArgs e, ItemSummary itemSum, List<ItemSummary> bundleList, string hyl, string lbl)
    {
        bool hasData = false;
        try
        {
            int total = 0;

            total = 0;
            total = itemSum.NumItemsWaitingReview.GetValueOrDefault(0);
            hasData = (total > 0);

            ((LinkButton)e.Item.FindControl(hyl)).Text = total.ToString();
            ((LinkButton)e.Item.FindControl(hyl)).Visible = hasData;
            ((Label)e.Item.FindControl(lbl)).Visible = !hasData;
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing total count ");
        }
    }

    /// <summary>
    /// Formats with {0:C} in the current culture, so a null total shows as currency zero rather
    /// than "-".
    /// </summary>
    private void UpdateTotalAmount(RepeaterItemEventArgs e, ItemSummary itemSum, List<ItemSummary> bundleList, Label label)
    {
        decimal total = 0;

        try
        {
            total = 0;
            total = itemSum.TotalItemAmount.GetValueOrDefault(0);
            label.Text = string.Format("{0:C}", total);
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing total amount");
        }
    }
}
