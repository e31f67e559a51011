using MelsaRia.X9SQL;

namespace TalteVia
{
    #region U s i n g 

    using System;
    using System.Web;
    using System.Web.DynamicData;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Drawing.Imaging;

    using MelsaRia.X9SQL;
    using MelsaRia.X9SQL.Export;
    using MelsaRia.X9SQL.Maintain;

    using GaltaVia;
    #endregion

    public partial class RetryItems : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "Error queueing retry items.";

        #endregion

        #region s e r v e r   c o n t r o l   e v e n t s

        /// <summary>
        /// Hides the success panel on every request, so it only shows on the postback whose confirm
        /// handler sets it visible.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                pnlSuccess.Visible = false;
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        /// <summary>
        /// Parses the chosen day count and switches the page to its success state; no retry work is
        /// queued here, so the panel appears without anything being scheduled.
        /// </summary>
        protected void btnConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                // Throws on a non-numeric selection, which lands in the catch below and leaves the
                // form visible.
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);

                pnlSuccess.Visible = true;
                btnConfirm.Visible = false;
                PanelTimeframe.Visible = false;
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        #endregion

        #region P r i v a t e     M e t h o d s 

        /// <summary>
        /// Posts the text through the master page; the cast fails if this page is hosted under a
        /// different master.
        /// </summary>
        private void ShowMessage(String message)
        {
            X9MasterPage masterPage = (X9MasterPage)this.Master;
            masterPage.PostMessage(message);
        }

        #endregion
    }
}
