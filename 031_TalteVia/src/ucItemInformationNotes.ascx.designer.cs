public partial class ucItemInformationNotes
{
  protected ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
  protected System.Web.UI.WebControls.Label lblInformationNoteCount;
  protected System.Web.UI.HtmlControls.HtmlGenericControl divNoInformationNotes;
  protected System.Web.UI.WebControls.Repeater rptInformationNotes;
  protected System.Web.UI.WebControls.Panel pnlAddInformationNoteContainer;
  protected System.Web.UI.WebControls.LinkButton btnShowAddInformationNote;
  protected System.Web.UI.WebControls.Panel pnlAddInformationNote;
  protected System.Web.UI.WebControls.TextBox txtInformationNote;
  protected System.Web.UI.WebControls.Button btnAddInformationNote;
  protected System.Web.UI.WebControls.Button btnCancelAddInformationNote;
}
