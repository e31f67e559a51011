/*
 * Shows the information notes of an X9 item in a collapsible panel and lets the user add one
 * unless the control is read-only. DisplayInformationNotes stores the item, the detail and the
 * read-only flag, resets the panel and fetches the notes. The panel's load event and each
 * successful add then call ReloadInformationNotes, which rebinds the repeater. The item, the
 * detail and the notes sit in Session under keys that start with ClientID, while the read-only
 * flag sits in ViewState. Errors are logged against the item and shown in the panel.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

// WebUserControl
public partial class ucItemInformationNotes : System.Web.UI.UserControl
{
  // properties
  protected X9Item X9Item
  {
    get { return Session[this.ClientID + "_X9Item"] as X9Item; }
    set { Session[this.ClientID + "_X9Item"] = value; }
  }

  protected ItemDetail ItemDetail
  {
    get { return Session[this.ClientID + "_ItemDetail"] as ItemDetail; }
    set { Session[this.ClientID + "_ItemDetail"] = value; }
  }

  protected System.Collections.Generic.List<string> InformationNotes
  {
    get { return Session[this.ClientID + "_InformationNotes"] as System.Collections.Generic.List<string>; }
    set { Session[this.ClientID + "_InformationNotes"] = value; }
  }

  protected bool IsReadOnly
  {
    get { return this.ViewState["IsReadOnly"] == null ? false : (bool) this.ViewState["IsReadOnly"]; }
    set { this.ViewState["IsReadOnly"] = value; }
  }

  // event handlers
  protected void btnShowAddInformationNote_OnClick(Object sender, EventArgs e)
  {
    // Opening the entry panel hides its own button and starts from empty text; cancel reverses
    // both.
    this.btnShowAddInformationNote.Visible = false;
    this.pnlAddInformationNote.Visible = true;
    this.txtInformationNote.Text = string.Empty;
  }

  protected void btnCancelAddInformationNote_OnClick(Object sender, EventArgs e)
  {
    this.btnShowAddInformationNote.Visible = true;
    this.pnlAddInformationNote.Visible = false;
    this.txtInformationNote.Text = string.Empty;
  }

  protected void btnAddInformationNote_OnClick(Object sender, EventArgs e)
  {
    try
    {
      // Only validators in the InformationNote group run, so other groups on the page do not block
      // the add.
      Page.Validate("InformationNote");
      if (!Page.IsValid) return;

      // A false result from AddNote is reported the same way as an exception, and the typed text
      // stays so the user can try again; the text is cleared only on success.
      if (!this.X9Item.AddNote(this.txtInformationNote.Text.Trim()))
      {
        OnError("Error adding information note.");
        return;
      }

      this.txtInformationNote.Text = string.Empty;
      ReloadInformationNotes();
    }
    catch (Exception ex)
    {
      OnError("Error adding information note.", ex);
    }
  }

  protected void SqlSafeField_OnServerValidate(Object source, ServerValidateEventArgs args)
  {
    // A disabled validated control always passes; otherwise the value must pass the SQL-safety
    // check.
    if (Validation.IsValidatedControlEnabled(source))
      args.IsValid = Validation.IsSqlSafe(args.Value);
    else
      args.IsValid = true;
  }

  protected void ucAjaxCollapsiblePanel_OnLoadContent(Object sender, EventArgs e)
  {
    ReloadInformationNotes();
  }
  
  // local functions
  private void OnError(string message, Exception ex = null)
  {
    var logger = new DBLogger("Information Note");
    // The logger reads the item from X9Item when one is set.
    if (this.X9Item != null)
      logger.Item = this.X9Item.ItemIdentifier;

    if (ex != null)
      logger.LogErrorMessage(ex, message);
    else
      logger.LogErrorMessage(message);

    ucAjaxCollapsiblePanel.ShowError(message);
  }

  // public functions
  public void DisplayInformationNotes(X9Item x9Item, ItemDetail itemDetail, bool isReadOnly)
  {
    this.X9Item = x9Item;
    this.ItemDetail = itemDetail;
    this.IsReadOnly = isReadOnly;

    this.ucAjaxCollapsiblePanel.ResetContent();
    // The notes are fetched here as well, before the panel loads its content.
    this.InformationNotes = this.X9Item.GetInformationNotes();
  }

  private void ReloadInformationNotes()
  {
    try
    {
      // do not allow adding information notes when read only
      this.pnlAddInformationNoteContainer.Visible = !this.IsReadOnly;

      // reset the add information note panel
      this.btnShowAddInformationNote.Visible = true;
      // The add panel closes on every reload, so after a successful add the show button appears
      // again.
      this.pnlAddInformationNote.Visible = false;

      // Notes are fetched again from the item on each reload rather than reused from Session, so a
      // note just added appears.
      this.InformationNotes = this.X9Item.GetInformationNotes();
      this.rptInformationNotes.DataSource = this.InformationNotes;
      this.rptInformationNotes.DataBind();
      // The empty message shows for a null list as well as for an empty one.
      this.divNoInformationNotes.Visible = this.InformationNotes == null || !this.InformationNotes.Any();
    }
    catch (Exception ex)
    {
      OnError("Error loading information notes.", ex);
    }
  }
}
