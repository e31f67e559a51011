/*
 * Shows one item's unmatched-research details in a data-bound form inside a collapsible panel. It
 * lets the user edit the deposit account number under set rules and download the item's paper
 * capture PDF. The item is kept in session, while the read-only flags and the edit override live
 * in view state. DisplayUnmatchedResearch stores these values, resets the panel and binds the
 * form; the panel's load-content event rebinds it, and OnPreRender reapplies the editing rules
 * after click handlers have run.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using System.Data.SqlClient;
using System.IO;

public partial class ucItemUnmatchedResearch : System.Web.UI.UserControl
{
    protected System.Web.Profile.DefaultProfile Profile
    {
        get { return (System.Web.Profile.DefaultProfile)this.Context.Profile; }
    }

    protected X9Web.global_asax ApplicationInstance
    {
        get { return (X9Web.global_asax)this.Context.ApplicationInstance; }
    }

    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    public bool ForceAllowDepositAccountNumberEdit
    {
        // Reads as false when never set. The edit button sets it to true, and
        // DisplayUnmatchedResearch clears it for each new item.
        get { return ViewState["ForceAllowDepositAccountNumberEdit"] != null && Convert.ToBoolean(ViewState["ForceAllowDepositAccountNumberEdit"]); }
        protected set { ViewState["ForceAllowDepositAccountNumberEdit"] = value; }
    }

    public bool RematchAttempted
    {
        // Reads as false when never set; DisplayUnmatchedResearch resets it whenever a new item is
        // shown.
        get { return ViewState["RematchAttempted"] != null && Convert.ToBoolean(ViewState["RematchAttempted"]); }
        set { ViewState["RematchAttempted"] = value; }
    }

    /* Values (Input and Preview) */

    public string PayorBusinessDate
    {
        // Because ?? only replaces null, any non-null string from the form, even an empty one,
        // wins over the stored item. With no item stored, the result is null.
        get { return frmUnmatchedResearch.GetTextBoxText("txtPayorBusinessDate") ?? (ItemDetail != null ? (ItemDetail.PayorBusinessDate == null ? null : ItemDetail.PayorBusinessDate.Value.ToString()) : null); }
    }

    public string PayorSequenceNumber
    {
        get { return frmUnmatchedResearch.GetTextBoxText("txtPayorSequenceNum") ?? (ItemDetail != null ? ItemDetail.PayorSequenceNum : null); }
    }

    public string BofdSequenceNumber
    {
        get { return frmUnmatchedResearch.GetTextBoxText("txtBOFDSequenceNum") ?? (ItemDetail != null ? ItemDetail.BOFDSequenceNum : null); }
    }

    public string DepositAccountNumber
    {
        get { return frmUnmatchedResearch.GetTextBoxText("txtDepositAccountNumber") ?? (ItemDetail != null ? ItemDetail.MatchAccountNumber : null); }
    }

    /* Member Variables */

    public MelsaRia.X9SQL.Query.ItemDetail ItemDetail
    {
        // The key includes ClientID, so two instances of this control keep separate items. The
        // item survives postbacks and is read by binding, the editing rules and the download.
        get { return Session[this.ClientID + "_ItemDetail"] as MelsaRia.X9SQL.Query.ItemDetail; }
        set { Session[this.ClientID + "_ItemDetail"] = value; }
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

    protected bool EditDepositAccountNumberButtonVisible
    {
        get
        {
            // Reports false when the form or the button cannot be found, rather than throwing.
            if (frmUnmatchedResearch == null)
                return false;

            var control = frmUnmatchedResearch.FindControl("btnEditDepositAccountNumber");

            if (control == null)
                return false;

            return control.Visible;
        }
    }

    public void DisplayUnmatchedResearch(MelsaRia.X9SQL.Query.ItemDetail itemDetail, bool isReadOnlyGeneral, bool isReadOnlyMatching)
    {
        ItemDetail = itemDetail;

        IsReadOnlyGeneral = isReadOnlyGeneral;
        IsReadOnlyMatching = isReadOnlyMatching;

        // A newly displayed item starts with the override cleared. An unmatched item therefore
        // shows a locked account number until the edit button is clicked.
        ForceAllowDepositAccountNumberEdit = false;

        RematchAttempted = false;

        // The panel is reset before the reload, so content from the previous item does not remain.
        ucAjaxCollapsiblePanel.ResetContent();

        ReloadUnmatchedResearch();
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // This runs after postback click handlers. A click on the edit button therefore unlocks
        // the text box in the same response.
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
        ForceAllowDepositAccountNumberEdit = true;
    }

    protected void lnkDownloadPaperCapturePdf_OnInit(object sender, EventArgs e)
    {
        // A download cannot be sent in a partial async update, so the link is registered to cause
        // a full postback.
        var scriptManager = ScriptManager.GetCurrent(this.Page);

        if (scriptManager != null)
            scriptManager.RegisterPostBackControl((Control)sender);
    }

    protected void lnkDownloadPaperCapturePdf_OnClick(object sender, EventArgs e)
    {
        try
        {
            // A missing item, file name or file throws here, and the general catch below logs the
            // error and posts a message.
            string filePath = Path.Combine(Globals.PaperCaptureArchiveFolder, ItemDetail.PaperCaptureFileName);

            byte[] pdfBytes = File.ReadAllBytes(filePath);

            Response.Clear();

            using(MemoryStream pdfStream = new MemoryStream(pdfBytes))
            {
                Response.ContentType = "application/pdf";
                Response.AddHeader("content-disposition", "attachment;filename=" + ItemDetail.PaperCaptureFileName);
                Response.Buffer = true;

                pdfStream.WriteTo(Response.OutputStream);
                // Response.End stops the request by throwing ThreadAbortException. The empty catch
                // swallows it, so a successful download is not logged as an error.
                Response.End();
            }
        }
        catch (System.Threading.ThreadAbortException) { }
        catch ( Exception ex )
        {
            string message = "Error downloading Paper Capture File.";

            var logger = new DBLogger("Paper Capture");
            logger.LogErrorMessage(ex, message);

            // The error message is only shown to the user when the page's master is an
            // X9MasterPage.
            var x9MasterPage = this.Page.Master as X9MasterPage;

            if (x9MasterPage != null)
                x9MasterPage.PostMessage(message);
        }
    }

    private void ReloadUnmatchedResearch()
    {
        try
        {
            if (frmUnmatchedResearch != null)
            {
                // The form binds to an enumerable, so the single item is wrapped in a one-element
                // list. A null item becomes a list holding null.
                var list = new List<MelsaRia.X9SQL.Query.ItemDetail>() { this.ItemDetail };

                frmUnmatchedResearch.DataSource = list;
                frmUnmatchedResearch.DataBind();

                // Binding recreates the templated controls, so the editing rules must be applied
                // again afterwards.
                this.ConfigureDepositAccountNumberEditing();
            }
        }
        catch (Exception ex)
        {
            string message = "Error loading check information.";

            new DBLogger("Item Detail").LogErrorMessage(ex, message);
            // The failure is logged and shown inside the panel instead of ending the page.
            ucAjaxCollapsiblePanel.ShowError(message);
        }
    }

    private void ConfigureDepositAccountNumberEditing()
    {
        if (frmUnmatchedResearch == null)
            return;

        var txtDepositAccountNumber = frmUnmatchedResearch.FindControl("txtDepositAccountNumber") as TextBox;
        var btnEditDepositAccountNum = frmUnmatchedResearch.FindControl("btnEditDepositAccountNumber") as Button;

        // Returns without changes when the template lacks either control or no item is stored.
        if (txtDepositAccountNumber == null || btnEditDepositAccountNum == null || ItemDetail == null)
            return;

        bool isUnmatched = ItemDetail.MatchType == EMatchType.Unmatched;

        // General read-only always locks the field and hides the button, whatever the override
        // says.
        if (IsReadOnlyGeneral)
        {
            txtDepositAccountNumber.Enabled = false;
            btnEditDepositAccountNum.Visible = false;
        }
        else
        {
            // Example: for an unmatched item not yet overridden, the box is disabled and the
            // button shown. After a click, the override is true, so the box is enabled and the
            // button hidden.
            txtDepositAccountNumber.Enabled = this.ForceAllowDepositAccountNumberEdit;
            btnEditDepositAccountNum.Visible = !txtDepositAccountNumber.Enabled;

            // For any match type other than Unmatched, the box is enabled without needing the
            // button. This means the button only ever appears for unmatched items.
            if (!isUnmatched && btnEditDepositAccountNum.Visible)
            {
                txtDepositAccountNumber.Enabled = true;
                btnEditDepositAccountNum.Visible = false;
            }
        }
    }
}
