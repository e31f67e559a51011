/*
 * Shows check-image files in two modes picked by the M query value: a home view and a
 * date-filtered browse view. The home view holds one file list per recorded day from the last 60
 * days; the browse view holds a single list limited by a received-date range. Child controls raise
 * browse events into BrowseActionHandler, which updates the ViewState breadcrumb and calls
 * ShowData. ShowData switches mviewRecordTypes to the requested level (files, cash letters,
 * bundles, items, duplicates or item detail) and fills that level's control. Page_Init must
 * rebuild the dynamically loaded file lists before Page_Load wires the static child controls'
 * handlers.
 */
using MelsaRia.Common;
using MelsaRia.ExceptionHandling;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using GaltaVia;
using UserControls;

public partial class X9BrowseDocument : AuthorizedPageBase
{
    /// <summary>
    /// Cached typed master page, set in Page_Load. PostMessage fills it on demand when it is still
    /// null.
    /// </summary>
    private X9MasterPage myMP;

    /// <summary>
    /// Breadcrumb state kept across postbacks. When ViewState holds none, the getter returns a
    /// fresh object that is not stored, so edits last only if the object is assigned back, as
    /// BrowseActionHandler does at its end.
    /// </summary>
    private BreadCrumb Crumb
    {
        get
        {
            return ViewState["BreadCrumb"] == null
                       ? new BreadCrumb()
                       : (BreadCrumb)ViewState["BreadCrumb"];
        }
        set
        {
            ViewState["BreadCrumb"] = value;
        }
    }

    // caches all the keys we've drilled down, taken list at by keys to provide backward naviagtion. 
    private long[] ActiveID
    {
        get
        {
            return ViewState["ActiveID"] == null ? new long[6] : (long[])ViewState["ActiveID"];
        }
        set
        {
            ViewState["ActiveID"] = value;
        }
    }

    // returns the id of the most recently visited item
    private int ReturnedItemID
    {
        get
        {
            return ViewState["ReturnedItemID"] == null ? 0 : (int)ViewState["ReturnedItemID"];
        }
        set
        {
            ViewState["ReturnedItemID"] = value;
        }
    }

    private string WorkingDirectoryName
    {
        get
        {
            return ViewState["WorkingDirectoryName"] == null ? "" : (string)ViewState["WorkingDirectoryName"];
        }
        set
        {
            ViewState["WorkingDirectoryName"] = value;
        }
    }

    // returns the name of the file we are currently edit exported in item mode.
    private string WorkingFileName
    {
        get
        {
            return ViewState["WorkingFileName"] == null ? "" : (string)ViewState["WorkingFileName"];
        }
        set
        {
            ViewState["WorkingFileName"] = value;
        }
    }

    // date range of files to display
    private DateTime DateRangeFrom { get { return ViewState["DateRangeFrom"] == null ? DateTime.Today.AddDays(-1) : (DateTime) ViewState["DateRangeFrom"]; } set { ViewState["DateRangeFrom"] = value; } }
    private DateTime DateRangeTo { get { return ViewState["DateRangeTo"] == null ? DateTime.Today : (DateTime) ViewState["DateRangeTo"]; } set { ViewState["DateRangeTo"] = value; } }

    /// <summary>
    /// True only when the query string has M set to exactly "Home". The test is case-sensitive, so
    /// "home" selects the browse mode.
    /// </summary>
    private bool IsHomePage
    {
        get { return Request.QueryString["M"] == "Home"; }
    }


   

    /// <summary>
    /// Hides Page.Master with a typed cast, so a master page of any other type throws
    /// InvalidCastException here.
    /// </summary>
    public X9MasterPage Master => (X9MasterPage)base.Master;

    /// <summary>
    /// Dynamically loaded file lists must be added again on every request, before view state and
    /// postback events are processed, or their events will not reach BrowseActionHandler.
    /// </summary>
    protected void Page_Init(object sender, EventArgs e)
    {
        if (IsHomePage)
        {
            if (X9Settings.ReturnDepositMode)
            {
                try { Response.Redirect("~/AMP/X9ReturnDeposits.aspx"); }
                catch (System.Threading.ThreadAbortException) { }// THIS IS OK. IT SHOULD HAPPEN HERE.
                return;
            }
            // Holds the ID of the control that raised the postback. It is empty on a first request
            // or on a postback without an event target.
            var triggerSender = Request[postEventSourceID];

            // The per-day lists are rebuilt only on a first request or when the postback came from
            // a control whose ID contains "hylFile". Other postbacks leave the home panel without
            // them.
            if (string.IsNullOrEmpty(triggerSender) || triggerSender.IndexOf("hylFile") >= 0)
                SetupAsHomePage();
        }
        else
            SetupAsBrowsePage();
    }


