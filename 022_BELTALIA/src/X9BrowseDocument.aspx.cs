/*
 * Serves a drill-down browser over ICL files: files, then cash letters, bundles and items, then a
 * single item's detail, each level being one view of a MultiView. The query string value M picks
 * the mode. "Home" builds one file list per recent day, "InReturns" only changes titles, and
 * anything else shows one list filtered by a date range. Page_Init adds the dynamic file-list
 * controls on every request, and Page_Load subscribes every child control's browse and error
 * events. BrowseActionHandler then updates the breadcrumb kept in ViewState and calls ShowData,
 * which switches the view and fills the matching control.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.Profile;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using MelsaRia.Internal.Extensions;
using GaltaVia;
using System.Diagnostics.Contracts;
using MelsaRia.Internal;

public partial class X9BrowseDocument : AuthorizedPageBase
{
    /// <summary>
    /// Master page cast, set in Page_Load; PostMessage fetches it again if it is still null.
    /// </summary>
    private X9MasterPage myMP;
    /// <summary>
    /// Navigation trail kept in ViewState. When nothing is stored the getter returns a new
    /// BreadCrumb without saving it, so a trail exists in ViewState only after something is
    /// assigned through the setter.
    /// </summary>
    BreadCrumb Crumb
    {
        get
        {
            if(ViewState["BreadCrumb"] == null)
            {
                return new BreadCrumb();
            }
            return (BreadCrumb)ViewState["BreadCrumb"];
        }
        set
        {
            ViewState["BreadCrumb"] = value;
        }
    }
    /// <summary>
    /// Last ID shown per view, indexed by the ViewIndex constants 0 to 5. With no ViewState entry
    /// the getter returns seven zeros.
    /// </summary>
    private long[] ActiveID
    {
        get
        {
            if (ViewState["ActiveID"] == null)
            {
                return new long[]{ 0, 0, 0, 0, 0, 0, 0 };
            }
            return (long[])ViewState["ActiveID"];
        }
        set
        {
            ViewState["ActiveID"] = value;
        }
    }
    /// <summary>
    /// ViewState-backed, reading 0 until set.
    /// </summary>
    private int ReturnedItemID
    {
        get
        {
            if (ViewState["ReturnedItemID"] == null)
            {
                return 0;
            }
            return (int)ViewState["ReturnedItemID"];
        }
        set
        {
            ViewState["ReturnedItemID"] = value;
        }
    }
    /// <summary>
    /// ViewState-backed, reading an empty string until set.
    /// </summary>
    private string WorkingDirectoryName
    {
        get
        {
            if (ViewState["WorkingDirectoryName"] == null)
            {
                return "";
            }
            return (string)ViewState["WorkingDirectoryName"];
        }
        set
        {
            ViewState["WorkingDirectoryName"] = value;
        }
    }
    /// <summary>
    /// ViewState-backed, reading an empty string until set.
    /// </summary>
    private string WorkingFileName
    {
        get
        {
            if (ViewState["WorkingFileName"] == null)
            {
                return "";
            }
            return (string)ViewState["WorkingFileName"];
        }
        set
        {
            ViewState["WorkingFileName"] = value;
        }
    }
    /// <summary>
    /// Defaults to midnight yesterday. With the default end below, the unset range spans exactly
    /// one day, from yesterday 00:00 to today 00:00.
    /// </summary>
    private DateTime DateRangeFrom
    {
        get
        {
            if (ViewState["DateRangeFrom"] == null)
            {
                return DateTime.Today.AddDays(-1);
            }
            return (DateTime)ViewState["DateRangeFrom"];
        }
        set
        {
            ViewState["DateRangeFrom"] = value;
        }

    }
    /// <summary>
    /// Defaults to midnight today, not to the current time.
    /// </summary>
    private DateTime DateRangeTo
    {
        get
        {
            if (ViewState["DateRangeTo"] == null)
            {
                return DateTime.Today;
            }
            return (DateTime)ViewState["DateRangeTo"];
        }
        set
        {
            ViewState["DateRangeTo"] = value;
        }
    }

    /// <summary>
    /// Exact, case-sensitive match on the M query value; a missing M gives null and so false.
    /// </summary>
    private bool IsHomePage
    {
        get { return Request.QueryString["M"] == "Home"; }

    }

    /// <summary>
    /// Only the page and view titles read this mode.
    /// </summary>
    private bool IsInclearingReturnFileMode
    {
        get { return Request.QueryString["M"] == "InReturns"; }
    }


    /// <summary>
    /// Runs before ViewState is loaded. The dynamic ucBrowseFiles controls must be re-added here on
    /// every request so that their postback events and state bind to them.
    /// </summary>
    protected void Page_Init(object sender, EventArgs e)
    {
        if(IsHomePage)
        {
            // In routing returns mode the home page is not built at all; the request goes to
            // another page instead.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
            {
                //Short of rebuilding this form, I'll just redirect out
                try
                {
                    // Response.Redirect ends the response by throwing ThreadAbortException. The
                    // catch stops it from escaping, and the return skips the home-page setup.
                    Response.Redirect("~/AMP/X9ReturnDeposits.aspx");
                }
                catch(System.Threading.ThreadAbortException)
                { }
                return;
            }

            // Copies these settings from Globals before SetupAsHomePage queries the summaries.
            X9Settings.EnableServiceBroker = Globals.EnableServiceBroker;
            X9Settings.DefaultIclFormat = Globals.DefaultIclFormat;

            // Every request rebuilds the per-day lists, so the dynamic controls and their events exist.
            SetupAsHomePage();
        }
        else
        {
            SetupAsBrowsePage();
        }
    }

    /// <summary>
    /// Sets the master page title and name by mode, fills the Files view on the first request only,
    /// and subscribes child control events on every request.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            myMP = (X9MasterPage)this.Master;
            if (myMP != null)
            {
                if (IsHomePage)
                {
                    // The home page title depends on the system mode; both return-deposit modes
                    // share one title.
                    switch (X9Settings.SystemMode)
                    {
                        case ESystemMode.X9Returns_InForwards_OutReturns:
                            myMP.PageTitle = "X9 Returns - Home ";
                            break;
                        case ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards:
                        case ESystemMode.ReturnDeposits_NonRouting_InReturns_OutForwards:
                            myMP.PageTitle = "Return Deposits - Home ";
                            break;
                        default:
                            myMP.PageTitle = "X9 Image Clearing - Home";
                            break;
                    }
                    myMP.PageName = "AX9HomePage";
                }
                else if (IsInclearingReturnFileMode)
                {
                    myMP.PageTitle = "Inclearing Return ICL Files";
                    myMP.PageName = "AX9BrowseICLFiles";
                }
                else
                {
                    myMP.PageTitle = "Browse ICL Files";
                    myMP.PageName = "AX9BrowseICLFiles";
                }

            }
            // On postbacks the active view comes back from ViewState, so the date range is reset
            // to last month and the Files view filled only on the first request.
            if (!Page.IsPostBack)
            {
                ucFileReceivedDateRange.Reset(ucDateRangeFilter.DateRange.LastMonth);
                ShowData(ViewIndex.Files, 0, -1);
            }

            //wire up the notification from the ucBreadcrumb user control

            ucFileReceivedDateRange.NotifyParentHandler += new EventHandler(CalendarNotification);

            // Event subscriptions are not persisted between requests, so they are attached on each
            // load. The per-day and browse file lists get their handler when they are created in
            // Init.
            ucBrowseCashLetters1.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
            ucBrowseBundles1.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
            ucBrowseItems1.NotifyParentHandler += new ucBrowseItems.BrowseEventHandler(BrowseActionHandler);
            ucBrowseDups1.NotifyParentHandler += new ucBrowseDups.BrowseEventHandler(BrowseActionHandler);
            ucBreadCrumb1.NotifyParentHandler += new UserControls_ucBreadCrumb.BrowseEventHandler(BrowseActionHandler);
            // Errors from the detail and list controls end up as master-page messages through
            // PostMessage.
            ucItemDetail1.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
            ucBusinessQueueItem1.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
            ucBrowseItems1.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
            ucBrowseDups1.ControlErrorHandler += new Globals.ControlErrorEventHandler(ControlErrorHandler);
        }
        catch (Exception ex)
        {
            // Any failure here is rethrown wrapped, with the original exception as its inner
            // exception.
            throw new Exception("Error loading page for browse document", ex);
        }
    }

    /// <summary>
    /// Adds a single file list with the fixed ID "ucBrowseFiles1". FillBrowsePage and
    /// FillBrowseFilesPage find it through that ID, and the stable ID also lets postback events
    /// reach it.
    /// </summary>
    private void SetupAsBrowsePage()
    {
        lblFileReceivedDateRange.Visible = true;
        ucFileReceivedDateRange.Visible = true;

        var ucBrowseFiles = (ucBrowseFiles)LoadControl("~/UserControls/ucBrowseFiles.ascx");        
        ucBrowseFiles.ID = "ucBrowseFiles1";
        ucBrowseFiles.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
        ucBrowseFiles.ShowReturnFiles = true;        
        pnlBrowseFiles.Controls.Add(ucBrowseFiles);

        //This is the file list for one day:
        ucBrowseItems1.ShowReturnFiles = true;  
    }



    /// <summary>
    /// Lists files between the date-range control's From and To values. .Value throws
    /// InvalidOperationException if either value is null.
    /// </summary>
    private void FillBrowsePage()
    {
        DateTime fromDate = ucFileReceivedDateRange.FromDateTime.Value;
        DateTime toDate = ucFileReceivedDateRange.ToDateTime.Value;

        var ucBrowseFiles = pnlBrowseFiles.FindControl("ucBrowseFiles1") as ucBrowseFiles;
        if (ucBrowseFiles != null)
        {
            ucBrowseFiles.ShowReturnFiles = true;
            ucBrowseFiles.DisplayFiles(fromDate, toDate);
        }
        else
        {
            // Reached on the home page, whose per-day controls get no ID, so FindControl for
            // "ucBrowseFiles1" finds nothing.
            lblNoFilesFound.Visible = true;
        }
    }

    /// <summary>
    /// Lists one day's files, bounded by the AtMidnight and AtEndOfDay values of the given day.
    /// </summary>
    private void FillBrowseFilesPage(DateTime day)
    {
        DateTime fromDate = day.AtMidnight();
        DateTime toDate = day.AtEndOfDay();

        var ucBrowseFiles = pnlBrowseFiles.FindControl("ucBrowseFiles1") as ucBrowseFiles;
        if (ucBrowseFiles != null)
        {
            ucBrowseFiles.ShowReturnFiles = true;
            ucBrowseFiles.DisplayFiles(fromDate, toDate);
        }
        else
        {
            lblNoFilesFound.Visible = true;
        }
    }

    /// <summary>
    /// Queries file summaries from 60 days back through tomorrow, newest first, and starts a new
    /// ucBrowseFiles control whenever the recorded date changes. For example, rows dated D, D, D-1
    /// give two controls, the first with two rows and the second with one. Same-date rows must be
    /// adjacent; otherwise one date would get more than one control.
    /// </summary>
    private void SetupAsHomePage()
    {
        lblFileReceivedDateRange.Visible = false;
        ucFileReceivedDateRange.Visible = false;

        //we setup two ucBrowseFiles - set to skip the returns.
        //ucBrowseFiles1 is set to ShowDate = today or the most appropriate customer date
        //for the other controls, we set to not show files where FileType = '105' (return files))
        ucBrowseItems1.ShowReturnFiles = false;           //This is the file list for one day: 

        X9Wrapper wrapper = new X9Wrapper();
        var queryOpts = new QueryOptions();
        queryOpts.QueryRows = EQueryRows.All;

        try
        {
            //get one file for each day
            List<ItemSummary> items;
            // Non-routing return-deposit mode keeps return files and passes inReturnsMode true;
            // every other mode excludes return files.
            if (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards)
            {
                items = wrapper.SummaryByFile(queryOpts, DateTime.Today.AddDays(-60), DateTime.Today.AddDays(1), excludeReturnFiles: false, ascending: false, inReturnsMode: true);
            }
            else
            {
                items = wrapper.SummaryByFile(queryOpts, DateTime.Today.AddDays(-60), DateTime.Today.AddDays(1), excludeReturnFiles: true, ascending: false, inReturnsMode: false);
            }

            //set up a GUI file list for each day
            DateTime? lastDate = new DateTime?(DateTime.MinValue);
            // The first row's date never equals DateTime.MinValue, so a control always exists
            // before the first AddItem. RecordedDateTime.Value throws if a row has no date.
            ucBrowseFiles listControl = null;
            foreach (var row in items)
            {
                if (row.RecordedDateTime.Value.Date != lastDate)
                {                                        
                    // Uses a path relative to the page, unlike the "~/" path in SetupAsBrowsePage.
                    // No ID is set here.
                    listControl = (ucBrowseFiles)LoadControl("../UserControls/ucBrowseFiles.ascx");
                    listControl.NotifyParentHandler += new BrowseEventHandler(BrowseActionHandler);
                    listControl.ShowDate = row.RecordedDateTime.Value.Date;
                    listControl.ShowReturnFiles = false;
                    
                    pnlBrowseFiles.Controls.Add(listControl);

                    lastDate = row.RecordedDateTime.Value.Date;
                }
                listControl.AddItem(row);
            }
        }
        catch (Exception ex)
        {
            // Controls added before the failure stay on the panel; the exception text is shown on
            // screen.
            ShowMessage("Error setting up home page.", ex, true);
        }
    }

    /// <summary>
    /// Calls ShowItems on every per-day list. The flag becomes true as soon as any ucBrowseFiles
    /// control is present, so the no-files label shows only when SetupAsHomePage added none.
    /// </summary>
    private void FillHomePage()
    {

        bool gotNonEmptyPanel = false;

        foreach (var ul in pnlBrowseFiles.Controls)
        {
            if (ul is ucBrowseFiles)
            {
                (ul as ucBrowseFiles).ShowItems();
                gotNonEmptyPanel = true;
            }
        }

        lblNoFilesFound.Visible = !gotNonEmptyPanel;
    }


    /// <summary>
    /// Forwards child control errors to the master page message area.
    /// </summary>
    private void ControlErrorHandler(object sender, ControlErrorEventArgs CEEA)
    {
        PostMessage(CEEA.Message);
    }

    /// <summary>
    /// Central dispatcher for browse events from every list and breadcrumb control. It first
    /// settles item status, category and the duplicates flag. Each drill-down case then stores the
    /// selected ID and name at its level, nulls the names below it, shows the view and redraws the
    /// breadcrumb. The trail is written back to ViewState at the end, whichever action ran.
    /// </summary>
    protected void BrowseActionHandler(object sender, BrowseEventArgs BEA)
    {
        var c = Crumb;  //get a copy for us to update


        //Status
        if(BEA.OverrideItemStatus.HasValue)
        {
            // An explicit override wins; otherwise the action's status is used, and failing that
            // the previously stored status.
            c.ItemStatus = BEA.OverrideItemStatus;
        }
        else
        {
            // this.Crumb reads ViewState again; if no trail has been stored yet, this is a default
            // instance.
            c.ItemStatus = BEA.ItemStatusFromAction == null ? this.Crumb.ItemStatus : BEA.ItemStatusFromAction;
        }

        //Category
        if(BEA.OverrideItemCategoryID.HasValue)
        {
            // Without an override the category carries over from the stored trail.
            c.ItemCategoryID = BEA.OverrideItemCategoryID;
        }
        else
        {
            c.ItemCategoryID = Crumb.ItemCategoryID;
        }

        //Dups
        c.DuplicatesOnly = BEA.DuplicatesOnlyFromAction || (mviewRecordTypes.ActiveViewIndex == ViewIndex.Duplicates && c.DuplicatesOnly);



        // The duplicates flag set just above turns on when the action requests it. Otherwise it
        // survives only while the Duplicates view is still active, so an action raised from the
        // Items view clears it.
        int mv;
        var activeView = mviewRecordTypes.ActiveViewIndex;
        //Handle the commands from the menus
        switch (BEA.Action)
        {
            // Only from the CashLetters view (index 1) does mv become 0 and the Files view return,
            // using ActiveID[0]. From any other view this action does nothing.
            case BrowseEventArgs.BrowseAction.BackToFiles:
                mv = (mviewRecordTypes.ActiveViewIndex) - 1;
                if (mv == 0)
                {
                    ShowData(ViewIndex.Files, ActiveID[0], -1);
                }
                break;

            // Resets the trail to day level with FileID -1. Passing the day makes ShowData fill a
            // single day's list.
            case BrowseEventArgs.BrowseAction.SelectShow:
            case BrowseEventArgs.BrowseAction.ShowFilesForDateRange:
                c.Day = BEA.Day;
                c.FileID = -1;
                c.FileName = null;
                c.CashLetterName = null;
                c.BundleName = null;
                c.ItemName = null;
                c.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.Files, c.FileID, BEA.ElementCount, BEA.Day);
                ucBreadCrumb1.Setup(c);
                break;

            // The IDs below file level are left as they were; only their names are cleared, and
            // those names are what the trail displays.
            case BrowseEventArgs.BrowseAction.SelectFile:
            case BrowseEventArgs.BrowseAction.SetCurrentFileID:
            case BrowseEventArgs.BrowseAction.ShowCashLetters:
                c.Day = BEA.Day;
                c.FileID = BEA.SelectedID;
                c.FileName = BEA.SelectedElement;
                c.CashLetterName = null;
                c.BundleName = null;
                c.ItemName = null;
                c.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.CashLetters, c.FileID, BEA.ElementCount);
                ucBreadCrumb1.Setup(c);
                break;

            // FileID stays as set earlier, so the item detail and Next navigation keep their file
            // context.
            case BrowseEventArgs.BrowseAction.SelectCashLetter:
            case BrowseEventArgs.BrowseAction.ShowBundles:
                c.Day = BEA.Day;
                c.CashLetterID = BEA.SelectedID;
                c.CashLetterName = BEA.SelectedElement;
                c.BundleName = null;
                c.ItemName = null;
                c.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.Bundles, c.CashLetterID, BEA.ElementCount);
                ucBreadCrumb1.Setup(c);
                break;

            // Records the bundle; the Items view then lists that bundle's items with the element
            // count as the expected size.
            case BrowseEventArgs.BrowseAction.SelectBundle:
            case BrowseEventArgs.BrowseAction.ShowItems:
                c.Day = BEA.Day;
                c.BundleID = BEA.SelectedID;
                c.BundleName = BEA.SelectedElement;
                c.ItemName = null;
                c.ItemCount = BEA.ElementCount;
                ShowData(ViewIndex.Items, c.BundleID, BEA.ElementCount);
                ucBreadCrumb1.Setup(c);
                break;

            // The trail is updated at the level the event came from. Levels not listed leave it
            // unchanged. The Level overload of ShowData passes level and day on to the duplicates
            // list.
            case BrowseEventArgs.BrowseAction.SelectFileDuplicates:
            case BrowseEventArgs.BrowseAction.ShowDuplicateChecks:
            case BrowseEventArgs.BrowseAction.ViewDups:
                switch (BEA.Level)
                {
                    case BrowseEventArgs.BrowseLevel.Days:
                        c.Day = BEA.Day;
                        c.FileID = -1;
                        c.FileName = null;
                        c.CashLetterName = null;
                        c.BundleName = null;
                        c.ItemName = null;
                        c.ItemCount = BEA.ElementCount;
                        break;
                    case BrowseEventArgs.BrowseLevel.Files:
                        c.FileID = BEA.SelectedID;
                        c.FileName = BEA.SelectedElement;
                        c.CashLetterName = null;
                        c.BundleName = null;
                        c.ItemName = null;
                        c.ItemCount = BEA.ElementCount;
                        c.Day = BEA.Day;
                        break;
                    case BrowseEventArgs.BrowseLevel.CashLetter:
                        c.CashLetterID = BEA.SelectedID;
                        c.CashLetterName = BEA.SelectedElement;
                        c.BundleName = null;
                        c.ItemName = null;
                        c.ItemCount = BEA.ElementCount;
                        break;
                    case BrowseEventArgs.BrowseLevel.Bundle:
                        c.BundleID = BEA.SelectedID;
                        c.BundleName = BEA.SelectedElement;
                        c.ItemName = null;
                        c.ItemCount = BEA.ElementCount;
                        break;
                }
                ShowData(ViewIndex.Duplicates, BEA.SelectedID, BEA.Level, BEA.ElementCount, BEA.Day);
                ucBreadCrumb1.Setup(c);
                break;

            // Opens item detail using the event's ItemIdentifier, together with the status and
            // duplicates flag just resolved.
            case BrowseEventArgs.BrowseAction.Selected:
            case BrowseEventArgs.BrowseAction.ItemSelectedAction:
            case BrowseEventArgs.BrowseAction.ViewItemDetail:
                c.ItemID = BEA.SelectedID;
                c.ReturnItemID = BEA.ReturnItemID;
                c.ItemName = BEA.SelectedElement;
                c.ItemCount = BEA.ElementCount;
                ShowItemDetail(BEA.ItemIdentifier, c.ItemStatus, c.DuplicatesOnly);                    
                ucBreadCrumb1.Setup(c);
                break;

            // The current view index is captured before switching to Items. The selected ID and
            // name are then stored at that earlier level; for example, an event raised from the
            // CashLetters view sets CashLetterID. The Items list is filled by DisplaySpecial from
            // the whole event, not by ID.
            case BrowseEventArgs.BrowseAction.ViewExceptions_Edit:
            case BrowseEventArgs.BrowseAction.ViewExceptions_Notes:
            case BrowseEventArgs.BrowseAction.ViewExceptions_Miscellaneous:
            case BrowseEventArgs.BrowseAction.ViewExceptions_MiscellaneousSmall:
            case BrowseEventArgs.BrowseAction.ViewExceptions_UseOfCheckProtection:
            case BrowseEventArgs.BrowseAction.ViewExceptions_Date:
            case BrowseEventArgs.BrowseAction.ViewExceptions_StaleDated:
            case BrowseEventArgs.BrowseAction.ViewExceptions_PostDated:
            case BrowseEventArgs.BrowseAction.ViewExceptions_Large:
                mv = mviewRecordTypes.ActiveViewIndex;

                ShowData(ViewIndex.Items);
                ucBrowseItems1.DisplaySpecial(BEA);

                if(mv == ViewIndex.Files)
                {
                    c.FileID = BEA.SelectedID;
                    c.FileName = BEA.SelectedElement;
                }
                if (mv == ViewIndex.CashLetters)
                {
                    c.CashLetterID = BEA.SelectedID;
                    c.CashLetterName = BEA.SelectedElement;
                }

                if (mv == ViewIndex.Bundles)
                {
                    c.BundleID = BEA.SelectedID;
                    c.BundleName = BEA.SelectedElement;
                }

                c.Day = BEA.Day;
                c.ItemCount = BEA.ElementCount;
                ucBreadCrumb1.Setup(c);
                break;

            // Removal and letter printing do not redraw the breadcrumb.
            case BrowseEventArgs.BrowseAction.RemoveFile:
                RemoveFile(BEA.SelectedID);
                break;

            case BrowseEventArgs.BrowseAction.PrintFile:
            case BrowseEventArgs.BrowseAction.RePrintLettersByFile:
                RePrintLettersByFile(BEA.SelectedID);
                break;
        }
        // Saves the updated trail into ViewState.
        Crumb = c;  //put it back when done
    }


    /// <summary>
    /// A non-empty error from the date range control is posted and the list is not refreshed;
    /// otherwise the Files view is refilled for the new range.
    /// </summary>
    private void CalendarNotification(Object sender, EventArgs e)
    {
        if (ucFileReceivedDateRange.ErrorMessage.Length > 0)
        {
            Master.PostMessage(ucFileReceivedDateRange.ErrorMessage);
            return;
        }
        ShowData(ViewIndex.Files, 0, -1);
    }

    /// <summary>
    /// Returns to the file list with no selected ID and no count.
    /// </summary>
    protected void btnBackToFiles_Click(object sender, EventArgs e)
    {
        ShowData(ViewIndex.Files, 0, -1);
    }


    /// <summary>
    /// Posts through the master page, fetching it lazily because this can run before Page_Load has
    /// set myMP.
    /// </summary>
    protected void PostMessage(string Msg)
    {
        if (myMP == null)
        {
            myMP = (X9MasterPage)Master;
        }
        if (myMP != null)
        {
            myMP.PostMessage(Msg);
        }
    }

    /// <summary>
    /// Logs the message under the Navigation audit type, then posts it on screen. With
    /// exceptionOnScreen, exIn must be non-null, because its message is appended. If the logging
    /// itself throws, the catch logs that failure and the message is never posted.
    /// </summary>
    private void ShowMessage(string messageIn, Exception exIn = null, bool exceptionOnScreen = false)
    {
        DBLogger l = new DBLogger("Screen Message/Browse");
        l.UserID = Globals.CurrentUser.UserID;

        string message = messageIn;
        try
        {
            l.AuditType = EAuditType.Navigation;
            if (exceptionOnScreen)
            {
                message = messageIn + " " + exIn.Message;
            }
            if (exIn != null)
            {
                l.LogErrorMessage(exIn, message);
            }
            else
            {
                l.LogInformationMessage(EAuditType.Navigation, message);
            }

            PostMessage(message);
        }
        catch (Exception ex)
        {
            l.LogErrorMessage(ex, message);
        }
    }

    /// <summary>
    /// Copies the background-delete setting before deleting, so the message matches how the delete
    /// runs. The refresh below runs even when the delete failed, and the method returns true in
    /// every case.
    /// </summary>
    private bool RemoveFile(long ID)
    {
        try
        {
            ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);
            X9Settings.BackgroundDelete = Globals.BackgroundDelete;
            X9MaintainClient.DeleteFile(ci, ID, false);

            if(X9Settings.BackgroundDelete)
            {
                ShowMessage("File is deleting in the background.");
            }
            else
            {
                ShowMessage("File has been removed.");
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Error removing file.", ex, true);
        }

        //Reloading home page has to clear out the item_source_file and make new usercontrols            
        if (IsHomePage)
        {
            //Cheap way to refresh - and save browewr points
            ClearHomePage();
            // ClearHomePage removes every per-day list first, so the rebuild from a fresh query
            // does not duplicate them and the deleted file's day can drop out.
            SetupAsHomePage();
        }

        // Refills the Files view according to the current mode.
        ShowData(ViewIndex.Files, 0, -1);
        return true;
    }

    /// <summary>
    /// Queues letter preparation for the file. Errors are only shown as messages, and the result is
    /// true either way.
    /// </summary>
    private bool PrepareLettersByFile(long ID)
    {
        try
        {
            ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);

            var queue = new X9Queue(Globals.ConnectionString);
            queue.QueuePrepareLetters(0, true, 0, ID);
            ShowMessage("Queued prepare notification letters for the file.");

        }
        catch (Exception ex)
        {
            ShowMessage("Error preparing notification letters.",  ex, true);
        }
        return true;
    }
    /// <summary>
    /// Differs from RePrintLettersByFile only in passing false instead of true as the second
    /// argument to QueuePrintLetters.
    /// </summary>
    private bool PrintLettersByFile(long ID)
    {
        try
        {
            ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);

            var queue = new X9Queue(Globals.ConnectionString);
            queue.QueuePrintLetters(0, false, 0, ID);
            ShowMessage("Queued print notification letters for the file.");

        }
        catch (Exception ex)
        {
            ShowMessage("Error printing notification letters.", ex, true);
        }
        return true;
    }
    /// <summary>
    /// Used for both PrintFile and RePrintLettersByFile actions. It passes true as the second
    /// argument to QueuePrintLetters.
    /// </summary>
    private bool RePrintLettersByFile(long ID)
    {
        try
        {
            ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);

            var queue = new X9Queue(Globals.ConnectionString);
            queue.QueuePrintLetters(0, true, 0, ID);
            ShowMessage("Queued print notification letters for the file.");

        }
        catch (Exception ex)
        {
            ShowMessage("Error printing notification letters.", ex, true);
        }
        return true;
    }

    /// <summary>
    /// Walks the panel's controls from the end so that a removal does not shift positions not yet
    /// visited. Controls other than ucBrowseFiles stay.
    /// </summary>
    private void ClearHomePage()
    {
        var i = pnlBrowseFiles.Controls.Count;
        while (i > 0)
        {
            var control = pnlBrowseFiles.Controls[i-1];
            if (control is ucBrowseFiles)
            {                
                pnlBrowseFiles.Controls.Remove(control);
            }
            i--;
        }
    }
    
    /// <summary>
    /// Convenience overload that passes BrowseLevel.None.
    /// </summary>
    private bool ShowData(int MultiViewIndex, long ID, int ItemCount, DateTime? day = null)
    {
        return ShowData(MultiViewIndex, ID, BrowseEventArgs.BrowseLevel.None, ItemCount, day);
    }
    /// <summary>
    /// Switches the view first, then records the ID and fills the matching control. In the Files
    /// view a given day takes priority, then home mode, then the date range. A MultiViewIndex with
    /// no case here only switches the view.
    /// </summary>
    private bool ShowData(int MultiViewIndex, long ID, BrowseEventArgs.BrowseLevel Level, int ItemCount, DateTime? day = null)
    {
        ShowData(MultiViewIndex);
        ActiveID[MultiViewIndex] = ID;
        switch (MultiViewIndex)
        {
            case ViewIndex.Files:
                if(day != null)
                {
                    FillBrowseFilesPage(day.Value);
                }
                else if (IsHomePage)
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
                ucBrowseDups1.DisplayItems(ID, Level, ItemCount, day);
                break;
        }
        return true;
    }

    /// <summary>
    /// Changing ActiveViewIndex makes the MultiView raise ActiveViewChanged, which sets the titles
    /// and breadcrumb visibility.
    /// </summary>
    private bool ShowData(int MultiViewIndex)
    {
        mviewRecordTypes.Visible = true;
        mviewRecordTypes.ActiveViewIndex = MultiViewIndex;
        return true;
    }


    /// <summary>
    /// Routing returns mode shows the business-queue control and hides the navigation buttons. It
    /// passes the item IDs through their AsNeg1 properties along with the trail's file, cash letter
    /// and bundle IDs. Other modes show the editable item detail.
    /// </summary>
    private bool ShowItemDetail(ItemIdentifier iid, EItemStatus? status, bool duplicatesOnly)
    {
        ShowData(ViewIndex.ItemDetails);
        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            btnBack.Visible = false;
            btnAccept.Visible = false;
            btnNext.Visible = false;
            btnPrint.Visible = false;
            ucItemDetail1.Visible = false;
            ucBusinessQueueItem1.Visible = true;
            ucBusinessQueueItem1.DisplayItem(iid.ForwardItemIDAsNeg1, iid.ReturnItemIDAsNeg1, iid.CreditItemIDAsNeg1, Crumb.FileID, Crumb.CashLetterID, Crumb.BundleID);
        }
        else
        {
            btnBack.Visible = true;
            btnAccept.Visible = true;
            btnNext.Visible = true;
            // inhibit the save and next button if the selected item is already updated.
            var buttonEnabled = ((status == EItemStatus.Completed && Globals.IsSuperUser()) || (status != EItemStatus.Completed && Globals.IsEditUser()));
            // Completed items need a super user to save; any other status, including null, needs
            // an edit user.
            btnAccept.Enabled = buttonEnabled;
            btnNext.Enabled = buttonEnabled;
            // With status null or All the text is "Save & Next Item", or "Save & Next Duplicate
            // Item" when duplicatesOnly. Otherwise the status name, passed through
            // InsertSpacesBeforeCaps, is appended after a space.
            btnNext.Text = string.Format("Save & Next {0}{1}", duplicatesOnly ? "Duplicate Item" : "Item", status == null || status == EItemStatus.All ? "" : " " + status.Value.ToString().InsertSpacesBeforeCaps());
            ucBusinessQueueItem1.Visible = false;
            ucItemDetail1.Visible = true;
            ucItemDetail1.DisplayItem(iid, status, duplicatesOnly);
        }

        // Runs after both branches, so outside X9Returns mode Accept stays hidden even where it
        // was just made visible.
        if(!X9Settings.X9Returns_InForwards_OutReturns)
        {
            //don't offer save on these first time learning systems
            btnAccept.Visible = false;
            btnBack.Text = "Back to List";
        }

        return true;
    }


    /// <summary>
    /// Breadcrumb links redisplay a level from the stored trail IDs. Every level reuses the trail's
    /// single ItemCount.
    /// </summary>
    protected void lbnNav_Command(object sender, CommandEventArgs e)
    {
        switch (e.CommandName)
        {
            case "NavToFiles":
                ShowData(ViewIndex.Files, 0, -1, Crumb.Day);
                break;

            case "NavToCL":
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

    /// <summary>
    /// Clears the trail names and redraws the breadcrumb, but does not store it back. The redirect
    /// then starts a fresh request, keeping M=Home when in home mode.
    /// </summary>
    protected void btnBackHome_Click(object sender, EventArgs e)
    {
        //reset the crumb
        var c = Crumb;  //get a copy for us to update
        c.FileName = null;
        c.CashLetterName = null;
        c.BundleName = null;
        c.ItemName = null;
        c.ItemCount = 0;
        ucBreadCrumb1.Setup(c);

        if (IsHomePage) 
        {
             Response.Redirect("~/AMP/X9BrowseDocument.aspx?M=Home");
        }
        else
        {
            Response.Redirect("~/AMP/X9BrowseDocument.aspx");
        }

    }

    protected void btnBack_Click(object sender, EventArgs e)
    {
        NavBackFromDetail();        
    }

    /// <summary>
    /// In routing mode there are no edits to accept, so it only navigates back.
    /// </summary>
    protected void btnAccept_Click(object sender, EventArgs e)
    {
        //we're on the itemdetail page
        if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            ucItemDetail1.AcceptChanges();
        }
        NavBackFromDetail();
    }

    /// <summary>
    /// Moves on only if AcceptChanges returned true, and passes true as the final NextItem argument
    /// where Skip passes false. Routing mode hands off to the business queue control instead.
    /// Errors are shown without the exception text.
    /// </summary>
    protected void btnNext_Click(object sender, EventArgs e)
    {
			try
			{
				if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
					//accept the changes now!
					if(ucItemDetail1.AcceptChanges())
					{ 
						ucItemDetail1.NextItem(Crumb.ItemStatus, Crumb.FileID, Crumb.Day, Crumb.ItemCategoryID, Crumb.DuplicatesOnly, true);
					}
				}
				else
				{
					ucBusinessQueueItem1.NextItem(null);
				}
			}
			catch (Exception ex)
			{
				ShowMessage("Error moving to next item", ex, false);
			}
    }

    /// <summary>
    /// Calls the item detail control without checking the routing mode.
    /// </summary>
    protected void btnSkip_Click(object sender, EventArgs e)
    {
			try
			{
				//go to the next item without saving the current item
				ucItemDetail1.NextItem(Crumb.ItemStatus, Crumb.FileID, Crumb.Day, Crumb.ItemCategoryID, Crumb.DuplicatesOnly, false);
			}
			catch (Exception ex)
			{
				ShowMessage("Error skipping item", ex, false);
			}
     }

    /// <summary>
    /// Releases the item on whichever detail control is active, then returns to the list named by
    /// Session["DrillFrom"]. That session value must be set, or ToString throws. Both lists are
    /// refreshed rather than re-queried by ID.
    /// </summary>
    protected void NavBackFromDetail()
    {
        if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
        {
            ucItemDetail1.ReleaseItem();
        }
        else
        {
            ucBusinessQueueItem1.ReleaseItem();
        }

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

    /// <summary>
    /// Hides the breadcrumb on item detail and sets titles per view. The Files view keeps the title
    /// set in Page_Load.
    /// </summary>
    protected void mviewRecordTypes_ActiveViewChanged(object sender, EventArgs e)
    {        
        pnlBreadCrumb.Visible = (mviewRecordTypes.ActiveViewIndex != ViewIndex.ItemDetails);
        switch (mviewRecordTypes.ActiveViewIndex)
        {
            case ViewIndex.CashLetters: myMP.PageTitle = IsInclearingReturnFileMode ? "View Cash Letters - Inclearing Returns" : "View Cash Letters"; break;
            case ViewIndex.Bundles: myMP.PageTitle = IsInclearingReturnFileMode ? "View Bundles -Inclearing Returns" : "View Bundles"; break;
            case ViewIndex.Items: myMP.PageTitle = IsInclearingReturnFileMode ? "View Items - Inclearing Returns" : "View Items"; break;
            case ViewIndex.Duplicates: myMP.PageTitle = "View Duplicates"; break;
            case ViewIndex.ItemDetails: myMP.PageTitle = IsInclearingReturnFileMode ? "View Item Detail - Inclearing Return" : "View Item Detail"; break;
            case ViewIndex.Days: myMP.PageTitle = "View Files for Day"; break;
        }
        
    }

	/// <summary>
	/// Prints through the item detail control.
	/// </summary>
	protected void btnPrint_Click(object sender, EventArgs e)
	{
		ucItemDetail1.PrintItem();
	}

	/// <summary>
	/// Indexes 0 to 5 follow the MultiView's view order and ActiveID's slots. Days (100) appears
	/// only in the title switch.
	/// </summary>
	static  class ViewIndex
	{
		public const int Files = 0;
		public const int CashLetters = 1;
		public const int Bundles = 2;
		public const int Items = 3;
		public const int Duplicates = 4;
		public const int ItemDetails = 5;
		public const int Days = 100;
	}


	/// <summary>
	/// Typed access to the profile; the cast throws if Context.Profile is another type.
	/// </summary>
	protected new DefaultProfile Profile
	{
	    get
	    {
	        return ((DefaultProfile)(this.Context.Profile));
	    }
	}
	/// <summary>
	/// Typed access to the application instance, hiding the base member.
	/// </summary>
	protected new X9Web.global_asax ApplicationInstance
	{
	    get
	    {
	        return ((X9Web.global_asax)(this.Context.ApplicationInstance));
	    }
	}
	/// <summary>
	/// Typed master page, hiding the base property; PostMessage and CalendarNotification use this
	/// typed access.
	/// </summary>
	public new X9MasterPage Master
	{
	    get
	    {
	        return ((X9MasterPage)(base.Master));
	    }
	}
}
