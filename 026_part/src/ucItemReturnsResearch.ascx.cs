/*
 * Shows and edits the return-research fields of one item inside a collapsible panel.
 * DisplayReturnsResearch stores the item in session and the read-only flag in view state, then
 * binds the item to a form view in edit mode; the panel's load-content event rebinds it the same
 * way. The public properties read the form's controls first and fall back to the stored item, so
 * callers get edited values while the form is rendered. Link clicks either stream the item's paper
 * capture PDF or are relayed through ReturnReferenceNumberClicked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucItemReturnsResearch : UserControl
{
    #region Public Events

    public event EventHandler ReturnReferenceNumberClicked;

    #endregion

    #region Public Properties

    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    public string PayeeName
    {
        get
        {
            // A value from the form wins; when the lookup yields null the stored item's value is
            // used, and null is returned when there is no item either.
            var txtPayeeName = frmReturnsResearch.GetTextBoxText("txtPayeeName");
            if (txtPayeeName != null) return txtPayeeName;
            return ItemDetail != null ? ItemDetail.PayeeName : null;
        }
        set { frmReturnsResearch.SetTextBoxText("txtPayeeName", value); }
    }

    public string MakerName
    {
        get
        {
            var txtMakerName = frmReturnsResearch.GetTextBoxText("txtMakerName");
            if (txtMakerName != null) return txtMakerName;
            return ItemDetail != null ? ItemDetail.MakerName : null;
        }
        set { frmReturnsResearch.SetTextBoxText("txtMakerName", value); }
    }

    public string DepositDate
    {
        get
        {
            var txtDepositDate = frmReturnsResearch.GetTextBoxText("txtDepositDate");
            if (txtDepositDate != null) return txtDepositDate;
            // Either a missing item or a missing date gives null; otherwise the date's default
            // string form is returned.
            return ItemDetail != null ? ItemDetail.DepositDate == null ? null : ItemDetail.DepositDate.Value.ToString() : null;
        }
        set { frmReturnsResearch.SetTextBoxText("txtDepositDate", value); }
    }

    public string CheckDate
    {
        get
        {
            var txtCheckDate = frmReturnsResearch.GetTextBoxText("txtCheckDate");
            if (txtCheckDate != null) return txtCheckDate;
            return ItemDetail != null ? ItemDetail.CheckDate == null ? null : ItemDetail.CheckDate.Value.ToString() : null;
        }
        set { frmReturnsResearch.SetTextBoxText("txtCheckDate", value); }
    }

    public string ReturnStatus
    {
        get
        {
            var ddlReturnStatus = frmReturnsResearch.GetDropDownList("ddlReturnStatus");
            // A hidden drop-down is ignored, so the stored status text is returned instead of its
            // selection.
            if (ddlReturnStatus != null && ddlReturnStatus.Visible) return ddlReturnStatus.SelectedValue;
            return ItemDetail != null ? ItemDetail.ReturnStatusText : null;
        }
    }

    public string ReturnReason
    {
        get
        {
            var ddlReturnReasons = frmReturnsResearch.GetDropDownList("ddlReturnReasons");
            if (ddlReturnReasons != null && ddlReturnReasons.Visible) return ddlReturnReasons.SelectedValue;
            return ItemDetail != null ? ItemDetail.ReturnReasonChar : null;
        }
    }

    public string ReturnRoutingNum
    {
        get
        {
            var txtReturnRoutingNum = frmReturnsResearch.GetTextBoxText("txtReturnRoutingNum");
            if (txtReturnRoutingNum != null) return txtReturnRoutingNum;
            return ItemDetail != null ? ItemDetail.ReturnRoutingNum : null;
        }
    }

    public ItemDetail ItemDetail
    {
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    protected bool IsReadOnly
    {
        // A missing view-state entry reads as false, so the control counts as editable until the
        // flag is set.
        get { return (ViewState["IsReadOnly"] != null) && (bool)ViewState["IsReadOnly"]; }
        set { ViewState["IsReadOnly"] = value; }
    }

#endregion

    #region Public Methods

    public void DisplayReturnsResearch(ItemDetail itemDetail, bool isReadOnly)
    {
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;

        ucAjaxCollapsiblePanel.ResetContent();
        // The form is rebound here as well as on the panel's load-content event, so it reflects
        // the new item within this request.
        ReloadReturnsResearch();
    }

    #endregion

    #region Events

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadReturnsResearch();
    }

    protected void ddlReturnStatus_OnDataBinding(object sender, EventArgs e)
    {
        var dropDownList = (DropDownList)sender;
        var enumValues = Enum.GetValues(typeof(EReturnClearingStatus));

        // Clearing first keeps repeated bindings from stacking duplicate entries; the blank first
        // item stands for no status, followed by one entry per EReturnClearingStatus member with
        // its name as both text and value.
        dropDownList.Items.Clear();
        dropDownList.Items.Add(new ListItem(string.Empty, null));

        foreach (var enumValue in enumValues)
        {
            dropDownList.Items.Add(new ListItem(enumValue.ToString(), enumValue.ToString()));
        }
    }

    protected void ddlReturnReasons_OnDataBinding(object sender, EventArgs e)
    {
        var dropDownList = (DropDownList)sender;

        // Only the source and field names are set here; the list takes its items from
        // Globals.ReturnReasons, each read through ReturnText and Key, as its binding continues.
        dropDownList.DataTextField = "ReturnText";
        dropDownList.DataValueField = "Key";
        dropDownList.DataSource = Globals.ReturnReasons;
    }

    protected void DateField_OnServerValidate(object source, System.Web.UI.WebControls.ServerValidateEventArgs args)
    {
        Validation.DateField_OnServerValidate(source, args);
    }

    protected void SqlSafeField_OnServerValidate(object source, System.Web.UI.WebControls.ServerValidateEventArgs args)
    {
        Validation.SqlSafeField_OnServerValidate(source, args);
    }

    protected void lnkDownloadPaperCapturePdf_OnInit(object sender, EventArgs e)
    {
        // A file download cannot be delivered through an asynchronous partial update, so the link
        // is registered for full postbacks.
        var scriptManager = ScriptManager.GetCurrent(Page);
        if (scriptManager != null)
            scriptManager.RegisterPostBackControl((Control)sender);
    }

    protected void lnkDownloadPaperCapturePdf_OnClick(object sender, EventArgs e)
    {
        try
        {
            var fullFileName = Path.Combine(Globals.PaperCaptureArchiveFolder, ItemDetail.PaperCaptureFileName);
            // The whole file is read into memory; a missing file or bad path ends in the general
            // handler below.
            var bytes = File.ReadAllBytes(fullFileName);

            // Clearing drops any page output already buffered, so the response holds only the PDF
            // bytes.
            Response.Clear();

            using (MemoryStream ms = new MemoryStream(bytes))
            {
                Response.ContentType = "application/pdf";
                Response.AddHeader("content-disposition", "attachment;filename=" + ItemDetail.PaperCaptureFileName);
                Response.Buffer = true;

                ms.WriteTo(Response.OutputStream);

                // Response.End stops the request by throwing ThreadAbortException, which the first
                // catch swallows so a successful download is not logged as an error.
                Response.End();
            }
        }
        catch (ThreadAbortException)
        {
            // Ignore exception.
        }
        catch (Exception exception)
        {
            const string defaultErrorMessage = "Error downloading Paper Capture File.";
            var sqlLogger = new DBLogger("Paper Capture");
            sqlLogger.LogErrorMessage(exception, defaultErrorMessage);

            var masterPage = Page.Master as X9MasterPage;
            // The message is posted only when the page uses X9MasterPage; otherwise the error is
            // just logged.
            if (masterPage != null) masterPage.PostMessage(defaultErrorMessage);
        }
    }

    protected void lnkReturnReferenceNumber_OnInit(object sender, EventArgs e)
    {
        var scriptManager = ScriptManager.GetCurrent(Page);
        if (scriptManager != null)
            scriptManager.RegisterPostBackControl((Control)sender);
    }

    protected void lnkReturnReferenceNumber_OnClick(object sender, EventArgs e)
    {
        if (ReturnReferenceNumberClicked != null)
            ReturnReferenceNumberClicked(this, EventArgs.Empty);
    }

    #endregion

    #region Methods

    private void ReloadReturnsResearch()
    {
        try
        {
            if (frmReturnsResearch != null)
            {
                var pagedList = new List<ItemDetail>() { ItemDetail };

                frmReturnsResearch.DataSource = pagedList;
                // Edit mode is set before binding so the form renders its edit template on this
                // bind.
                frmReturnsResearch.ChangeMode(FormViewMode.Edit);
                frmReturnsResearch.DataBind();
            }
        }
        catch (Exception exception)
        {
            const string defaultErrorMessage = "Error loading check information.";
            var sqlLogger = new DBLogger("Item Detail");
            sqlLogger.LogErrorMessage(exception, defaultErrorMessage);

            ucAjaxCollapsiblePanel.ShowError(defaultErrorMessage);
        }
    }

    #endregion
}
