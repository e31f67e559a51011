/*
 * Lists an item's information notes and lets the user add new ones, inside a collapsible panel
 * that loads its content on demand. DisplayInformationNotes stores the item client and detail in
 * Session under keys built from this control's ClientID, stores the read-only flag in ViewState
 * and resets the panel. The panel's load event then calls ReloadInformationNotes, which fetches
 * the notes again and binds the repeater. Adding a note shows an input panel, validates the
 * "InformationNote" group, calls AddNote and reloads the list. Every failure goes through OnError,
 * which logs it and shows the message in the panel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public partial class ucItemInformationNotes : System.Web.UI.UserControl
{
    protected X9Web.global_asax ApplicationInstance
    {
        get { return (X9Web.global_asax)this.Context.ApplicationInstance; }
    }

    /// <summary>
    /// The key includes ClientID, so instances with different client IDs keep separate values, and
    /// the object lasts across postbacks for the whole session.
    /// </summary>
    protected X9ItemClient X9Item
    {
        get { return Session[this.ClientID + "_X9Item"] as X9ItemClient; }
        set { Session[this.ClientID + "_X9Item"] = value; }
    }

    protected ItemDetail ItemDetail
    {
        get { return Session[this.ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[this.ClientID + "_ItemDetail"] = value; }
    }

    protected List<string> InformationNotes
    {
        get { return Session[this.ClientID + "_InformationNotes"] as List<string>; }
        set { Session[this.ClientID + "_InformationNotes"] = value; }
    }

    /// <summary>
    /// Reads as false until DisplayInformationNotes sets it.
    /// </summary>
    protected bool IsReadOnly
    {
        get
        {
            if (this.ViewState["IsReadOnly"] == null)
                return false;
            return (bool)this.ViewState["IsReadOnly"];
        }
        set { this.ViewState["IsReadOnly"] = value; }
    }
    
    /// <summary>
    /// Opens a blank input panel and hides the button that opened it.
    /// </summary>
    protected void btnShowAddInformationNote_OnClick(object sender, EventArgs e)
    {
        btnShowAddInformationNote.Visible = false;
        pnlAddInformationNote.Visible = true;
        txtInformationNote.Text = string.Empty;
    }

    protected void btnCancelAddInformationNote_OnClick(object sender, EventArgs e)
    {
        btnShowAddInformationNote.Visible = true;
        pnlAddInformationNote.Visible = false;
        txtInformationNote.Text = string.Empty;
    }

    protected void btnAddInformationNote_OnClick(object sender, EventArgs e)
    {
        try
        {
            // Only validators in this group run, including the SQL-safe check handled below.
            Page.Validate("InformationNote");
            if (!Page.IsValid)
                return;

            // When AddNote returns false the typed text is kept, so the user can retry.
            if (!X9Item.AddNote(txtInformationNote.Text.Trim()))
            {
                OnError("Error adding information note.");
                return;
            }

            txtInformationNote.Text = string.Empty;
            ReloadInformationNotes();
        }
        catch (Exception ex)
        {
            OnError("Error adding information note.", ex);
        }
    }

    /// <summary>
    /// A validator whose target control is disabled always passes, so a hidden or disabled input
    /// never blocks submission.
    /// </summary>
    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        if (Validation.IsValidatedControlEnabled(source))
        {
            args.IsValid = Validation.IsSqlSafe(args.Value);
        }
        else
        {
            args.IsValid = true;
        }
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadInformationNotes();
    }

    /// <summary>
    /// Logs against the current item's identifier when X9Item is set.
    /// </summary>
    private void OnError(string message, Exception ex = null)
    {
        DBLogger logger = new DBLogger("Information Note");
        if (X9Item != null)
            logger.Item = X9Item.ItemIdentifier;
        // Uses the overload that records the exception when one was caught, and the message-only
        // overload otherwise.
        if (ex != null)
        {
            logger.LogErrorMessage(ex, message);
        }
        else
        {
            logger.LogErrorMessage(message);
        }

        ucAjaxCollapsiblePanel.ShowError(message);
    }

    public void DisplayInformationNotes(X9ItemClient x9Item, ItemDetail itemDetail, bool isReadOnly)
    {
        X9Item = x9Item;
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;

        // The notes header is bold when either of these two settings is on.
        if (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards || X9Settings.X9Returns_InForwards_OutReturns)
        {
            panelInfoNotesText.Font.Bold = true;
        }

        // Force the control to reload the information notes.
        ucAjaxCollapsiblePanel.ResetContent();
        // The notes are also fetched again by ReloadInformationNotes when the panel loads.
        InformationNotes = x9Item.GetInformationNotes();
    }

    private void ReloadInformationNotes()
    {
        try
        {
            // In read-only mode the whole add area is hidden; otherwise each reload resets it to
            // its closed state.
            pnlAddInformationNoteContainer.Visible = !IsReadOnly;
            btnShowAddInformationNote.Visible = true;
            pnlAddInformationNote.Visible = false;

            // X9Item comes from Session, so if DisplayInformationNotes has not run for this
            // ClientID the call throws and the catch below reports it.
            InformationNotes = X9Item.GetInformationNotes();

            rptInformationNotes.DataSource = InformationNotes;
            rptInformationNotes.DataBind();
            // The empty-state message shows when the list is null or has no entries.
            divNoInformationNotes.Visible = InformationNotes == null || !InformationNotes.Any();
        }
        catch (Exception ex)
        {
            OnError("Error loading information notes.", ex);
        }
    }
}
