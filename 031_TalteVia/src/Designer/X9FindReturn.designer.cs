// Controls of the X9FindReturn markup (declared nowhere in the code-behind parts).
public partial class X9FindReturn
{
    protected global::ucBusinessQueueItem businessQueueItemControl;
    protected global::System.Web.UI.WebControls.DropDownList ddlFindReturnCode;
    protected global::System.Web.UI.HtmlControls.HtmlTableRow rowByFRBDIN;
    protected global::System.Web.UI.HtmlControls.HtmlTableRow rowByFRBDINDate;
    protected global::System.Web.UI.HtmlControls.HtmlTableCell tdPayorSequenceNum;
}
