// Controls of the ucTextBoxCharacterCountdown markup (declared nowhere in the code-behind parts).
public partial class ucTextBoxCharacterCountdown
{
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl ltlInformationNoteCharactersRemaining;
    protected global::System.Web.UI.WebControls.Panel pnlInformationNoteCharacters;
}
