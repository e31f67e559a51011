// Controls of the Exceptions markup (declared nowhere in the code-behind parts).
public partial class Exceptions
{
    protected global::System.Web.UI.WebControls.Label LabelMessage;
}
