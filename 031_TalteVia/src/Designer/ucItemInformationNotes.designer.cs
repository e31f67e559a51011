// Controls of the ucItemInformationNotes markup (declared nowhere in the code-behind parts).
public partial class ucItemInformationNotes
{
    protected global::System.Web.UI.WebControls.Panel panelInfoNotesText;
}