    /// <summary>
    /// Positions of the views inside mviewRecordTypes, used as ActiveViewIndex values.
    /// mviewRecordTypes_ActiveViewChanged uses the same numbers as literals 1 to 5.
    /// </summary>
    private static class ViewIndex
    {
        public const int Files = 0;
        public const int CashLetters = 1;
        public const int Bundles = 2;
        public const int Items = 3;
        public const int Duplicates = 4;
        public const int ItemDetails = 5;
    }



    protected void Page_Load(object sender, EventArgs e)
    {

        // Any failure while loading is rethrown, wrapped with a message naming this page.
        try
        {
            myMP = Master;
            if (myMP != null)
            {
                if (IsHomePage)
                {
                    myMP.PageTitle = "Home Page";
                    myMP.PageName = "AX9HomePage";
                }
                else
                {
                    myMP.PageTitle = "Browse ICL Files";
                    myMP.PageName = "AX9BrowseICLFiles";
                }
            }
            // Only the first request resets the date range to one week and shows the files level.
            // Postbacks keep whatever view the MultiView restored.
            if (!Page.IsPostBack)
            {
                ucFileReceivedDateRange.Reset(ucDateRangeFilter.DateRange.Week);
                ShowData(ViewIndex.Files, 0, -1);
            }

            // Event subscriptions are not kept between requests, so every load must attach them
            // again, postbacks included.
            ucFileReceivedDateRange.NotifyParentHandler += new EventHandler(CalendarNotification);
            ucBrowseCashLetters1.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
            ucBrowseBundles1.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
            ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(BrowseActionHandler);
            ucBrowseDups1.NotifyParentHandler += new ucBrowseDups.BrowseEventHandler(BrowseActionHandler);

            ucBreadCrumb1.NotifyParentHandler += new UserControls_ucBreadCrumb.BrowseEventHandler(BrowseActionHandler);

            ucItemDetail1.ControlErrorHandler += ControlErrorHandler;
            ucBrowseItems1.ControlErrorHandler += ControlErrorHandler;
            ucBrowseDups1.ControlErrorHandler += ControlErrorHandler;
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for browse document", ex);
        }
    }

    

    private void SetupAsBrowsePage()
    {
        lblFileReceivedDateRange.Visible = true;
        ucFileReceivedDateRange.Visible = true;
        // The fixed ID lets FillBrowsePage find this control with FindControl. It also keeps the
        // same control identity on every postback, so its events route correctly.
        var ucBrowseFiles = (ucBrowseFiles) LoadControl("~/UserControls/ucBrowseFiles.ascx");
        ucBrowseFiles.ID = "ucBrowseFiles1";
        ucBrowseFiles.ShowReturnFiles = true;
        pnlBrowseFiles.Controls.Add(ucBrowseFiles);
        ucBrowseFiles.NotifyParentHandler += BrowseActionHandler;

        ucBrowseItems1.ShowReturnFiles = true;
    }

    private void FillBrowsePage()
    {
        // Both ends of the range are read with .Value, so the date range control must hold a from
        // and a to value when the files view is filled.
        var from = ucFileReceivedDateRange.FromDateTime.Value;
        var to = ucFileReceivedDateRange.ToDateTime.Value;
        var ucBrowseFiles = pnlBrowseFiles.FindControl("ucBrowseFiles1") as ucBrowseFiles;
        if (ucBrowseFiles != null)
        {
            ucBrowseFiles.ShowReturnFiles = true;
            ucBrowseFiles.DisplayFiles(from, to);
        }
        else
        {
            // The label appears only when the browse list control is not in the panel, for example
            // when Page_Init did not add it.
            lblNoFilesFound.Visible = true;
        }

    }

