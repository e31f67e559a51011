/*
 * Shows returns research fields for one item in a FormView inside a collapsible panel, returns the
 * entered values, and sends the item's paper capture PDF as a download. DisplayReturnsResearch
 * stores the item in session under a ClientID key and the read-only flag in ViewState, resets the
 * panel and binds the form in edit mode. The panel's load-content event binds it again the same
 * way. The value getters prefer form input and fall back to the stored item. A click on the return
 * reference link is passed on through ReturnReferenceNumberClicked.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using System.IO;

public partial class ucItemReturnsResearch : UserControl
{
    #region Properties

    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    public string PayeeName { get { return frmReturnsResearch.GetTextBoxText("txtPayeeName") ?? ItemDetail?.PayeeName; } }

    public string MakerName { get { return frmReturnsResearch.GetTextBoxText("txtMakerName") ?? ItemDetail?.MakerName; } }

    /// <summary>
    /// The fallback is the stored date's default ToString form, not the text box format.
    /// </summary>
    public string DepositDate { get { return frmReturnsResearch.GetTextBoxText("txtDepositDate") ?? ItemDetail?.DepositDate?.ToString(); } }

    public string CheckDate { get { return frmReturnsResearch.GetTextBoxText("txtCheckDate") ?? ItemDetail?.CheckDate?.ToString(); } }

    public string ReturnStatus
    {
        get
        {
            DropDownList ddlReturnStatus = frmReturnsResearch.GetDropDownList("ddlReturnStatus");
            // The drop-down value is used only when the control exists and is visible. Otherwise
            // the stored ReturnStatusText is returned.
            if (ddlReturnStatus != null && ddlReturnStatus.Visible)
            {
                return ddlReturnStatus.SelectedValue;
            }

            return ItemDetail?.ReturnStatusText;
        }
    }

    public ItemDetail ItemDetail
    {
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    protected bool IsReadOnly
    {
        get { return ViewState["IsReadOnly"] == null ? false : (bool)ViewState["IsReadOnly"]; }
        set { ViewState["IsReadOnly"] = value; }
    }

    #endregion Properties

    #region Public Methods

    public void DisplayReturnsResearch(ItemDetail itemDetail, bool isReadOnly)
    {
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;

        this.ucAjaxCollapsiblePanel.ResetContent();
        ReloadReturnsResearch();
    }

    #endregion Public Methods

    #region EventHandlers

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadReturnsResearch();
    }

    protected void ddlReturnStatus_OnDataBinding(object sender, EventArgs e)
    {
        DropDownList ddlReturnStatus = (DropDownList)sender;

        // Rebuilds the list on every bind from the EReturnClearingStatus enum, so the options
        // always follow its members.
        var returnClearingStatuses = System.Enum.GetValues(typeof(EReturnClearingStatus));

        ddlReturnStatus.Items.Clear();
        // A blank first entry lets no status be selected; with a null value, ListItem.Value
        // returns its empty text.
        ddlReturnStatus.Items.Add(new ListItem(string.Empty, null));

        foreach (var status in returnClearingStatuses)
        {
            // Text and value are both the enum member's name.
            ddlReturnStatus.Items.Add(new ListItem(status.ToString(), status.ToString()));
        }
    }

    protected void DateField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.DateField_OnServerValidate(source, args);
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.SqlSafeField_OnServerValidate(source, args);
    }

    protected void lnkDownloadPaperCapturePdf_OnInit(object sender, EventArgs e)
    {
        // Registering the link as a postback control makes it do a full postback even inside an
        // UpdatePanel, which the file download needs. Without a ScriptManager the link already
        // does full postbacks.
        var scriptManager = ScriptManager.GetCurrent(Page);
        if (scriptManager != null)
        {
            scriptManager.RegisterPostBackControl((Control)sender);
        }
    }

    protected void lnkDownloadPaperCapturePdf_OnClick(object sender, EventArgs e)
    {
        try
        {
            // A null ItemDetail, a missing file or an unreadable path throws here and lands in the
            // general catch below.
            string filenameAndPath = Path.Combine(GaltaVia.Globals.PaperCaptureArchiveFolder, ItemDetail.PaperCaptureFileName);

            byte[] fileData = File.ReadAllBytes(filenameAndPath);

            Response.Clear();
            using (var filestream = new MemoryStream(fileData))
            {
                Response.ContentType = "application/pdf";
                // The attachment header makes the browser save the file under the stored file name
                // instead of showing it.
                Response.AddHeader("content-disposition", "attachment;filename=" + ItemDetail.PaperCaptureFileName);
                Response.Buffer = true;
                filestream.WriteTo(Response.OutputStream);
                // Response.End stops the request by throwing ThreadAbortException, so the catch
                // just below keeps a good download from being logged as an error.
                Response.End();
            }
        }
        catch (System.Threading.ThreadAbortException)
        {
            // If we do hit any page aborts, do nothing
        }
        catch (Exception ex)
        {
            string logMessage = "Error downloading Paper Capture File.";
            var logger = new DBLogger("Paper Capture");
            logger.LogErrorMessage(ex, logMessage);

            // The message is posted only when the page's master is an X9MasterPage; the error is
            // logged either way.
            X9MasterPage master = this.Page.Master as X9MasterPage;
            if (master != null)
            {
                master.PostMessage(logMessage);
            }
        }
    }

    public event EventHandler ReturnReferenceNumberClicked;

    protected void lnkReturnReferenceNumber_OnInit(object sender, EventArgs e)
    {
        var scriptManager = ScriptManager.GetCurrent(Page);
        if (scriptManager != null)
        {
            scriptManager.RegisterPostBackControl((Control)sender);
        }
    }

    protected void lnkReturnReferenceNumber_OnClick(object sender, EventArgs e)
    {
        // The null check means a click does nothing when no handler is attached.
        if (ReturnReferenceNumberClicked != null)
        {
            ReturnReferenceNumberClicked(this, EventArgs.Empty);
        }
    }

    #endregion EventHandlers

    #region Private Methods

    private void ReloadReturnsResearch()
    {
        try
        {
            if (frmReturnsResearch != null)
            {
                // A one-element list makes the FormView show exactly this item, bound in edit
                // mode.
                List<ItemDetail> entries = new List<ItemDetail>() { ItemDetail };

                frmReturnsResearch.DataSource = entries;
                frmReturnsResearch.ChangeMode(FormViewMode.Edit);
                frmReturnsResearch.DataBind();
            }
        }
        catch (Exception ex)
        {
            string logMessage = "Error loading check information.";
            var logger = new DBLogger("Item Detail");
            logger.LogErrorMessage(ex, logMessage);

            // The panel shows the error in place of the content.
            this.ucAjaxCollapsiblePanel.ShowError(logMessage);
        }
    }

    #endregion Private Methods
}
