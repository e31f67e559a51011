// Controls of the ucImageRegionSelector markup (declared nowhere in the code-behind parts).
public partial class ucImageRegionSelector
{
    protected global::System.Web.UI.WebControls.HiddenField hdnSelectedRegion;
}