    private void SetupAsHomePage()
    {
        lblFileReceivedDateRange.Visible = false;
        ucFileReceivedDateRange.Visible = false;
        ucBrowseItems1.ShowReturnFiles = false;

        // Summaries run from 60 days before today to the start of tomorrow, so files recorded
        // today are included. LimitRows is set on the query options.
        var query = new X9Wrapper();
        var qo = new QueryOptions() {QueryRows = EQueryRows.LimitRows};
        try
        {
            var itemSummaryList = query.SummaryByFile(qo, DateTime.Today.AddDays(-60), DateTime.Today.AddDays(1), true, false);
            // DateTime.MinValue never equals a real recorded date, so the first summary always
            // creates a control. AddItem therefore never sees a null ucBrowseFiles.
            var lastCreatedDate = DateTime.MinValue;
            ucBrowseFiles ucBrowseFiles = null;
            foreach (var itemSummary in itemSummaryList)
            {
                // A new list starts whenever the date changes from the previous summary, which
                // assumes the summaries arrive grouped by date. For dates 3rd, 3rd, 2nd this
                // builds two controls, and the first holds two entries.
                if (lastCreatedDate != itemSummary.RecordedDateTime.Value.Date)
                {
                    // Create a new usercontrol per day
                    ucBrowseFiles = (ucBrowseFiles) LoadControl("../UserControls/ucBrowseFiles.ascx");
                    ucBrowseFiles.NotifyParentHandler += BrowseActionHandler;
                    ucBrowseFiles.ShowDate = itemSummary.RecordedDateTime.Value.Date;
                    ucBrowseFiles.ShowReturnFiles = false;
                    pnlBrowseFiles.Controls.Add(ucBrowseFiles);
                    lastCreatedDate = itemSummary.RecordedDateTime.Value.Date;
                }

                ucBrowseFiles.AddItem(itemSummary);
            }
        }
        catch (Exception ex)
        {
            // A failure here, including a summary with no recorded time, is logged and shown with
            // the exception text. Lists already built stay in the panel.
            ShowMessage("Error setting up home page.", ex, true);
        }
    }

    private void FillHomePage()
    {
        // The "no files" label shows only when the panel holds no per-day list, for example when
        // nothing was recorded in the 60-day window.
        var foundOne = false;
        foreach (Control control in pnlBrowseFiles.Controls)
        {
            if (control is ucBrowseFiles)
            {
                ((ucBrowseFiles)control).ShowItems();
                foundOne = true;
            }
        }
        lblNoFilesFound.Visible = !foundOne;
    }

