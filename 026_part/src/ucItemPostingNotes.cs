/*
 * Shows an item's posting notes in a collapsible panel and lets the user edit and save the ones
 * not yet posted. DisplayPostingNotes stores the item and its details in session and resets the
 * panel. The panel's load-content event then calls ReloadPostingNotes, which binds the repeater
 * and sets visibility, so DisplayPostingNotes has to run before the panel loads its content. Edit,
 * cancel and save switch the IsEditing flag kept in view state and rebind.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public class ucItemPostingNotes : System.Web.UI.UserControl {
    protected HtmlGenericControl divNoPostingNotes;
    protected Repeater rptPostingNotes;
    protected LinkButton btnEditPostingNotes;
    protected Panel pnlEditPostingNotesContainer;
    protected ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;

    /// <summary>
    /// Session keys are prefixed with ClientID, so several instances of the control on one page
    /// keep separate items.
    /// </summary>
    protected X9ItemClient X9Item {
        get {
            return Session[this.ClientID + "_X9Item"] as X9ItemClient;
        }
        set {
            Session[this.ClientID + "_X9Item"] = value;
        }
    }

    protected ItemDetail ItemDetail {
        get {
            return Session[this.ClientID + "_ItemDetail"] as ItemDetail;
        }
        set {
            Session[this.ClientID + "_ItemDetail"] = value;
        }
    }

    protected bool IsReadOnly {
        get {
            // Flags kept in view state default to false until first set.
            if (ViewState["IsReadOnly"] == null) {
                return false;
            }
            return (bool)ViewState["IsReadOnly"];
        }
        set {
            ViewState["IsReadOnly"] = value;
        }
    }

    protected bool IsEditing {
        get {
            if (ViewState["IsEditing"] == null) {
                return false;
            }
            return (bool)ViewState["IsEditing"];
        }
        set {
            ViewState["IsEditing"] = value;
        }
    }

    /// <summary>
    /// Set by ReloadPostingNotes; true when any note has a status other than Posted.
    /// </summary>
    protected bool HasEditablePostingNotes {
        get {
            if (ViewState["HasEditablePostingNotes"] == null) {
                return false;
            }
            return (bool)ViewState["HasEditablePostingNotes"];
        }
        set {
            ViewState["HasEditablePostingNotes"] = value;
        }
    }

    public void DisplayPostingNotes(X9ItemClient x9Item, ItemDetail itemDetail, bool isReadOnly) {
        X9Item = x9Item;
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;
        // A newly displayed item always opens in view mode.
        IsEditing = false;
        ucAjaxCollapsiblePanel.ResetContent();
    }

    public void Refresh() {
        ucAjaxCollapsiblePanel.ForceRefresh();
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e) {
        ReloadPostingNotes();
    }

    protected void btnEditPostingNotes_OnClick(object sender, EventArgs e) {
        IsEditing = true;
        ReloadPostingNotes();
    }

    protected void btnCancelEditPostingNotes_OnClick(object sender, EventArgs e) {
        IsEditing = false;
        ReloadPostingNotes();
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args) {
        // The SQL-safety check applies only when the validated control is enabled; disabled
        // controls always pass.
        if (Validation.IsValidatedControlEnabled(source)) {
            args.IsValid = Validation.IsSqlSafe(args.Value);
            return;
        }
        args.IsValid = true;
    }

    protected void btnSavePostingNotes_OnClick(object sender, EventArgs e) {
        try {
            // If the PostingNote validation group fails, the method returns early and the control
            // stays in edit mode.
            Page.Validate("PostingNote");
            if (!Page.IsValid) {
                return;
            }
            IsEditing = false;
            new SqlOptions(GaltaVia.Globals.ConnectionString);
            foreach (RepeaterItem item in rptPostingNotes.Items) {
                // The repeater was bound to PostingNotes, so each item's ItemIndex is that note's
                // position in the sequence. Posted notes are skipped, and a note with no
                // AccountNoteID is updated with -1.
                AccountNoteUpdateInfo note = ItemDetail.PostingNotes.ElementAt(item.ItemIndex);
                if (note.PostingNoteStatus != EPostingNoteStatus.Posted) {
                    TextBox txtPostingNote = (TextBox)item.FindControl("txtPostingNote");
                    note.Note = txtPostingNote.Text.Trim();
                    X9Item.UpdatePostingNote(note.Note, note.AccountNoteID.GetValueOrDefault(-1L));
                }
            }
            // Because IsEditing was already cleared, rebinding here returns the control to view
            // mode.
            ReloadPostingNotes();
        }
        catch (Exception ex) {
            OnError("Error saving posting notes.", ex);
        }
    }

    /// <summary>
    /// Logs under the "Information Note" category tagged with the item identifier, then shows the
    /// message in the panel. The item identifier is only set when an item was stored.
    /// </summary>
    private void OnError(string message, Exception ex = null) {
        DBLogger logger = new DBLogger("Information Note");
        if (X9Item != null) {
            logger.Item = X9Item.ItemIdentifier;
        }
        if (ex != null) {
            logger.LogErrorMessage(ex, message);
        }
        else {
            logger.LogErrorMessage(message);
        }
        ucAjaxCollapsiblePanel.ShowError(message);
    }

    private void ReloadPostingNotes() {
        try {
            IEnumerable<AccountNoteUpdateInfo> noteDates = ItemDetail.PostingNotes;
            // Null notes count as having none editable.
            HasEditablePostingNotes = noteDates != null && noteDates.Any(n => n.PostingNoteStatus != EPostingNoteStatus.Posted);
            pnlEditPostingNotesContainer.Visible = !IsReadOnly;
            rptPostingNotes.DataSource = noteDates;
            rptPostingNotes.DataBind();
            // The "no posting notes" block shows when the list is null or empty.
            divNoPostingNotes.Visible = noteDates == null || !noteDates.Any();
            // Binds the edit container after the flags above are set, so binding expressions
            // inside it see the current values.
            pnlEditPostingNotesContainer.DataBind();
        }
        catch (Exception ex) {
            OnError("Error loading posting notes.", ex);
        }
    }
}
