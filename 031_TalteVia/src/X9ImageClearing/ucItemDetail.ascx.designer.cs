    public partial class ucItemDetail
    {
        protected global::ucItemImageView ucItemImageView;

        protected global::System.Web.UI.WebControls.Panel pnlReturnInfo;

        protected global::System.Web.UI.HtmlControls.HtmlInputButton btnStatus;

        protected global::System.Web.UI.WebControls.DropDownList ddlReturnReason;

        protected global::System.Web.UI.WebControls.Image imgReasonError;

        protected global::System.Web.UI.HtmlControls.HtmlInputText txtRouting;

        protected global::System.Web.UI.WebControls.Image imgRoutingError;

        protected global::System.Web.UI.HtmlControls.HtmlInputHidden hdnStatus;

        protected global::System.Web.UI.WebControls.Panel pnlDetailView;

        protected global::System.Web.UI.WebControls.FormView frmDetailView;

        protected global::System.Web.UI.WebControls.Panel pnlEndorsements;

        protected global::System.Web.UI.WebControls.Label lblAddendumA;

        protected global::System.Web.UI.WebControls.GridView gvwRecordA;

        protected global::System.Web.UI.WebControls.Label lblAddendumCD;

        protected global::System.Web.UI.WebControls.GridView gvwRecordCD;
    }
