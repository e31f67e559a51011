// Controls of the ucBrowseCashLetters markup (declared nowhere in the code-behind parts).
public partial class ucBrowseCashLetters
{
    protected global::System.Web.UI.WebControls.Label lblNoneFound;
    protected global::System.Web.UI.WebControls.Repeater rptCashLetters;
}
