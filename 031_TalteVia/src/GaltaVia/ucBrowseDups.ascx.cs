/*
 * Lists the duplicate items under one cash letter, bundle or file in a paged grid, lets each
 * duplicate row be edited for return through client script, and marks or unmarks every matching
 * item for return on a background thread. A parent calls DisplayItems with an ID, a level and a
 * count. These are kept in ViewState so that BindPagingGrid can fetch one page through
 * X9Wrapper.DuplicatesList on every postback. The mark and unmark buttons capture the session and
 * user ID, then start a thread running MarkOrUnmarkAll. That method writes progress and completion
 * text into session keys prefixed by ClientID. upanelProgress_Load polls those keys, and once a
 * completion message appears it shows the message, resets the progress state and rebinds the grid.
 * User-facing messages are logged and then raised to the parent through ControlErrorHandler.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Drawing;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia.Globals;

namespace GaltaVia
{
    public partial class ucBrowseDups : System.Web.UI.UserControl
    {
        /// <summary>
        /// Flips between White and LightGray each time a duplicate row is bound. Original rows
        /// reuse the current value, so they share the colour of the duplicate bound just before
        /// them. It starts as the default Color, which is not White, so the first duplicate row
        /// gets White.
        /// </summary>
        private Color lastColor;
        /// <summary>
        /// Set on every request in Page_Load. It is read during row binding to decide editability
        /// and is passed as "True"/"False" text to ChangeStatusLabel.
        /// </summary>
        private bool blnUserIsSuper;

        /// <summary>
        /// Guards the session-backed progress, cancel and completion values shared between the
        /// request thread and the background mark/unmark thread. It is static, so every request and
        /// every background thread share it.
        /// </summary>
        private static readonly object markLock = new object();
        /// <summary>
        /// Set to base.Session by the mark/unmark click handlers before the worker thread starts.
        /// The Session override below then returns this same object to the worker thread.
        /// </summary>
        private System.Web.SessionState.HttpSessionState markSession;
        /// <summary>
        /// Captured on the request thread so that MarkOrUnmarkAll can log under this user and
        /// compare item reservations against it without reading CurrentUser.
        /// </summary>
        private int markUserID;
        /// <summary>
        /// Hides UserControl.Session. Once markSession is set, every session-backed property below
        /// reads and writes that captured object instead of base.Session.
        /// </summary>
        private new System.Web.SessionState.HttpSessionState Session
        {
            get { return markSession ?? base.Session; }
        }
        private List<ReturnReasonItem> _ReturnReasons;

        /// <summary>
        /// Loaded from Globals on first use and then reused by DisplayItems and by the reason
        /// dropdown of every duplicate row bound in the same request.
        /// </summary>
        private List<ReturnReasonItem> ReturnReasons
        {
            get
            {
                if (_ReturnReasons == null)
                    _ReturnReasons = Globals.Globals.ReturnReasons;

                return _ReturnReasons;
            }
        }

        /// <summary>
        /// Both callbacks receive plain text. MarkOrUnmarkAll calls the progress one before each
        /// item and the completed one exactly once, from its finally block.
        /// </summary>
        public delegate void MarkProgressDelegate(string msg);
        public delegate void MarkCompletedDelegate(string msg);

        // Session variables of type 'semaphore'
        protected bool ProcessingMark
        {
            // The key is ClientID plus a suffix, so each instance of this control on a page keeps
            // its own flags in the shared session. A missing key reads as false.
            get
            {
                if (Session[this.ClientID + "_ProcessingMark"] == null)
                    return false;
                return (bool)Session[this.ClientID + "_ProcessingMark"];
            } // End of 'Get'

            set
            {
                Session[this.ClientID + "_ProcessingMark"] = value;
            } // End of 'Set'
        } // End of 'ProcessingMark'

        /// <summary>
        /// Set by btnCancel_Click and checked by MarkOrUnmarkAll before each item. EnableProgress
        /// clears it at the start and end of a run.
        /// </summary>
        protected bool CancelMark
        {
            get
            {
                if (Session[this.ClientID + "_CancelMark"] == null)
                    return false;
                return (bool)Session[this.ClientID + "_CancelMark"];
            } // End of 'Get'

            set
            {
                Session[this.ClientID + "_CancelMark"] = value;
            } // End of 'Set'
        } // End of 'CancelMark'

        /// <summary>
        /// Holds only the latest progress text. A value written and then overwritten between two
        /// timer polls is never displayed.
        /// </summary>
        protected string ProgressMessage
        {
            get
            {
                return Session[this.ClientID + "_ProgressMessage"] as string;
            } // End of 'Get'

            set
            {
                Session[this.ClientID + "_ProgressMessage"] = value;
            } // End of 'Set'
        } // End of 'ProgressMessage'

        /// <summary>
        /// A non-empty value is the signal that the worker has finished. It is stored under the
        /// "_CompleteMark" suffix, and EnableProgress resets it to an empty string.
        /// </summary>
        protected string CompletedMarkMessage
        {
            get
            {
                return Session[this.ClientID + "_CompleteMark"] as string;
            } // End of 'Get'

            set
            {
                Session[this.ClientID + "_CompleteMark"] = value;
            } // End of 'Set'
        } // End of 'CompletedMarkMessage'

        /// <summary>
        /// Kept in ViewState so paging, release and mark postbacks reuse the ID passed to
        /// DisplayItems. Reads 0 until that ID has been stored.
        /// </summary>
        private long DrillID
        {
            get
            {
                if (ViewState["DrillID"] != null)
                    return int.Parse(ViewState["DrillID"].ToString());
                else
                    return 0;
            }
            set { ViewState["DrillID"] = value; }
        }
        /// <summary>
        /// Reads Next until set. Setting it also shows the mark-all panel only at File level.
        /// </summary>
        private BrowseEventArgs.BrowseLevel DrillLevel
        {
            get
            {
                if (ViewState["DrillLevel"] != null)
                    return (BrowseEventArgs.BrowseLevel)ViewState["DrillLevel"];
                else
                    return BrowseEventArgs.BrowseLevel.Next;
            }
            set    // 'value' = the new setting
            {
                ViewState["DrillLevel"] = value;
                pnlMarkAll.Visible = value == BrowseEventArgs.BrowseLevel.File;
            }
        }
        /// <summary>
        /// Reads ViewState once per request into _ItemCount. The setter writes both, and the value
        /// drives the page count and the header label.
        /// </summary>
        protected int ItemCount
        {
            get
            {
                if (!_ItemCount.HasValue)
                    _ItemCount = (int)ViewState["ItemCount"];

                if (!_ItemCount.HasValue)
                    _ItemCount = -1;

                return _ItemCount.Value;
            }
            set
            {
                _ItemCount = value;
                ViewState["ItemCount"] = value;
            }
        }
        /// <summary>
        /// Null at the start of each request, so the first read goes to ViewState.
        /// </summary>
        private int? _ItemCount;

        #region Events
        // Event declarations
        public event Globals.ControlErrorEventHandler ControlErrorHandler;
        public event BrowseEventHandler NotifyParentHandler;
        /// <summary>
        /// Raised by NotifyParent. BrowseEventArgs carries the action, the item ID and name, and
        /// the level.
        /// </summary>
        public delegate void BrowseEventHandler(object sender, BrowseEventArgs BEA);

        #endregion
        /// <summary>
        /// Logs the message as a user message, tied to the item when itemInfo is given. If that
        /// logging throws, it logs the exception with the message instead. In both cases it then
        /// raises ControlErrorHandler so the parent can display the text.
        /// </summary>
        private void ShowMessage(string message, ItemIdentifier itemInfo = null)
        {
            DBLogger logger = new DBLogger("Screen Message/Duplicates");
            logger.UserID = GaltaVia.Globals.Globals.CurrentUser.UserID; 
            try
            {
                if (itemInfo == null)
                    logger.LogInformationMessage(EAuditType.UserMessage, message);
                else
                    logger.LogItemInformationMessage(itemInfo, EAuditType.UserMessage, null, message);
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, message);
            } // End of 'try/catch'
            if (this.ControlErrorHandler != null)
            {
                ControlErrorEventArgs CEEA = new ControlErrorEventArgs(message);
                this.ControlErrorHandler(this, CEEA);
            } // End of 'if'
        } // End of 'ShowMessage'

        /// <summary>
        /// Does nothing when no parent has subscribed. Level is forced to Item whatever the current
        /// drill level is.
        /// </summary>
        private void NotifyParent(BrowseEventArgs.BrowseAction Action, int ItemID,
            string ItemName)
        {
            if (this.NotifyParentHandler != null)
            {
                BrowseEventArgs BEA = new BrowseEventArgs(Action, ItemID, ItemName);
                BEA.Level = BrowseEventArgs.BrowseLevel.Item; 
                this.NotifyParentHandler(this, BEA);
            } // End of 'if'
        } // End of 'NotifyParent'		


        /// <summary>
        /// The toggleMarkAll handler is attached on every request because attributes are rebuilt
        /// each time. Progress state is reset only on first load so that a postback does not clear
        /// a run in progress.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            ddlReturnReasonAll.Attributes.Add("onchange", string.Format("toggleMarkAll('{0}', '{1}');", ddlReturnReasonAll.ClientID.ToString(), btnMark.ClientID.ToString()));
            blnUserIsSuper = Globals.Globals.IsSuperUser();

            if (!IsPostBack)
            {
                EnableProgress(false);
            }
        }

        /// <summary>
        /// Records "ViewDups" under the session key DrillFrom, reads the item ID from the selected
        /// row's data key, and asks the parent to show that item.
        /// </summary>
        protected void grdMatches_SelectedIndexChanged(object sender, EventArgs e)
        {
            Session["DrillFrom"] = "ViewDups";
            int ItemID = Convert.ToInt32(this.grdMatches.SelectedDataKey.Value);
            string ItemName = "hello";
            NotifyParent(BrowseEventArgs.BrowseAction.ShowItem, ItemID, ItemName);
        }

        /// <summary>
        /// Entry point from the parent. It binds the mark-all reason list, stores the drill values
        /// through the ViewState-backed properties, then binds the current grid page.
        /// </summary>
        public void DisplayItems(long DrillID, BrowseEventArgs.BrowseLevel Level, int itemCount)
        {
            // bind return reasons
            ddlReturnReasonAll.DataTextField = "ReturnText";
            ddlReturnReasonAll.DataValueField = "ReturnCode";
            ddlReturnReasonAll.DataSource = ReturnReasons;
            ddlReturnReasonAll.DataBind();

            this.DrillID = DrillID; 
            DrillLevel = Level;
            ItemCount = itemCount;
            BindPagingGrid();
        }
        public void RefreshData()
        {
            BindPagingGrid(); 
        }

        /// <summary>
        /// Duplicate rows get return controls wired to client functions, or read-only labels.
        /// Original rows show only a status label. Each row's background comes from lastColor.
        /// </summary>
        protected void grdMatches_RowDataBound(object sender, GridViewRowEventArgs e)
        {
            if (e.Row.RowType == System.Web.UI.WebControls.DataControlRowType.DataRow)
            {
                ItemDetail dataItem = e.Row.DataItem as ItemDetail;

                // first set the dup status label
                Label lblDupStatus = (Label)e.Row.FindControl("lblDupStatus");
                lblDupStatus.Text = dataItem.IngestedAsDuplicate == true ? "Duplicate" : "Original";

                string tmpValue = dataItem.ItemID.ToString();
                TextBox hdnID = (TextBox)e.Row.FindControl("hdnID");
                Label lblDupType = (Label)e.Row.FindControl("lblDupType");
                lblDupType.Text = dataItem.DuplicateTypeShortText;
                Label lblItemID = (Label)e.Row.FindControl("lblItemID");
                TextBox txtRoutingNum = (TextBox)e.Row.FindControl("txtRoutingNum");
                HtmlInputButton btnStatus = (HtmlInputButton)e.Row.FindControl("btnStatus");
                Label lblStatus = (Label)e.Row.FindControl("lblStatus");
                HtmlInputButton btnSave = (HtmlInputButton)e.Row.FindControl("btnSave");
                DropDownList ddlReasons = (DropDownList)e.Row.FindControl("ddlReasons");
                System.Web.UI.WebControls.Image imgReasonError = (System.Web.UI.WebControls.Image)e.Row.FindControl("imgReasonError");
                System.Web.UI.WebControls.Image imgRoutingError = (System.Web.UI.WebControls.Image)e.Row.FindControl("imgRoutingError");

                if (dataItem.IsTheDuplicate == true)
                {
                    // Editing is allowed when the item is not reserved and either its status is
                    // not Returned, or the user is a super user and it has no ReturnItemID. For
                    // example, a super user with an unreserved Returned item and no ReturnItemID
                    // gets (true||false) && true, so the row is editable.
                    bool blnAllowEdit = ((blnUserIsSuper && !dataItem.ReturnItemID.HasValue) || dataItem.ItemStatus != EItemStatus.Returned) && !(dataItem.IsReserved ?? false);

                    lblStatus.Visible = false;

                    // Toggled only on duplicate rows, so each duplicate starts a new colour band.
                    if (lastColor == Color.White)
                        lastColor = Color.LightGray;
                    else
                        lastColor = Color.White;

                    // setup finely tuned stuff for dup rows
                    btnStatus.Value = Globals.Globals.ItemStatusText(dataItem.ItemStatus);
                    ddlReasons.DataTextField = "ReturnText";
                    ddlReasons.DataValueField = "ReturnCode";
                    ddlReasons.DataSource = ReturnReasons;
                    ddlReasons.DataBind();
                    // The saved reason is preselected only when one exists. Otherwise the dropdown
                    // keeps its first bound entry.
                    if (!string.IsNullOrEmpty(dataItem.ReturnReasonChar))
                        ddlReasons.SelectedValue = dataItem.ReturnReasonChar;

                    // True only for a Returned item that is also editable. It reaches
                    // ChangeStatusLabel as the text "True" or "False".
                    bool canDrill = dataItem.ItemStatus == EItemStatus.Returned && blnAllowEdit;
                    if (blnAllowEdit)
                    {

                        // Each client handler receives the row's item ID, its payor sequence
                        // number, and the ClientIDs of the row's controls, so the script can
                        // locate them. The values are concatenated directly into the script text.
                        btnSave.Attributes.Add("onclick", "SaveRow('" + tmpValue + "', '" + dataItem.PayorSequenceNum + "', '"
                            + btnStatus.ClientID.ToString() + "', '"
                            + ddlReasons.ClientID.ToString() + "', '"
                            + txtRoutingNum.ClientID.ToString() + "', '"
                            + btnSave.ClientID.ToString() + "');");
                        btnStatus.Attributes.Add("onclick", "ChangeStatusLabel('" + hdnID.ClientID + "', '" + btnStatus.ClientID.ToString() + "', '"
                            + ddlReasons.ClientID.ToString() + "', '"
                            + txtRoutingNum.ClientID.ToString() + "', '"
                            + imgReasonError.ClientID + "', '"
                            + imgRoutingError.ClientID + "', '"
                            + blnUserIsSuper.ToString() + "', '"
                            + btnSave.ClientID.ToString() + "', '"
                            + canDrill.ToString() + "');");

                        // The same ValidateRow function serves both inputs. Its fifth argument is
                        // 0 when called from the reason list and 1 when called from the routing
                        // text box.
                        ddlReasons.Attributes.Add("onblur", "ValidateRow('" + tmpValue + "', '" + ddlReasons.ClientID.ToString() + "', '"
                            + txtRoutingNum.ClientID.ToString() + "', '"
                            + imgReasonError.ClientID + "', '"
                            + imgRoutingError.ClientID + "', " + "0" +
                            ", true);");

                        // Any edit to the reason or the routing number calls MarkChange with the
                        // row's save button.
                        ddlReasons.Attributes.Add("onchange", "MarkChange('" + btnSave.ClientID.ToString() + "');");

                        txtRoutingNum.Attributes.Add("onblur", "ValidateRow('" + tmpValue + "', '" + ddlReasons.ClientID.ToString() + "', '"
                            + txtRoutingNum.ClientID.ToString() + "', '"
                            + imgReasonError.ClientID + "', '"
                            + imgRoutingError.ClientID + "', " + "1" + ", true);");

                        txtRoutingNum.Attributes.Add("onkeyup", "MarkChange('" + btnSave.ClientID.ToString() + "');");

                    }
                    else
                    {
                        // turn off all the up front stuff, bind return reason text
                        lblStatus.Visible = true;
                        btnStatus.Visible = false;
                        // Read-only rows swap the dropdown and text box for labels, and hide both
                        // error icons. The reason text is looked up from the stored reason code.
                        Label lblReason = (Label)e.Row.FindControl("lblReason");
                        lblReason.Text = Globals.Globals.GetReturnReasonText(dataItem.ReturnReasonChar);
                        lblReason.Visible = true;
                        ddlReasons.Visible = false;
                        imgReasonError.Visible = false;

                        Label lblRoutingNum = (Label)e.Row.FindControl("lblRoutingNum");
                        lblRoutingNum.Visible = true;
                        txtRoutingNum.Visible = false;
                        imgRoutingError.Visible = false;
                    }

                    // Only Completed rows are validated on the server. A reason stored as a single
                    // space is flagged, as is a routing number that is not exactly 9 characters
                    // after trimming. For example, "12345678 " trims to 8 characters and shows the
                    // error icon.
                    if (dataItem.ItemStatus == EItemStatus.Completed)
                    {
                        if (dataItem.ReturnReasonChar == " " /*Empty*/)
                        {
                            ddlReasons.CssClass = "invalidElement";
                            imgReasonError.ImageUrl = "../Images/errorIcon.gif";
                        }
                        else
                        {
                            ddlReasons.CssClass = "validElement";
                            imgReasonError.ImageUrl = "../Images/Clear.gif";
                        }

                        if (string.IsNullOrEmpty(dataItem.ReturnRoutingNum) || dataItem.ReturnRoutingNum.Trim().Length != 9)
                        {
                            txtRoutingNum.CssClass = "invalidElement";
                            imgRoutingError.ImageUrl = "../Images/errorIcon.gif";
                        }
                        else
                        {
                            txtRoutingNum.CssClass = "validElement";
                            imgRoutingError.ImageUrl = "../Images/Clear.gif";
                        }

                        btnStatus.Attributes.Add("class", "ButtonMarked");
                    }
                    else
                    {
                        // Non-Completed rows keep their inputs visible but disabled. The button
                        // class distinguishes PresentedUnreturned from every other status.
                        ddlReasons.Enabled = false;
                        txtRoutingNum.Enabled = false;

                        if (dataItem.ItemStatus == EItemStatus.PresentedUnreturned)
                            btnStatus.Attributes.Add("class", "ButtonPresented");
                        else
                            btnStatus.Attributes.Add("class", "ButtonReturned");
                    }

                    e.Row.ForeColor = System.Drawing.Color.Black;
                }
                else
                { //not IsTheDup
                    // Hide the duplicate's return stuff
                    txtRoutingNum.Visible = false;
                    btnStatus.Visible = false;
                    btnSave.Visible = false;

                    // Show the lable
                    lblStatus.Visible = true;
                    lblStatus.Text = Globals.Globals.ItemStatusText(dataItem.ItemStatus);
                    ddlReasons.Visible = false;
                    txtRoutingNum.Enabled = false;
                    e.Row.ForeColor = System.Drawing.Color.Navy;
                }
                // Applied to every data row, so an original row takes the colour of the most
                // recent duplicate bound before it.
                e.Row.BackColor = lastColor;
                e.Row.CssClass = "DuplicateRow";
            }
        } // End of 'grdMatches_RowDataBound'

        // This is intended to by run by a thread
        // Otherwise one giant scary transaction over the tens of thousands
        private void MarkOrUnmarkAll(bool mark, MarkProgressDelegate progressCallback, MarkCompletedDelegate completedCallback)
        {
            string markOrUnmark = mark ? "Mark" : "Unmark";
            string completedMarkMessage = "";
            DBLogger markLogger = new DBLogger(markOrUnmark + " for return");

            try
            {
                // List of Duplicates = 1
                // List of Duplicates that are IEL status="IE" = 1 
                progressCallback(markOrUnmark + "ing...");

                // Uses the ID captured on the request thread, both for logging and for the
                // reservation ownership check below.
                int userID = markUserID;
                markLogger.UserID = userID;
                // An unmark run matches only duplicate code "1". A mark run also includes "0".
                List<string> dupCodeP = new List<string>();
                dupCodeP.Add(1.ToString()); // dupCode>P

                if (mark)
                {
                    dupCodeP.Add(0.ToString()); // dupCode>P
                }

                string connStr = Globals.Globals.ConnectionString;
                // Read from the mark-all dropdown even for an unmark run, although only the mark
                // branch uses the code.
                char returnCode = X9Settings.GetValidatedReturnCode(ddlReturnReasonAll.SelectedValue).Value;

                // Return the list of all matching Ids
                X9Wrapper x9Wrapper = new X9Wrapper();
                QueryOptions options = new QueryOptions();
                // AllRows makes ItemList return the whole matching set in one call, which the loop
                // then walks one item at a time.
                options.QueryRows = EQueryRows.AllRows;

                List<ItemDetailCriteriaP> canonicalCriteria = new List<ItemDetailCriteriaP>();

                // Only CashLetter, Bundle and File levels are supported. Any other level throws,
                // and the catch turns that into the failure message.
                switch (DrillLevel)
                {
                    case BrowseEventArgs.BrowseLevel.CashLetter:
                        canonicalCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.CashLetterIndex, DrillID.ToString(), EFieldOrder.NA));
                        break;
                    case BrowseEventArgs.BrowseLevel.Bundle:
                        canonicalCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.BundleIndex, DrillID.ToString(), EFieldOrder.NA));
                        break;
                    case BrowseEventArgs.BrowseLevel.File:
                        canonicalCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.X9FileID, DrillID.ToString(), EFieldOrder.NA));
                        break;
                    default:
                        throw new Exception(string.Format("{0} item(s) not supported for {1}", markOrUnmark, DrillLevel));
                } // End of 'switch'

                // filter by list of DupCodes
                canonicalCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.IsTheDuplicateCode, dupCodeP, EFieldOrder.NA));
                // filter by IEL status="IE"
                canonicalCriteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatusValue, "1",EFieldOrder.NA));

                List<ItemDetail> itemList = x9Wrapper.ItemList(canonicalCriteria, options.Start, options.Top, EItemType.Original, true); 

                markLogger.LogInformationMessage(string.Format("{0}ing {1} item(s) for return...", markOrUnmark, itemList.Count));

                // Prepare and get ready to iterate through the list of Ids
                int unmarkableItemsCount = 0;
                int iReadCount = 0;
                int iErrorCount = 0;
                int iItemCount = 0;
                // Cancel is checked before each item, so a cancel stops the run before the next
                // item. Items already updated stay updated.
                foreach (ItemDetail itemMatch in itemList)
                {
                    if (CancelMark)
                        break;

                    iReadCount++;
                    progressCallback(string.Format("{0}ing {1} of {2}. DIN {3}",
                        markOrUnmark,
                        iReadCount,
                        itemList.Count,
                        itemMatch.PayorSequenceNum));

                    // Since X9Wrapper doesn't concern itself with reserving and just does the update, we as the caller are expected to verify the reserve status
                    if (itemMatch.IsReserved == true && itemMatch.ReservedUserID != userID)
                    {
                        markLogger.LogItemInformationMessage(itemMatch.ItemIdentifier, EAuditType.UserMessage, null, string.Format("Item is reserved and cannot be {0}ed", markOrUnmark.ToLower()));
                        unmarkableItemsCount++;
                        continue;
                    }

                    // Each item is updated separately. A false result is counted as a failure and
                    // the loop goes on.
                    bool ret = false;
                    if (mark)
                        ret = X9Return.MarkItemForReturn(connStr, itemMatch.ItemID.Value, returnCode);
                    else
                        ret = X9Return.UnmarkItemForReturn(connStr, itemMatch.ItemID.Value, false);

                    if (ret)
                        iItemCount++;
                    else
                        iErrorCount++;
                }

                // For example, a cancelled run with 2 failures, 100 considered, 95 marked and 3
                // reserved logs "Cancelled. 2 failures. Considered 100 item(s). 95 item(s) were
                // marked for return. 3 item(s) were reserved and could not be updated. "
                string cancelStr = CancelMark ? "Cancelled. " : "";
                string errStr = iErrorCount > 0 ? iErrorCount.ToString() + " failures. " : "";
                string unreservedItemsStr = unmarkableItemsCount > 0 ? string.Format("{0} item(s) were reserved and could not be updated. ", unmarkableItemsCount) : "";
                markLogger.LogInformationMessage(string.Format("{0}{1}Considered {2} item(s). {3} item(s) were {4}ed for return. {5}",
                    cancelStr,
                    errStr,
                    itemList.Count,
                    iItemCount,
                    markOrUnmark.ToLower(),
                    unreservedItemsStr));

                // Taken from the logger's LastMessage after the summary has been logged.
                completedMarkMessage = markLogger.LastMessage;
            }
            catch (Exception ex)
            {
                // Used when the query, the switch or an update throws. Counts from a partial run
                // are not reported.
                completedMarkMessage = string.Format("Unable to {0} item for return", markOrUnmark.ToLower());
                markLogger.LogErrorMessage(ex, completedMarkMessage);
            } // End of 'try/catch'
            finally
            {
                // Call back GUI and let him know the thread is done
                completedCallback( completedMarkMessage);
            } // End of 'finally'
        }

        protected void BindPagingGrid()
        {
            try
            {
                // Start is 1-based. For example, a page size of 25 at PageIndex 2 gives Start 51
                // and End 75.
                int pageSize = Int32.Parse(this.ddlPageSize.SelectedValue);
                X9Wrapper x9Wrapper = new X9Wrapper();
                QueryOptions options = new QueryOptions();
                options.QueryRows = EQueryRows.CurrentPage;
                options.Start = (pageSize * this.grdMatches.PageIndex) + 1;
                options.End = options.Start + pageSize - 1;
                int itemCount = this.ItemCount;
                // Rounds up. For example, ItemCount 60 with a page size of 25 gives 2 with a
                // remainder of 10, so 3 pages.
                int iPageCount = itemCount / pageSize;
                if ((itemCount % pageSize) > 0)
                    iPageCount++;

                List<ItemDetail> itemList = x9Wrapper.DuplicatesList(options, DrillLevel, this.DrillID);

                // An empty page raises "No data", which the catch passes to ShowMessage. The grid
                // is then not rebound.
                if (itemList.Count == 0)
                    throw new Exception("No data");

                //VirtualItemCount
                grdMatches.VirtualItemCount = itemList.Count * iPageCount;
                grdMatches.PageSize = itemList.Count;
                grdMatches.DataSource = itemList;
                grdMatches.DataBind();
                lblHeader.Text = string.Format("({0} Duplicates)", this.ItemCount);

                // When returns are disabled, the mark-all panel and the three return columns are
                // hidden on every bind.
                if (!GaltaVia.Globals.Globals.EnableReturns())
                {
                    pnlMarkAll.Visible = false;
                    Globals.Globals.HideColumn(grdMatches, "Status");
                    Globals.Globals.HideColumn(grdMatches, "Reason for Return");
                    Globals.Globals.HideColumn(grdMatches, "Return Routing #");
                }

                // Called after every successful bind, whether or not returns are enabled.
                Globals.Globals.HideGridLine(grdMatches);
            }
            catch (Exception ex)
            {
                ShowMessage(ex.Message); 
            } // End of 'try/catch'
        }
        
        /// <summary>
        /// The grid pages through the database, so a page change needs a new query rather than a
        /// re-slice of bound data.
        /// </summary>
        protected void grdMatches_PageIndexChanging(object sender, GridViewPageEventArgs e)
        {
            this.grdMatches.PageIndex = e.NewPageIndex;
            BindPagingGrid();
        }
        
        /// <summary>
        /// Goes back to the first page because the old index may exceed the page count under the
        /// new size.
        /// </summary>
        protected void ddlPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.grdMatches.PageIndex = 0;
            BindPagingGrid();
        }

        protected void grdMatches_OnRowCommand(object sender, GridViewCommandEventArgs e)
        {
            if (e.CommandName == "Release")
            {
                // CommandArgument is the row index. The item ID comes from that row's data key,
                // and the payor sequence number from the cell of the PayorSequenceNum column.
                int index = Convert.ToInt32(e.CommandArgument);
                long itemID = Convert.ToInt32(grdMatches.DataKeys[index][0]);
                int payorSequenceNumIndex = Globals.Globals.GetColumnIndexByName(grdMatches.Rows[index], "PayorSequenceNum");
                string PayorSequenceNum = grdMatches.Rows[index].Cells[payorSequenceNumIndex].Text;

                ItemIdentifier searchItem = new ItemIdentifier(EItemType.Original, itemID);

                // On failure the message is shown and the grid is not rebound.
                if (!X9Reserve.ManuallyReleaseItem(new ConnectionInfo(Globals.Globals.ConnectionString), searchItem))
                {
                    ShowMessage("Unable to release item " + PayorSequenceNum, searchItem);
                    return;
                }

                // After releasing we need to refresh the reserved status
                this.BindPagingGrid(); 

                // The grid is rebound before this message is raised.
                ShowMessage("Released item " + PayorSequenceNum, searchItem);
            }
        }

        /// <summary>
        /// Writes ProgressMessage as well, so the label and the completion text agree. Its
        /// non-empty CompletedMarkMessage is what upanelProgress_Load waits for.
        /// </summary>
        protected void MarkCompletedCallback(string msg)
        {
            lock (markLock)
            {
                ProgressMessage = msg;
                CompletedMarkMessage = msg;
            } // End of 'lock'
        }

        // Callback, called by thread, it is executed in our web thread, so don't block for long
        protected void MarkProgressCallback(string msg) 
        {
            // Shares markLock with EnableProgress and btnCancel_Click, so a reset or cancel is not
            // interleaved with this write.
            lock (markLock)
            {
                ProgressMessage = msg;
            } // End of 'lock'
        }
       
        /// <summary>
        /// EnableProgress(true) runs first so the flags are clean and ProcessingMark is true before
        /// the worker starts. The session and user ID are captured before Start because the worker
        /// reads them. The handler returns without waiting, leaving the timer to poll.
        /// </summary>
        protected void btnMark_Click(object sender, EventArgs e)
        {
            EnableProgress(true);
            markSession = base.Session;
            markUserID = GaltaVia.Globals.Globals.CurrentUser.UserID;

            System.Threading.Thread childProcess = new System.Threading.Thread(() =>
                {
                    MarkOrUnmarkAll(true, new MarkProgressDelegate(MarkProgressCallback), new MarkCompletedDelegate(MarkCompletedCallback));
                });

            childProcess.Start();
        }

        /// <summary>
        /// Same sequence as btnMark_Click, but runs MarkOrUnmarkAll with mark set to false.
        /// </summary>
        protected void btnUnMark_Click(object sender, EventArgs e)
        {
            EnableProgress(true);
            markSession = base.Session;
            markUserID = GaltaVia.Globals.Globals.CurrentUser.UserID;

            System.Threading.Thread childProcess = new System.Threading.Thread(() =>
            {
                MarkOrUnmarkAll(false, new MarkProgressDelegate(MarkProgressCallback), new MarkCompletedDelegate(MarkCompletedCallback));
            }); 


            childProcess.Start();
        }

        protected void btnCancel_Click(object sender, EventArgs e)
        {
            // Only sets the flag. The worker stops at its next per-item check, then reports
            // completion as usual.
            lock (markLock)
                CancelMark = true;
        }

        /// <summary>
        /// Runs on each timer tick. A completion message is shown once, then cleared by
        /// EnableProgress, and the grid is rebound. While a run is in progress without completion,
        /// the label shows the latest progress, or "Cancelled" once cancel is set. Once processing
        /// is off and no message remains, the progress UI is reset.
        /// </summary>
        protected void upanelProgress_Load(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(CompletedMarkMessage))
            {
                ShowMessage(CompletedMarkMessage);

                EnableProgress(false);

                this.RefreshData();
            }

            if (ProcessingMark && string.IsNullOrEmpty(CompletedMarkMessage))
            {
                string msg = CancelMark ? "Cancelled" : ProgressMessage;
                if (lblProgress.Text != msg)
                    lblProgress.Text = msg;
            }

            if (!ProcessingMark && string.IsNullOrEmpty(CompletedMarkMessage))
            {
                EnableProgress(false);
            }
        }

        /// <summary>
        /// Clears the cancel and completion values at both the start and the end of a run. The
        /// enabled flag switches the timer, the cancel button, ProcessingMark and the label
        /// together. Update re-renders the progress panel in the same response.
        /// </summary>
        private void EnableProgress(bool enabled)
        {
            lock (markLock)
            {
                CancelMark = false;
                CompletedMarkMessage = "";
                ProgressMessage = "Processing...";
                timerProgress.Enabled = enabled;
                btnCancel.Visible = enabled;
                ProcessingMark = enabled;
                lblProgress.Text = enabled ? ProgressMessage : "";
            } // End of 'lock'

            upanelProgress.Update();
        }

        /// <summary>
        /// Rebinds the current page with the stored drill values.
        /// </summary>
        protected void btnRefresh_RefreshButtonClicked(object sender, EventArgs e)
        {
            this.RefreshData();
        }
    }
}
