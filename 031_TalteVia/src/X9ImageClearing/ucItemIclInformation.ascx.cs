/*
 * Shows an item's ICL data in a collapsible panel that loads its content on demand.
 * DisplayIclInformation stores the item in session state and resets the panel. When the panel asks
 * for content, the stored item is bound to the form view as a one-row list, and a failed bind is
 * logged and shown in the panel. The reference-number link posts back fully and raises
 * ReturnReferenceNumberClicked.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

namespace X9ImageClearing
{
    public partial class ucItemIclInformation : System.Web.UI.UserControl
    {
        #region Events

        public event EventHandler ReturnReferenceNumberClicked;

        #endregion Events

        #region Properties

        /// <summary>
        /// Session, not view state, holds the item, so it is still there when the panel loads
        /// later. The ClientID prefix keeps instances with different client IDs apart.
        /// </summary>
        protected ItemDetail ItemDetail
        {
            get { return this.Session[this.ClientID + "_ItemDetail"] as ItemDetail; }
            set { this.Session[this.ClientID + "_ItemDetail"] = value; }
        }

        #endregion Properties

        #region Public Methods

        public void DisplayIclInformation(ItemDetail itemDetail)
        {
            this.ItemDetail = itemDetail;
            this.ucAjaxCollapsiblePanel.ResetContent();
        }

        #endregion Public Methods

        #region Control Events

        protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
        {
            ReloadIclInformation();
        }

        /// <summary>
        /// Registered as a full postback control so that its click is not handled as a partial
        /// update.
        /// </summary>
        protected void lnkReturnReferenceNumber_OnInit(object sender, EventArgs e)
        {
            ScriptManager sm = ScriptManager.GetCurrent(this.Page);
            if (sm != null)
                sm.RegisterPostBackControl((Control)sender);
        }

        protected void lnkReturnReferenceNumber_OnClick(object sender, EventArgs e)
        {
            if (this.ReturnReferenceNumberClicked != null)
                this.ReturnReferenceNumberClicked(this, EventArgs.Empty);
        }

        #endregion Control Events

        #region Private Methods

        private void ReloadIclInformation()
        {
            try
            {
                List<ItemDetail> itemDetails = new List<ItemDetail>();
                itemDetails.Add(this.ItemDetail);
                this.frmIclInformation.DataSource = itemDetails;
                this.frmIclInformation.DataBind();
            }
            catch (Exception exc)
            {
                string msg = "Error loading item ICL information.";
                DBLogger l = new DBLogger("Item Detail");
                l.LogErrorMessage(exc, msg);
                ucAjaxCollapsiblePanel.ShowError(msg);
            }
        }

        #endregion Private Methods
    }
}
