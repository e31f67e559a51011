namespace TalteVia
{
    public partial class GenerateGrams
    {
        protected global::System.Web.UI.WebControls.Panel pnlParameters;
        protected global::System.Web.UI.WebControls.DropDownList ddlDaysAgo;
        protected global::System.Web.UI.WebControls.DropDownList ddlLetterTypes;
        protected global::System.Web.UI.WebControls.Button btnPrepConfirm;
        protected global::System.Web.UI.WebControls.Button btnRePrepConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlPrepSuccess;
        protected global::System.Web.UI.WebControls.Button btnPrintConfirm;
        protected global::System.Web.UI.WebControls.Button btnRePrintConfirm;
        protected global::System.Web.UI.WebControls.Panel pnlPrintSuccess;
    }
}
