public partial class ucAjaxCollapsiblePanel
{
    protected global::AjaxControlToolkit.Accordion accordion;

    protected global::System.Web.UI.UpdatePanel pnlHeaderUpdatePanel;

    protected global::System.Web.UI.WebControls.PlaceHolder plcHeader;

    protected global::System.Web.UI.UpdatePanel pnlContentUpdatePanel;

    protected global::System.Web.UI.WebControls.Button btnShowContent;

    protected global::System.Web.UI.WebControls.Button btnHideContent;

    protected global::System.Web.UI.WebControls.Panel pnlContentLoading;

    protected global::System.Web.UI.WebControls.Panel pnlContent;

    protected global::System.Web.UI.WebControls.PlaceHolder plcContent;

    protected global::System.Web.UI.WebControls.Panel pnlErrorMessage;

    protected global::System.Web.UI.WebControls.Literal ltlErrorMessage;
}
