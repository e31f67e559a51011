/*
 * Lets a user queue the daily purge. Page_Load sets the title and hides the success panel.
 * Confirming calls the static X9Queue.QueueDailyPurge, which takes no parameters, then shows the
 * success panel and hides the button. Failures are logged through DBLogger and posted as a fixed
 * message.
 */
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

    using GaltaVia;
    #endregion

    public partial class Purge : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "Error with daily purge.";

        #endregion

        #region M e m b e r   V a r i a b l e s

        private X9MasterPage myMP;

        #endregion


        #region s e r v e r   c o n t r o l   e v e n t s

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                myMP = (X9MasterPage)Master;
                myMP.PageTitle = "Purge";
                pnlSuccess.Visible = false;
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        protected void btnConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                 // The purge is only queued here, so the success panel means the request was
                 // queued.
                 X9Queue.QueueDailyPurge();

                pnlSuccess.Visible = true;
                btnConfirm.Visible = false;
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

        private void ShowMessage(String message)
        {
            X9MasterPage masterPage = (X9MasterPage)this.Master;
            masterPage.PostMessage(message);
        }

        #endregion
    }
}