    /// <summary>
    /// Error events from the item and duplicate controls are passed straight to the master page's
    /// message area.
    /// </summary>
    private void ControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    protected void BrowseActionHandler(object sender, BrowseEventArgs BEA)
    {
        // browse levels: files(0) > cash letters > bundles > items
        var currentCrumb = Crumb;

        // Status precedence: an override from the event wins, then a status carried by the action,
        // otherwise the previous status is kept.
        if (BEA.OverrideItemStatus.HasValue)
            currentCrumb.ItemStatus = BEA.OverrideItemStatus.Value;
        else
            currentCrumb.ItemStatus = BEA.ItemStatusFromAction.HasValue
                ? BEA.ItemStatusFromAction.Value
                : currentCrumb.ItemStatus;
        // DuplicatesOnly holds only while the action comes from, or leads to, the duplicates view.
        currentCrumb.DuplicatesOnly = BEA.DuplicatesOnlyFromAction
            || BEA.Action == BrowseEventArgs.BrowseAction.ShowDuplicates
            || mviewRecordTypes.ActiveViewIndex == ViewIndex.Duplicates;

        switch (BEA.Action)
        {
            // Only a step back onto the files level is handled here; from any deeper view this
            // action changes nothing.
            case BrowseEventArgs.BrowseAction.GoBack:
                var currentViewIndex = mviewRecordTypes.ActiveViewIndex - 1;
                if (currentViewIndex == ViewIndex.Files) // take us back to default file view view
                {
                    ShowData(ViewIndex.Files, ActiveID[ViewIndex.Files], -1);
                }
                break;
            case BrowseEventArgs.BrowseAction.ShowCashLetters:
                // Choosing a file clears the cash letter, bundle and item names, so the breadcrumb
                // shows no parts from an earlier path. The deeper cases below clear only the
                // levels beneath their own.
                currentCrumb.FileID = BEA.SelectedID;
                currentCrumb.FileName = BEA.SelectedElement;
                currentCrumb.CashLetterName = null;
                currentCrumb.BundleName = null;
                currentCrumb.ItemName = null;
                currentCrumb.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.CashLetters, currentCrumb.FileID, BEA.ElementCount);
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.ShowBundles:
                currentCrumb.CashLetterID = BEA.SelectedID;
                currentCrumb.CashLetterName = BEA.SelectedElement;
                currentCrumb.BundleName = null;
                currentCrumb.ItemName = null;
                currentCrumb.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.Bundles, currentCrumb.CashLetterID, BEA.ElementCount);
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.ShowItems:
                currentCrumb.BundleID = BEA.SelectedID;
                currentCrumb.BundleName = BEA.SelectedElement;
                currentCrumb.ItemName = null;
                currentCrumb.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.Items, currentCrumb.BundleID, BEA.ElementCount);
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.ShowDuplicates:
                // The duplicates view can open from a file, cash letter or bundle. Only the
                // breadcrumb fields for that level and below are replaced, and the level is passed
                // on so the duplicates list is filtered at the same depth.
                switch (BEA.Level)
                {
                    case BrowseEventArgs.BrowseLevel.File:
                        currentCrumb.FileID = BEA.SelectedID;
                        currentCrumb.FileName = BEA.SelectedElement;
                        currentCrumb.CashLetterName = null;
                        currentCrumb.BundleName = null;
                        currentCrumb.ItemName = null;
                        currentCrumb.ItemCount = BEA.ElementCount;
                        break;
                    case BrowseEventArgs.BrowseLevel.CashLetter:
                        currentCrumb.CashLetterID = BEA.SelectedID;
                        currentCrumb.CashLetterName = BEA.SelectedElement;
                        currentCrumb.BundleName = null;
                        currentCrumb.ItemName = null;
                        currentCrumb.ItemCount = BEA.ElementCount;
                        break;
                    case BrowseEventArgs.BrowseLevel.Bundle:
                        currentCrumb.BundleID = BEA.SelectedID;
                        currentCrumb.BundleName = BEA.SelectedElement;
                        currentCrumb.ItemName = null;
                        currentCrumb.ItemCount = BEA.ElementCount;
                        break;
                }
                ShowData(ViewIndex.Duplicates, BEA.SelectedID, BEA.Level, BEA.ElementCount);
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.ShowItem:
                currentCrumb.ItemID = BEA.SelectedID;
                currentCrumb.ReturnItemID = BEA.ReturnItemID;
                currentCrumb.ItemName = BEA.SelectedElement;
                currentCrumb.ItemCount = BEA.ElementCount;
                ShowItemDetail(BEA.ItemIdentifier, currentCrumb.ItemStatus, currentCrumb.DuplicatesOnly);
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.ShowDupsReturned:
            case BrowseEventArgs.BrowseAction.ShowMarkedReturn:
            case BrowseEventArgs.BrowseAction.ShowReturned:
            case BrowseEventArgs.BrowseAction.ShowCustomCategory:
            case BrowseEventArgs.BrowseAction.ShowWaitingReview:
                // The view index is captured before ShowData switches to Items. This is what tells
                // which breadcrumb level the selected ID belongs to. Coming from any other view,
                // no ID field changes and only the count is updated.
                var oldMultiViewIndex = mviewRecordTypes.ActiveViewIndex;
                ShowData(ViewIndex.Items); // show the items view

                // The event itself is handed to the items control, which picks the special listing
                // that matches the action.
                ucBrowseItems1.DisplaySpecial(BEA); //call the matching command for the selected <<view>> on the items list

                //which cut should we set the elements
                if (oldMultiViewIndex == ViewIndex.Files)
                {
                    currentCrumb.FileID = BEA.SelectedID;
                    currentCrumb.FileName = BEA.SelectedElement;
                }
                if (oldMultiViewIndex == ViewIndex.CashLetters)
                {
                    currentCrumb.CashLetterID = BEA.SelectedID;
                    currentCrumb.CashLetterName = BEA.SelectedElement;
                }
                if (oldMultiViewIndex == ViewIndex.Bundles)
                {
                    currentCrumb.BundleID = BEA.SelectedID;
                    currentCrumb.BundleName = BEA.SelectedElement;
                }
                currentCrumb.ItemCount = BEA.ElementCount;
                ucBreadCrumb1.Setup(currentCrumb);
                break;
            case BrowseEventArgs.BrowseAction.RemoveFile:
                RemoveFile(BEA.SelectedID);
                break;
            case BrowseEventArgs.BrowseAction.PrintFile:
                // The print action queues a reprint of the file's notification letters rather than
                // printing them here.
                RePrintLettersByFile(BEA.SelectedID);
                break;

        }
        Crumb = currentCrumb;
    }

    private void CalendarNotification(object sender, EventArgs e)
    {
        // A non-empty ErrorMessage means the chosen range was rejected. The message is posted and
        // the current list is left as it was, otherwise the files level is reloaded for the new
        // range.
        if (ucFileReceivedDateRange.ErrorMessage.Length > 0)
        {
            Master.PostMessage(ucFileReceivedDateRange.ErrorMessage);
        }
        else
        {
            ShowData(ViewIndex.Files, 0, -1);
        }
    }
    
    protected void btnBackToFiles_Click(object sender, EventArgs e)
    {
        ShowData(ViewIndex.Files, 0,-1);
    }

    protected void PostMessage(string Msg)
    {
        
        // This can run before Page_Load has set myMP, for example from an error while Page_Init
        // builds the home page, so the master is fetched on demand.
        if (myMP == null)
        {
            myMP = Master;
        }
        if (myMP != null)
        {
            myMP.PostMessage(Msg);
        }
    }

    /// <summary>
    /// Writes the message to the database log under the current user, then posts it on screen. Pass
    /// exceptionOnScreen only together with an exception, because its message is appended, e.g.
    /// "Error removing file." followed by a space and the exception text.
    /// </summary>
    private void ShowMessage(string messageIn, Exception exIn = null, bool exceptionOnScreen = false)
    {
        var dbLogger = new DBLogger("Screen Message/Browse") {UserID = Globals.CurrentUser.UserID};
        var messagePost = messageIn;
        try
        {
            dbLogger.AuditType = EAuditType.DisplayMessage;
            if (exceptionOnScreen)
                messagePost = messageIn + " " + exIn.Message;
            // Messages with an exception are logged as errors; plain messages are logged as
            // information with the display-message audit type.
            if (exIn != null)
                dbLogger.LogErrorMessage(exIn, messagePost);
            else
                dbLogger.LogInformationMessage(EAuditType.DisplayMessage, messagePost);
            PostMessage(messagePost);
        }
        catch (Exception ex)
        {
            // If logging or posting fails, that failure is logged together with the message text,
            // and nothing is shown.
            dbLogger.LogErrorMessage(ex, messagePost);
        }
    }


    private bool RemoveFile(long ID)
    {
        try
        {
            var conInfo = new ConnectionInfo(Globals.ConnectionString);
            // The global background-delete setting is copied into X9Settings before the delete.
            // The message below is chosen from that same setting.
            X9Settings.BackgroundDelete = Globals.BackgroundDelete;
            X9Maintain.DeleteFile(conInfo, ID, false);
            if (X9Settings.BackgroundDelete)
                ShowMessage("File is deleting in the background.");
            else
                ShowMessage("File has been removed.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error removing file.", ex, true);
        }
        // The file list has changed, so on the home page the per-day controls are dropped and
        // rebuilt before the files level is shown again.
        if (IsHomePage)
        {
            ClearHomePage();
            SetupAsHomePage();
        }
        ShowData(ViewIndex.Files, 0, -1);
        // Returns true whether or not the delete succeeded; failures are reported only through
        // ShowMessage.
        return true;
    }

    private bool PrepareLettersByFile(long ID)
    {
        try
        {
            var conInfo = new ConnectionInfo(Globals.ConnectionString);
            var export = new X9Export(Globals.ConnectionString);
            export.QueuePrepareLetters(0, true, ELettersToProcess.LettersForFile, ID);
            ShowMessage("Queued prepare notification letters for the file.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error preparing notification letters.", ex, true);
        }

        return true;
    }

    private bool PrintLettersByFile(long ID)
    {
        try
        {
            var conInfo = new ConnectionInfo(Globals.ConnectionString);
            var export = new X9Export(Globals.ConnectionString);
            export.QueuePrintLetters(0, false, ELettersToProcess.LettersForFile, ID);
            ShowMessage("Queued print notification letters for the file.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error printing notification letters.", ex, true);
        }
        return true;
    }

    private bool RePrintLettersByFile(long ID)
    {
        try
        {
            var conInfo = new ConnectionInfo(Globals.ConnectionString);
            var export = new X9Export(Globals.ConnectionString);
            // Queues the file's letters for printing with the second argument set to true, then
            // reports that the job was queued. Errors are shown with the exception text.
            export.QueuePrintLetters(0, true, ELettersToProcess.LettersForFile, ID);
            ShowMessage("Queued print notification letters for the file.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error printing notification letters.", ex, true);
        }
        return true;
    }

    private void ClearHomePage()
    {
        // Walks backward so removing a child does not shift the positions of children not yet
        // checked. Only the per-day file lists are removed; other controls in the panel stay.
        var count = pnlBrowseFiles.Controls.Count;
        while (count > 0)
        {
            var control = pnlBrowseFiles.Controls[count - 1];
            if (control is ucBrowseFiles)
                pnlBrowseFiles.Controls.Remove(control);
            count -= 1;
        }
    }

    /// <summary>
    /// Used for views that have no level, so BrowseLevel.Next is passed. Callers use -1 as the
    /// count for the files level.
    /// </summary>
    private bool ShowData(int MultiViewIndex, long ID, int ItemCount)
    {
        return ShowData(MultiViewIndex, ID, BrowseEventArgs.BrowseLevel.Next, ItemCount);
    }

    private bool ShowData(int MultiViewIndex, long ID, BrowseEventArgs.BrowseLevel Level, int ItemCount)
    {
        // The view is switched before its control is filled, so the control being filled is the
        // visible one.
        ShowData(MultiViewIndex); // assumes that selecting the view wipes out any pervious result

        ActiveID[MultiViewIndex] = ID;

        // The item detail view has no case here; ShowItemDetail fills it. Unknown indexes only
        // switch the view.
        switch (MultiViewIndex)
        {
            case ViewIndex.Files:
                if (IsHomePage)
                {
                    FillHomePage();
                }
                else
                {
                    FillBrowsePage();
                }
                break;
            case ViewIndex.CashLetters:
                ucBrowseCashLetters1.DisplayCashLetters(ID);
                break;
            case ViewIndex.Bundles:
                ucBrowseBundles1.DisplayBundles(ID);
                break;
            case ViewIndex.Items:
                ucBrowseItems1.DisplayItems(ID, ItemCount);
                break;
            case ViewIndex.Duplicates:
                ucBrowseDups1.DisplayItems(ID, Level, ItemCount);
                break;
        }
        return true;
    }

    private bool ShowData(int MultiViewIndex)
    {
        mviewRecordTypes.Visible = true;
        mviewRecordTypes.ActiveViewIndex = MultiViewIndex;
        return true;
    }

    /// <summary>
    /// Switches to the detail view and sets the action buttons for the current mode. In
    /// return-deposit mode the detail control and every action button are hidden.
    /// </summary>
    private bool ShowItemDetail(ItemIdentifier iid, EItemStatus? status, bool duplicatesOnly)
    {
        ShowData(ViewIndex.ItemDetails);

        if (X9Settings.ReturnDepositMode)
        {
            btnBack.Visible = false;
            btnAccept.Visible = false;
            btnNext.Visible = false;
            btnPrint.Visible = false;
            ucItemDetail1.Visible = false;
        }
        else
        {
            btnBack.Visible = true;
            btnAccept.Visible = true;
            btnNext.Visible = true;
            // Builds the caption from the mode and status. With duplicatesOnly false and no
            // status, or Good, it reads "Save & Next Item". With duplicatesOnly true it reads
            // "Save & Next Duplicate Item". Any other status adds its name after a space, with
            // spaces inserted before capital letters.
            btnNext.Text = string.Format("Save & Next {0}{1}", duplicatesOnly ? "Duplicate Item" : "Item",
                status.HasValue && status.Value != EItemStatus.Good ? " " + status.Value.ToString().InsertSpacesBeforeCaps() : "");
            
            ucItemDetail1.Visible = true;
            ucItemDetail1.DisplayItem(iid, status, duplicatesOnly);
        }

        // This runs after the mode branch, so when returns are disabled Accept is hidden and Back
        // is relabelled in either mode.
        if (!Globals.EnableReturns())
        {
            btnAccept.Visible = false;
            btnBack.Text = "Back to List";
        }
          
        return true;
    }

    #region Page nav button events

    protected void lbnNav_Command(object sender, CommandEventArgs e)
    {
        switch (e.CommandName)
        {
            case "NavToFiles":
                ShowData(ViewIndex.Files, 0, -1);
                break;
            case "NavToCL":
                // Each command reloads a level from the IDs stored in the breadcrumb. The count
                // passed is the last one the breadcrumb recorded.
                ShowData(ViewIndex.CashLetters, Crumb.FileID, Crumb.ItemCount);
                break;
            case "NavToBundles":
                ShowData(ViewIndex.Bundles, Crumb.CashLetterID, Crumb.ItemCount);
                break;
            case "NavToItems":
                ShowData(ViewIndex.Items, Crumb.BundleID, Crumb.ItemCount);
                break;
        }
    }

    protected void btnBackHome_Click(object sender, EventArgs e)
    {
        // Clears the breadcrumb labels on ucBreadCrumb1, then redirects to a fresh request that
        // keeps the M=Home mode when it was set.
        var crum = Crumb;
        crum.FileName = null;
        crum.CashLetterName = null;
        crum.BundleName = null;
        crum.ItemName = null;
        crum.ItemCount = 0;
        ucBreadCrumb1.Setup(crum);
        if (IsHomePage)
            Response.Redirect("~/AMP/X9BrowseDocument.aspx?M=Home");
        else
            Response.Redirect("~/AMP/X9BrowseDocument.aspx");
    }

    protected void btnBack_Click(object sender, EventArgs e)
    {
        NavBackFromDetail();
    }

    protected void btnAccept_Click(object sender, EventArgs e)
    {
        // Changes are saved before leaving the detail view, except in return-deposit mode, where
        // nothing is edited.
        if (!X9Settings.ReturnDepositMode)
            ucItemDetail1.AcceptChanges();
        NavBackFromDetail();
    }
    
    protected void btnNext_Click(object sender, EventArgs e)
    {
        try
        {
            if (!X9Settings.ReturnDepositMode)
            {
                // Saves the current item, then asks the detail control for the next item that
                // matches the breadcrumb's status, file and duplicates filter. Errors are logged
                // and shown without the exception text.
                ucItemDetail1.AcceptChanges();
                ucItemDetail1.NextItem(Crumb.ItemStatus, Crumb.FileID, Crumb.DuplicatesOnly);
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Error moving to next item", ex);
        }
    }

    protected void btnSkip_Click(object sender, EventArgs e)
    {
        try
        {
            // Same as Next but moves on without saving the current item.
            ucItemDetail1.NextItem(Crumb.ItemStatus, Crumb.FileID, Crumb.DuplicatesOnly);
        }
        catch (Exception ex)
        {
            ShowMessage("Error skipping item", ex);
        }
    }

    protected void NavBackFromDetail()
    {
        // The item is released before returning to the list, except in return-deposit mode.
        if (!X9Settings.ReturnDepositMode)
            ucItemDetail1.ReleaseItem();
        // The session value, set outside this page, decides whether to return to the duplicates
        // list or the items list. The chosen list is refreshed because the item may have changed.
        if (Session["DrillFrom"].ToString() == "ViewDups")
        {
            mviewRecordTypes.ActiveViewIndex = ViewIndex.Duplicates;
            ucBrowseDups1.RefreshData();
        }
        else
        {
            mviewRecordTypes.ActiveViewIndex = ViewIndex.Items;
            ucBrowseItems1.RefreshData();
        }
    }

    protected void mviewRecordTypes_ActiveViewChanged(object sender, EventArgs e)
    {
        // The breadcrumb panel is shown on every level except item detail.
        pnlBreadCrumb.Visible = mviewRecordTypes.ActiveViewIndex != ViewIndex.ItemDetails;

        // The files level (0) has no case, so its title stays as Page_Load set it.
        switch (mviewRecordTypes.ActiveViewIndex)
        {
            case 1:
                myMP.PageTitle = "View Cash Letters";
                break;
            case 2:
                myMP.PageTitle = "View Bundles";
                break;
            case 3:
                myMP.PageTitle = "View Items";
                break;
            case 4:
                myMP.PageTitle = "View Duplicates";
                break;
            case 5:
                myMP.PageTitle = "View Item Detail";
                break;
        }
    }

    protected void btnPrint_Click(object sender, EventArgs e)
    {
        // Printing is left to the item detail control for the item it is showing.
        ucItemDetail1.PrintItem();
    }

    #endregion

}
