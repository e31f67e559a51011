/*
 * Lists an item's posting notes in a repeater inside a collapsible panel and lets notes that
 * aren't complete be edited and saved. DisplayPostingNotes stores the X9Item and ItemDetail in
 * session and resets the panel, whose OnLoadContent event calls ReloadPostingNotes to bind the
 * repeater from ItemDetail.PostingNotes. The edit and cancel buttons switch IsEditing in ViewState
 * and rebind. Save validates the "PostingNote" group, passes each editable note to
 * X9Item.UpdatePostingNote and rebinds. Load and save errors are logged and shown inside the
 * panel.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public partial class ucItemPostingNotes : UserControl
{
    #region Properties

    protected X9Item X9Item
    {
        // Both session keys include ClientID, so each instance of the control keeps its own item.
        get { return Session[ClientID + "_X9Item"] as X9Item; }
        set { Session[ClientID + "_X9Item"] = value; }
    }

    protected ItemDetail ItemDetail
    {
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    protected bool IsReadOnly
    {
        get { return ViewState["IsReadOnly"] == null ? false : (bool)ViewState["IsReadOnly"]; }
        set { ViewState["IsReadOnly"] = value; }
    }

    protected bool IsEditing
    {
        get { return ViewState["IsEditing"] == null ? false : (bool)ViewState["IsEditing"]; }
        set { ViewState["IsEditing"] = value; }
    }

    /// <summary>
    /// Set by ReloadPostingNotes; true when at least one note is not Complete.
    /// </summary>
    protected bool HasEditablePostingNotes
    {
        get { return ViewState["HasEditablePostingNotes"] == null ? false : (bool)ViewState["HasEditablePostingNotes"]; }
        set { ViewState["HasEditablePostingNotes"] = value; }
    }

    #endregion Properties

    #region Public Methods

    public void DisplayPostingNotes(X9Item x9Item, ItemDetail itemDetail, bool isReadOnly)
    {
        X9Item = x9Item;
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;
        // Each newly shown item starts in view mode, not edit mode.
        IsEditing = false;

        this.ucAjaxCollapsiblePanel.ResetContent();
    }

    public void Refresh()
    {
        this.ucAjaxCollapsiblePanel.ForceRefresh();
    }

    #endregion Public Methods

    #region Event Handlers

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadPostingNotes();
    }

    protected void btnEditPostingNotes_OnClick(object sender, EventArgs e)
    {
        IsEditing = true;
        ReloadPostingNotes();
    }

    protected void btnCancelEditPostingNotes_OnClick(object sender, EventArgs e)
    {
        IsEditing = false;
        ReloadPostingNotes();
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        // Validators on disabled controls always pass, so notes that can't be edited never block a
        // save.
        if (Validation.IsValidatedControlEnabled(source))
        {
            args.IsValid = Validation.IsSqlSafe(args.Value);
        }
        else
        {
            args.IsValid = true;
        }
    }

    protected void btnSavePostingNotes_OnClick(object sender, EventArgs e)
    {
        try
        {
            // Only validators in the "PostingNote" group run; other groups on the page don't stop
            // this save.
            this.Page.Validate("PostingNote");
            if (!Page.IsValid)
            {
                return;
            }

            // Cleared before the updates so the rebind at the end shows view mode.
            IsEditing = false;

            var options = new SqlOptions(GaltaVia.Globals.ConnectionString);
            foreach (RepeaterItem item in rptPostingNotes.Items)
            {
                // ItemIndex is used as a position in PostingNotes, so this relies on the repeater
                // rows being in the same order as the sequence bound in ReloadPostingNotes.
                var postingNote = ItemDetail.PostingNotes.ElementAt(item.ItemIndex);

                // Complete notes are never written back, even if their row has a text box.
                if (postingNote.PostingNoteStatus != EPostingNoteStatus.Complete)
                {
                    TextBox txtPostingNote = (TextBox)item.FindControl("txtPostingNote");

                    postingNote.Note = txtPostingNote.Text.Trim();
                    // A null AccountNoteID is passed as -1.
                    X9Item.UpdatePostingNote(postingNote.Note, postingNote.AccountNoteID ?? -1);
                }
            }

            ReloadPostingNotes();
        }
        catch (Exception ex)
        {
            // Updates made before an exception stay applied; only the error is reported.
            OnError("Error saving posting notes.", ex);
        }
    }

    #endregion Event Handlers

    #region Private Methods

    private void OnError(string message, Exception ex = null)
    {
        // A new logger is made for each error, tagged "Information Note".
        var logger = new DBLogger("Information Note");
        // Reads X9Item, so the item is only set when the session item is present.
        var x9Item = X9Item;
        if (x9Item != null)
        {
            logger.Item = x9Item.ItemIdentifier;
        }

        if (ex != null)
        {
            logger.LogErrorMessage(ex, message);
        }
        else
        {
            logger.LogErrorMessage(message);
        }

        this.ucAjaxCollapsiblePanel.ShowError(message);
    }

    private void ReloadPostingNotes()
    {
        try
        {
            var entries = ItemDetail.PostingNotes;

            HasEditablePostingNotes = entries.Any(n => n.PostingNoteStatus != EPostingNoteStatus.Complete);

            // The edit controls are hidden entirely in read-only mode.
            pnlEditPostingNotesContainer.Visible = !IsReadOnly;
            rptPostingNotes.DataSource = entries;
            rptPostingNotes.DataBind();

            // Shows the empty-state block when there are no notes.
            divNoPostingNotes.Visible = entries == null || !entries.Any();

            // Binds the edit container after the flags above are set, so its binding expressions
            // see the current values.
            pnlEditPostingNotesContainer.DataBind();
        }
        catch (Exception ex)
        {
            OnError("Error loading posting notes.", ex);
        }
    }

    #endregion Private Methods
}
