/*
 * Shows research fields for one unmatched item in a FormView inside a collapsible panel and
 * controls when the deposit account number can be edited. DisplayUnmatchedResearch stores the item
 * in session under a ClientID key, keeps two read-only flags and two per-item flags in ViewState,
 * resets the panel and binds. ConfigureDepositAccountNumberEditing runs after each bind and again
 * in OnPreRender, so the edit button's click, which only sets a flag, changes the controls in the
 * same request. The value getters prefer form input over the stored item. The paper capture link
 * sends the item's PDF as a download.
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

public partial class ucItemUnmatchedResearch : UserControl
{
    #region Properties

    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    /// <summary>
    /// False until the edit button is clicked; a newly displayed item sets it back to false, and
    /// only this class can set it.
    /// </summary>
    public bool ForceAllowDepositAccountNumberEdit
    {
        get
        {
            return ViewState["ForceAllowDepositAccountNumberEdit"] != null
                && Convert.ToBoolean(ViewState["ForceAllowDepositAccountNumberEdit"]);
        }
        protected set
        {
            ViewState["ForceAllowDepositAccountNumberEdit"] = value;
        }
    }

    /// <summary>
    /// Set back to false whenever a new item is displayed.
    /// </summary>
    public bool RematchAttempted
    {
        get
        {
            return ViewState["RematchAttempted"] != null
                && Convert.ToBoolean(ViewState["RematchAttempted"]);
        }
        set
        {
            ViewState["RematchAttempted"] = value;
        }
    }

    public string PayorBusinessDate { get { return frmUnmatchedResearch.GetTextBoxText("txtPayorBusinessDate") ?? ItemDetail?.PayorBusinessDate?.ToString(); } }

    public string PayorSequenceNumber { get { return frmUnmatchedResearch.GetTextBoxText("txtPayorSequenceNum") ?? ItemDetail?.PayorSequenceNum; } }

    public string BofdSequenceNumber { get { return frmUnmatchedResearch.GetTextBoxText("txtBOFDSequenceNum") ?? ItemDetail?.BOFDSequenceNum; } }

    /// <summary>
    /// The fallback is the stored MatchAccountNumber.
    /// </summary>
    public string DepositAccountNumber { get { return frmUnmatchedResearch.GetTextBoxText("txtDepositAccountNumber") ?? ItemDetail?.MatchAccountNumber; } }

    public ItemDetail ItemDetail
    {
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    protected bool IsReadOnlyGeneral
    {
        get { return ViewState["IsReadOnlyGeneral"] == null ? false : (bool)ViewState["IsReadOnlyGeneral"]; }
        set { ViewState["IsReadOnlyGeneral"] = value; }
    }

    protected bool IsReadOnlyMatching
    {
        get { return ViewState["IsReadOnlyMatching"] == null ? false : (bool)ViewState["IsReadOnlyMatching"]; }
        set { ViewState["IsReadOnlyMatching"] = value; }
    }

    /// <summary>
    /// False when the form or button is missing; otherwise it shows the visibility most recently
    /// set by ConfigureDepositAccountNumberEditing.
    /// </summary>
    protected bool EditDepositAccountNumberButtonVisible
    {
        get
        {
            if (frmUnmatchedResearch == null)
            {
                return false;
            }

            var control = frmUnmatchedResearch.FindControl("btnEditDepositAccountNumber");
            if (control == null)
            {
                return false;
            }

            return control.Visible;
        }
    }

    #endregion Properties

    #region Public Methods

    public void DisplayUnmatchedResearch(ItemDetail itemDetail, bool isReadOnlyGeneral, bool isReadOnlyMatching)
    {
        ItemDetail = itemDetail;
        IsReadOnlyGeneral = isReadOnlyGeneral;
        IsReadOnlyMatching = isReadOnlyMatching;
        // Each new item starts with the account number locked.
        ForceAllowDepositAccountNumberEdit = false;
        RematchAttempted = false;

        this.ucAjaxCollapsiblePanel.ResetContent();
        ReloadUnmatchedResearch();
    }

    #endregion Public Methods

    #region EventHandlers

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // Runs after the postback event handlers, so a flag set by a click in this request is
        // applied before rendering.
        ConfigureDepositAccountNumberEditing();
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadUnmatchedResearch();
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.SqlSafeField_OnServerValidate(source, args);
    }

    protected void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.MicrField_OnServerValidate(source, args);
    }

    protected void DateField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.DateField_OnServerValidate(source, args);
    }

    protected void DepositAccountNum_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.DepositAccountNum_OnServerValidate(source, args);
    }

    protected void btnEditDepositAccountNumber_OnClick(object sender, EventArgs e)
    {
        // Only records the request; OnPreRender enables the text box and hides the button.
        ForceAllowDepositAccountNumberEdit = true;
    }

    protected void lnkDownloadPaperCapturePdf_OnInit(object sender, EventArgs e)
    {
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
                Response.AddHeader("content-disposition", "attachment;filename=" + ItemDetail.PaperCaptureFileName);
                Response.Buffer = true;
                filestream.WriteTo(Response.OutputStream);
                // Response.End stops the request by throwing ThreadAbortException, which the catch
                // below ignores so a finished download isn't logged as an error.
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

            // The message is posted only when the master is an X9MasterPage; the error is logged
            // either way.
            X9MasterPage master = this.Page.Master as X9MasterPage;
            if (master != null)
            {
                master.PostMessage(logMessage);
            }
        }
    }

    #endregion EventHandlers

    #region Private Methods

    private void ReloadUnmatchedResearch()
    {
        try
        {
            if (frmUnmatchedResearch != null)
            {
                List<ItemDetail> entries = new List<ItemDetail>() { ItemDetail };

                frmUnmatchedResearch.DataSource = entries;
                // The mode isn't changed here, so the FormView's current mode decides which
                // template is bound.
                frmUnmatchedResearch.DataBind();

                // Applied again after binding so the newly bound controls get the current edit
                // settings.
                ConfigureDepositAccountNumberEditing();
            }
        }
        catch (Exception ex)
        {
            string logMessage = "Error loading check information.";
            var logger = new DBLogger("Item Detail");
            logger.LogErrorMessage(ex, logMessage);

            this.ucAjaxCollapsiblePanel.ShowError(logMessage);
        }
    }

    private void ConfigureDepositAccountNumberEditing()
    {
        if (frmUnmatchedResearch == null)
        {
            return;
        }

        var txtDepositAccountNumber = frmUnmatchedResearch.FindControl("txtDepositAccountNumber") as TextBox;
        var btnEditDepositAccountNumber = frmUnmatchedResearch.FindControl("btnEditDepositAccountNumber") as Button;
        // Returns without changes if the template doesn't have both controls.
        if (txtDepositAccountNumber == null || btnEditDepositAccountNumber == null)
        {
            return;
        }

        // With no stored item the controls keep whatever state the template gave them.
        if (ItemDetail == null)
        {
            return;
        }

        // Allow rematching only if the item has matchtype of NoMicr or NoAcct
        bool allowRematch = ItemDetail.MatchType == MelsaRia.X9SQL.EMatchType.NoMicrNoAcct;

        // Configure whether to show the edit button or textbox
        if (IsReadOnlyGeneral)
        {
            // When general fields are read-only, the account number is locked and can't be
            // unlocked.
            txtDepositAccountNumber.Enabled = false;
            btnEditDepositAccountNumber.Visible = false;
        }
        else
        {
            // Otherwise the box starts locked, with the edit button shown, until
            // ForceAllowDepositAccountNumberEdit is set.
            txtDepositAccountNumber.Enabled = this.ForceAllowDepositAccountNumberEdit;
            btnEditDepositAccountNumber.Visible = !txtDepositAccountNumber.Enabled;

            // Example: when allowRematch is true and the button hasn't been clicked, the box stays
            // locked and the button is shown; after a click, the box is enabled and the button
            // hidden. When allowRematch is false, this branch enables the box and hides the button
            // at once.
            if (!allowRematch && btnEditDepositAccountNumber.Visible)
            {
                //The control has made it readonly by default, and we must undo that
                txtDepositAccountNumber.Enabled = true;
                btnEditDepositAccountNumber.Visible = false;
            }
        }
    }

    #endregion Private Methods
}
