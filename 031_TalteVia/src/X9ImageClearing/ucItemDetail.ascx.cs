/*
 * Shows one check item for review. DisplayItem stores the item's three IDs, its status and the
 * duplicates flag in view state, reserves the item, and then fills the return-status controls, the
 * detail form, the addendum grids and the image viewer. In one settings mode it also wires an
 * encrypted print link onto the parent's print button. Later postbacks rebuild the item from those
 * view-state IDs, so DisplayItem must run before AcceptChanges, ReleaseItem or NextItem.
 * AcceptChanges saves the status, reason and routing the user set, ReleaseItem drops the
 * reservation, and NextItem releases the current item and displays the next match. Errors are
 * logged and passed to the host through ControlErrorHandler.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using MelsaRia.Tools;

    public partial class ucItemDetail : System.Web.UI.UserControl
    {
        #region Properties
        /// <summary>
        /// Nullable status kept in view state so it survives postbacks. It is null when never set,
        /// and NextItem passes it back into DisplayItem for the next item.
        /// </summary>
        public EItemStatus? ItemStatus
        {
            get
            {
                if (ViewState["ItemStatus"] == null)
                    return null;
                else
                    return (EItemStatus)ViewState["ItemStatus"];
            }
            set
            {
                ViewState["ItemStatus"] = value;
            }
        }

        /// <summary>
        /// Defaults to false when view state holds no value.
        /// </summary>
        protected bool DuplicatesOnly
        {
            get
            {
                if (ViewState["Duplicates"] == null)
                    return false;
                else
                    return (bool)ViewState["Duplicates"];
            }
            set
            {
                ViewState["Duplicates"] = value;
            }
        }

        /// <summary>
        /// Rebuilt on each read by parsing the three view-state ID strings. If any of them is null
        /// or not a number, the parse throws and an empty ItemIdentifier is returned instead of the
        /// error.
        /// </summary>
        public ItemIdentifier ItemIdentifier
        {
            get
            {
                try
                {
                    return new ItemIdentifier(long.Parse(ItemID), long.Parse(ReturnItemID), long.Parse(CreditItemID));
                }
                catch
                {
                    return new ItemIdentifier();
                }
            }
        }

        /// <summary>
        /// Kept as a string in view state. DisplayItem fills it from the forward ID's AsNeg1 value,
        /// and LoadItemDetail uses it as its query value.
        /// </summary>
        public string ItemID
        {
            get
            {
                return ViewState["ItemID"] as string;
            }
            set
            {
                ViewState["ItemID"] = value;
            }
        }

        public string ReturnItemID
        {
            get
            {
                return ViewState["ReturnItemID"] as string;
            }
            set
            {
                ViewState["ReturnItemID"] = value;
            }
        }

        public string CreditItemID
        {
            get
            {
                return ViewState["CreditItemID"] as string;
            }
            set
            {
                ViewState["CreditItemID"] = value;
            }
        }

        /// <summary>
        /// Defaults to 0 when no page index has been stored.
        /// </summary>
        protected int CurrentPdfPageIndex
        {
            get
            {
                if (ViewState["CurrentPdfPageIndex"] == null)
                    return 0;
                else
                    return (int)ViewState["CurrentPdfPageIndex"];
            }
            set
            {
                ViewState["CurrentPdfPageIndex"] = value;
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// Raised by ShowMessage, and re-raised for errors coming from the image viewer, so the
        /// hosting page receives the message text.
        /// </summary>
        public event Globals.ControlErrorEventHandler ControlErrorHandler;
        #endregion
        #region Private Methods
        /// <summary>
        /// Logs the text under the current user and item, together with the exception when one is
        /// given, then hands the same text to ControlErrorHandler. exceptionOnScreen appends the
        /// exception's message and so needs exIn to be non-null; otherwise the null dereference
        /// lands in the catch, which only logs.
        /// </summary>
        private void ShowMessage(String messageIn, Exception exIn = null, bool exceptionOnScreen = false)
        {
            DBLogger l = new DBLogger("Screen Message");
            l.UserID = Globals.CurrentUser.UserID;
            String Message = messageIn;
            try
            {
                l.AuditType = EAuditType.General;
                l.Item = ItemIdentifier;  //save for later when page is no longer available for reference.
                if (exceptionOnScreen)
                {
                    Message = messageIn + " " + exIn.Message;
                }
                if (exIn != null)
                {
                    l.LogErrorMessage(exIn, Message);
                }
                else
                {
                    l.LogInformationMessage(EAuditType.General, Message);
                }
                if (ControlErrorHandler != null)
                {
                    ControlErrorEventArgs CEEA = new ControlErrorEventArgs(Message);
                    ControlErrorHandler(this, CEEA);
                }
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, Message);
            }
        }
        #endregion
        #region Page Events
        protected void Page_Load(object sender, EventArgs e)
        {
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// Overload that passes false for duplicatesOnly.
        /// </summary>
        public void DisplayItem(ItemIdentifier iid, EItemStatus? status = null)
        {
            DisplayItem(iid, status, false);
        }

        /// <summary>
        /// The IDs go into view state first because LoadItemDetail and later postbacks read them
        /// back from there. A failed reservation only shows who holds the item; loading continues.
        /// The image viewer must be filled before the print setup, which reads its front and rear
        /// image URLs. Any exception, including a missing print button, is reported through
        /// ShowMessage.
        /// </summary>
        public void DisplayItem(ItemIdentifier iid, EItemStatus? status, bool duplicatesOnly)
        {
            try
            {
                DBLogger dbl = new DBLogger();
                dbl.Item = iid;
                ItemID = iid.ForwardItemIDAsNeg1.ToString();
                ReturnItemID = iid.ReturnItemIDAsNeg1.ToString();
                CreditItemID = iid.CreditItemIDAsNeg1.ToString();
                ItemStatus = status;
                DuplicatesOnly = duplicatesOnly;
                ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);
                if (!X9Reserve.ReserveItem(ci, iid))
                {
                    ShowMessage("Item is currently reserved by " + X9Reserve.GetReservationUserName(ci, iid));
                }
                LoadReturnInfo(iid);
                ItemDetail itemDetail = LoadItemDetail(iid);
                LoadEndorsementTrail(iid);
                this.ucItemImageView.DisplayImages(iid.ForwardItemIDAsNeg1, iid.ReturnItemIDAsNeg1, iid.CreditItemIDAsNeg1);

                // Only in this mode is the parent's print button wired. The host page must contain
                // a Button with ID btnPrint, or the throw below ends the setup with an error
                // message.
                if (X9Settings.X9Returns_InForwards_OutReturns)
                {
                    Button btnPrint = Parent.FindControl("btnPrint") as Button;
                    if (btnPrint == null)
                        throw new Exception("Unable to setup print button");
                    // Print is enabled only when the detail row and both image URLs exist;
                    // otherwise the button is disabled and both URLs are logged with a warning.
                    if (itemDetail != null && !String.IsNullOrEmpty(this.ucItemImageView.FrontImageUrl)
                        && !String.IsNullOrEmpty(this.ucItemImageView.RearImageUrl))
                    {
                        // The label and both URLs are encrypted with the EncryptPassword app
                        // setting, then URL-encoded so the cipher text can travel as the label,
                        // front and rear query values of ImagePrint.aspx.
                        SymetricEncryption se = new SymetricEncryption(System.Configuration.ConfigurationManager.AppSettings["EncryptPassword"]);
                        string sLabel = se.Encrypt(string.Format("File: {0}<br/>Cash Letter: {1}<br/>Bundle: {2}<br/>Item Sequence #: {3}"
                                , itemDetail.FileName, itemDetail.CLID, itemDetail.BundleID, itemDetail.SequenceNum));
                        string sFront = se.Encrypt(this.ucItemImageView.FrontImageUrl);
                        string sRear = se.Encrypt(this.ucItemImageView.RearImageUrl);
                        string encryptedQuery = string.Format("label={0}&front={1}&rear={2}", Server.UrlEncode(sLabel), Server.UrlEncode(sFront), Server.UrlEncode(sRear));
                        // The base address is rebuilt from the current request's scheme, host and
                        // port, so the print page opens on the same server. The trailing return
                        // false keeps the button from posting back.
                        UriBuilder ub = new UriBuilder(Request.Url.Scheme, Request.Url.Host, Request.Url.Port);
                        btnPrint.OnClientClick = String.Format("javascript:window.open('{0}/ImagePrint.aspx?{1}','',''); return false", ub, encryptedQuery);
                    }
                    else
                    {
                        btnPrint.Enabled = false;
                        dbl.TechyInfo = String.Format("FrontImageUrl:{0} RearImageUrl:{1}", this.ucItemImageView.FrontImageUrl, this.ucItemImageView.RearImageUrl);
                        dbl.ForceTechyInfo = true;
                        dbl.LogWarningMessage("Disabled print button");
                    }
                }
            }
            catch (Exception exc)
            {
                ShowMessage("Error displaying item", exc);
            }
        }

        /// <summary>
        /// Filters on the first positive ID in the order forward, return, credit; for example,
        /// forward 0 and return 57 filter on ReturnItemID "57". It reads the ItemID, ReturnItemID
        /// and CreditItemID view-state strings, so DisplayItem must set them first. If no ID is
        /// positive, no criterion is added. Forward items also fetch the return reason, payor
        /// addendum, BOFD sequence and file fields. The result is bound to frmDetailView, and the
        /// first row is returned, or null when nothing came back.
        /// </summary>
        private ItemDetail LoadItemDetail(ItemIdentifier iid)
        {
            DBLogger dbl = new DBLogger();
            dbl.Item = iid;
            X9Query x9Query = Globals.NewX9Query();
            QueryOptions qo = new QueryOptions();
            qo.Top = 1;
            qo.QueryRows = EQueryRows.All;
            List<ItemDetailCriteria> lstItemCriteria = new List<ItemDetailCriteria>();
            if (iid.ForwardItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.ItemID, ItemID.ToString(), EFieldOrder.NoOrder));
            else if (iid.ReturnItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.ReturnItemID, ReturnItemID.ToString(), EFieldOrder.NoOrder));
            else if (iid.CreditItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.CreditItemID, CreditItemID.ToString(), EFieldOrder.NoOrder));
            List<EItemDetailField> lstItemDetailFields = new List<EItemDetailField>()
                {
                    EItemDetailField.ReturnItemID,
                    EItemDetailField.ItemID,
                    EItemDetailField.FileName,
                    EItemDetailField.AccountDefaultinfo,
                    EItemDetailField.RecordedDateTime,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.FileURL,
                    EItemDetailField.VendorIdentifier,
                    EItemDetailField.OnUs,
                    EItemDetailField.ItemAmount,
                    EItemDetailField.LastUpdated,
                    EItemDetailField.AuditUserName,
                    EItemDetailField.IsPaperCapture,
                    EItemDetailField.PayeeName,
                    EItemDetailField.BundleID,
                    EItemDetailField.CLID,
                    EItemDetailField.SequenceNum,
                    EItemDetailField.VendorIdentifier,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.CheckDigit,
                    EItemDetailField.EPC,
                    EItemDetailField.AuxOnUs,
                    EItemDetailField.CheckDigit,
                    EItemDetailField.AccountNum,
                    EItemDetailField.EPC,
                    EItemDetailField.OnUs,
                    EItemDetailField.PayorRoutingNum,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.CLID,
                    EItemDetailField.BundleID
                };
            if (iid.ItemType == EItemType.ForwardItem)
            {
                lstItemDetailFields.Add(EItemDetailField.ReturnReasonChar);
                lstItemDetailFields.Add(EItemDetailField.PayorAddendumCID);
                lstItemDetailFields.Add(EItemDetailField.BOFDSequenceNum);
                lstItemDetailFields.Add(EItemDetailField.FileID);
            }
            qo.AuditType = EAuditType.Navigation;
            List<ItemDetail> itemDetails = x9Query.GetItemDetailP(qo, lstItemCriteria, lstItemDetailFields, iid.ItemType, iid.ItemType == EItemType.ForwardItem);
            frmDetailView.DataSource = itemDetails;
            frmDetailView.DataBind();

            // disable return info if not enabled for this customer
            if (!Globals.Item25ReturnMode)
                this.pnlReturnInfo.Visible = false;

            if (itemDetails != null && itemDetails.Count > 0)
                return itemDetails[0];
            else
                return null;
        }

        /// <summary>
        /// Puts the return controls into a disabled Returned state with an empty routing number. It
        /// is used when the item's row is not found exactly once.
        /// </summary>
        private void DisableReturnInfo()
        {
            btnStatus.Value = "Returned";
            btnStatus.Disabled = true;
            ddlReturnReason.Enabled = false;
            txtRouting.Value = "";
            txtRouting.Disabled = true;
        }

        /// <summary>
        /// Queries with the same ID precedence as LoadItemDetail, but from the identifier's AsNeg1
        /// values rather than view state, and always passes true for the final query flag. Any
        /// count other than one row disables the controls and shows a message. Otherwise the status
        /// button, hidden flag, reason list and routing box are filled from the row, made editable
        /// only when the item is marked for return, and tied to page script through their client
        /// IDs.
        /// </summary>
        private void LoadReturnInfo(ItemIdentifier iid)
        {
            ItemDetail itemDetail = null;
            X9Query x9Query = Globals.NewX9Query();
            QueryOptions qo = new QueryOptions();
            qo.Top = 1;
            List<ItemDetailCriteria> lstItemCriteria = new List<ItemDetailCriteria>();
            if (iid.ForwardItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.ItemID, iid.ForwardItemIDAsNeg1.ToString(), EFieldOrder.NoOrder));
            else if (iid.ReturnItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.ReturnItemID, iid.ReturnItemIDAsNeg1.ToString(), EFieldOrder.NoOrder));
            else if (iid.CreditItemID > 0)
                lstItemCriteria.Add(new ItemDetailCriteria(EItemDetailField.CreditItemID, iid.CreditItemIDAsNeg1.ToString(), EFieldOrder.NoOrder));
            List<EItemDetailField> lstItemDetailFields = new List<EItemDetailField>()
                {
                    EItemDetailField.ReturnItemID,
                    EItemDetailField.ItemID,
                    EItemDetailField.FileName,
                    EItemDetailField.AccountDefaultinfo,
                    EItemDetailField.RecordedDateTime,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.FileURL,
                    EItemDetailField.VendorIdentifier,
                    EItemDetailField.OnUs,
                    EItemDetailField.ItemAmount,
                    EItemDetailField.LastUpdated,
                    EItemDetailField.AuditUserName,
                    EItemDetailField.IsPaperCapture,
                    EItemDetailField.PayeeName,
                    EItemDetailField.BundleID,
                    EItemDetailField.CLID,
                    EItemDetailField.SequenceNum,
                    EItemDetailField.VendorIdentifier,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.CheckDigit,
                    EItemDetailField.EPC,
                    EItemDetailField.AuxOnUs,
                    EItemDetailField.CheckDigit,
                    EItemDetailField.AccountNum,
                    EItemDetailField.EPC,
                    EItemDetailField.OnUs,
                    EItemDetailField.FileID,
                    EItemDetailField.PayorRoutingNum,
                    EItemDetailField.RoutingNum,
                    EItemDetailField.CLID,
                    EItemDetailField.BundleID,
                    // what the return info below reads
                    EItemDetailField.ItemStatus,
                    EItemDetailField.ReturnReasonChar,
                    EItemDetailField.ReturnRoutingNum
                };

            qo.AuditType = EAuditType.Navigation;
            List<ItemDetail> itemDetails = x9Query.GetItemDetailP(qo, lstItemCriteria, lstItemDetailFields, iid.ItemType, true);
            if (itemDetails.Count == 1)
                itemDetail = itemDetails[0];
            else
            {
                DisableReturnInfo();
                ShowMessage("Returned item not found.");
                return;
            }

            // Reset to enabled because DisableReturnInfo may have left them disabled; the status
            // branch below narrows this again.
            btnStatus.Disabled = false;
            ddlReturnReason.Enabled = true;
            txtRouting.Disabled = false;

            EItemStatus status = (EItemStatus)itemDetail.ItemStatus;
            // ItemID.Value throws if the row has no forward ID. The value is passed to ValidateRow
            // below.
            long x9id = itemDetail.ItemID.Value;
            btnStatus.Value = Globals.ItemStatusText(itemDetail.ItemStatus);
            // AcceptChanges reads this flag, not the button text: "1" saves Marked For Return and
            // "0" saves Presented.
            hdnStatus.Value = itemDetail.ItemStatus == EItemStatus.MarkedForReturn ? "1" : "0";
            ddlReturnReason.DataTextField = "ReturnText";
            ddlReturnReason.DataValueField = "ReturnCode";
            ddlReturnReason.DataSource = Globals.ReturnReasons;
            ddlReturnReason.DataBind();
            // A blank or null reason code leaves the list on its first entry. Any other code must
            // match a ReturnCode in Globals.ReturnReasons, or setting SelectedValue throws.
            if (itemDetail.ReturnReasonChar != " " && itemDetail.ReturnReasonChar != null)
                ddlReturnReason.SelectedValue = itemDetail.ReturnReasonChar;

            txtRouting.Value = String.IsNullOrEmpty(itemDetail.ReturnRoutingNum) ? "" : itemDetail.ReturnRoutingNum;

            // Only items marked for return can edit their reason and routing.
            if (status == EItemStatus.MarkedForReturn)
            {
                btnStatus.Attributes.Add("class", "ButtonMarked");

                // format Return Reason field
                if (ddlReturnReason.SelectedIndex == 0)
                {
                    ddlReturnReason.CssClass = "invalidElement";
                    imgReasonError.ImageUrl = "../Images/errorIcon.gif";
                }
                else
                {
                    ddlReturnReason.CssClass = "validElement";
                    imgReasonError.ImageUrl = "../Images/Clear.gif";
                }
                ddlReturnReason.Enabled = true;

                // format Return Routing field
                txtRouting.Disabled = false;
            }
            else
            {
                ddlReturnReason.Enabled = false;
                txtRouting.Disabled = true;
                // Every status other than MarkedForReturn and Presented gets the Returned style.
                if (status == EItemStatus.Presented)
                {
                    btnStatus.Attributes.Add("class", "ButtonPresented");
                }
                else
                {
                    btnStatus.Attributes.Add("class", "ButtonReturned");
                }
            }

            // Super-user rights and the WaitingReview state are passed to ChangeStatusLabel as the
            // strings "True" or "False".
            bool isSuperUser = Globals.IsSuperUser();
            bool bReturnIsApproved = itemDetail.ItemStatus == EItemStatus.WaitingReview;
            // The client script works on the hidden flag, the button, the reason list, the routing
            // box and both error icons, located by their client IDs.
            btnStatus.Attributes.Add("onclick", "ChangeStatusLabel('" +
                                                hdnStatus.ClientID.ToString() + "', '" +
                                                btnStatus.ClientID.ToString() + "', '" +
                                                ddlReturnReason.ClientID.ToString() + "', '" +
                                                txtRouting.ClientID.ToString() + "', '" +
                                                imgReasonError.ClientID + "', '" +
                                                imgRoutingError.ClientID + "', '" +
                                                isSuperUser.ToString() + "', '', '" +
                                                bReturnIsApproved.ToString() + "');");
            txtRouting.Attributes.Add("onkeydown", @"return KeyPress(event, " +
                                                    ddlReturnReason.ClientID.ToString() + "); return false;");
            // Both blur handlers call ValidateRow with the item ID and the same control IDs. The
            // sixth argument is 0 for the reason list and 1 for the routing box.
            ddlReturnReason.Attributes.Add("onblur", "ValidateRow('" + x9id.ToString() + "', '" +
                                                ddlReturnReason.ClientID.ToString() + "', '" +
                                                txtRouting.ClientID.ToString() + "', '" +
                                                imgReasonError.ClientID + "', '" +
                                                imgRoutingError.ClientID + "', 0, true );");
            txtRouting.Attributes.Add("onblur", "ValidateRow('" + x9id.ToString() + "', '" +
                                                ddlReturnReason.ClientID.ToString() + "', '" +
                                                txtRouting.ClientID.ToString() + "', '" +
                                                imgReasonError.ClientID + "', '" +
                                                imgRoutingError.ClientID + "', 1, true );");
        }

        /// <summary>
        /// Credit items hide the addendum panel. Forward items fill the two grids with Addendum A
        /// and C records. Anything else gets Return Addendum A and D records looked up by
        /// ReturnItemID, reusing the same labels and grids. An identifier with no positive ID also
        /// takes that last branch.
        /// </summary>
        protected void LoadEndorsementTrail( ItemIdentifier iid)
        {
            X9Query x9Query = Globals.NewX9Query();
            if (iid.CreditItemID > 0)
            {
                // no need to display Addendum for credit items
                pnlEndorsements.Visible = false;
            }
            else if (iid.ForwardItemID > 0)
            {
                pnlEndorsements.Visible = true;
                lblAddendumA.Text = "Addendum A Records";
                List<AddendumADetail> endorsements = x9Query.GetAddendumADetail(iid.ForwardItemID); 
                gvwRecordA.DataSource = endorsements;
                gvwRecordA.DataBind();
                lblAddendumCD.Text = "Addendum C Records";
                List<AddendumCDetail> lstAddendumCDetails = x9Query.GetAddendumCDetail(iid.ForwardItemID);
                gvwRecordCD.DataSource = lstAddendumCDetails;
                gvwRecordCD.DataBind();
            }
            else
            {
                pnlEndorsements.Visible = true;
                lblAddendumA.Text = "Return Addendum A Records";
                List<ReturnAddendumADetail> endorsements = x9Query.GetReturnAddendumADetail(iid.ReturnItemID);
                gvwRecordA.DataSource = endorsements;
                gvwRecordA.DataBind();
                lblAddendumCD.Text = "Return Addendum D Records";
                List<ReturnAddendumDDetail> lstReturnAddendumDetails = x9Query.GetReturnAddendumDDetail(iid.ReturnItemID);
                gvwRecordCD.DataSource = lstReturnAddendumDetails;
                gvwRecordCD.DataBind();
            }
        }

        /// <summary>
        /// Saves only in X9Returns_InForwards_OutReturns mode for originating items; any other case does nothing.
        /// Status comes from the hidden flag, not the button text. A missing ID in view state fails
        /// long.Parse and is reported as a save error.
        /// </summary>
        public bool AcceptChanges()
        {
            try
            {
                string newStatus = btnStatus.Value;
                
                ItemIdentifier iid = new ItemIdentifier();
                // All three IDs are parsed from view state, so each must hold a number written by
                // DisplayItem.
                iid.ForwardItemID = long.Parse(ItemID);
                iid.ReturnItemID = long.Parse(ReturnItemID);
                iid.CreditItemID = long.Parse(CreditItemID);
                
                ItemUpdate itemUpdate = new ItemUpdate();
                if (X9Settings.X9Returns_InForwards_OutReturns && iid.ItemType == EItemType.ForwardItem)
                {
                    // The status string comes from the hidden flag that LoadReturnInfo sets and
                    // that is passed to the client status script.
                    string status = this.hdnStatus.Value == "1" ? "Marked For Return" : "Presented";
                    string sRouting = this.txtRouting.Value;
                    // UpdateItemAll2 logs why an update is refused (a bad routing number) and answers false.
                    if (itemUpdate.UpdateItemAll2(iid, status, this.ddlReturnReason.SelectedValue, sRouting))
                        return true;
                    ShowMessage("Error saving changes.");
                    return false;
                }
                // Items outside the saving case count as accepted, so callers treat them as a
                // success.
                return true;
            }
            catch (Exception ex)
            {
                ShowMessage("Error saving changes.", ex);
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the identifier from view state and frees its reservation. A parse or release
        /// failure is shown as an error.
        /// </summary>
        public void ReleaseItem()
        {
            try
            {
                ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);

                ItemIdentifier iid = new ItemIdentifier();
                iid.ForwardItemID = long.Parse(ItemID);
                iid.ReturnItemID = long.Parse(ReturnItemID);
                iid.CreditItemID = long.Parse(CreditItemID);
                X9Reserve.ReleaseItem(ci, iid);
            }
            catch (Exception ex)
            {
                ShowMessage("Error releasing item.", ex);
            }
        }

        /// <summary>
        /// Releases the current item, then searches with the given filters, where status Verify is
        /// sent as no status filter. The next item is shown with the status and duplicates flag
        /// already in view state, not the status and duplicatesOnly passed here.
        /// </summary>
        public void NextItem(EItemStatus? status, long? fileID, DateTime? day, int? itemCategoryID, bool duplicatesOnly, bool saved)
        {
            try
            {
                ConnectionInfo ci = new ConnectionInfo(Globals.ConnectionString);
                // The X9Item starts from this.ItemIdentifier, so an unreadable view-state ID gives
                // an empty identifier rather than an exception.
                X9Item x9Item = new X9Item(ci, this.ItemIdentifier);
                x9Item.Release();

                ReviewCriteria rc = new ReviewCriteria();
                rc.ItemStatus = status == EItemStatus.Verify ? null : status;
                rc.Reservation = EReservation.NoRequirement;
                rc.FileID = fileID;
                rc.Day = day;
                rc.ItemCategoryID = itemCategoryID;
                rc.DuplicatesOnly = duplicatesOnly;
                if (x9Item.Next(rc))
                    DisplayItem(x9Item.ItemIdentifier, this.ItemStatus, this.DuplicatesOnly);
                else
                    ShowMessage("Unable to move to next item");
            }
            catch (Exception ex)
            {
                ShowMessage("Error moving to next item", ex);
            }
        }

        public void PrintItem()
        {
        }
        #endregion
        #region Control Events
        /// <summary>
        /// Passes errors from the image viewer on to this control's host, with this control as the
        /// sender.
        /// </summary>
        protected void ucItemImageView_OnControlErrorHandler(Object sender, ControlErrorEventArgs CEEA)
        {
            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, CEEA);
            }
        }
        #endregion

    }
