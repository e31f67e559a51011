/*
 * Lets a user trigger a recalculation of summaries. The click refuses to run while X9Calc reports
 * maintenance. Otherwise it calls RecalcToday and then RecalcItemSummary, and that second call's
 * boolean decides between the success panel and a failure message. Each outcome is logged under
 * the "Recalculate Summaries" subject.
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
    using MelsaRia.X9SQL.Maintain;
    using MelsaRia.X9SQL.Export;

    using GaltaVia;
    #endregion

    public partial class Recalc : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "Error recalculating summaries.";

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
                myMP.PageTitle = "Recalculate Summaries";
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
            // Created outside the try so both the maintenance branch and the exception handler can
            // use it.
            var logger = new MelsaRia.X9SQL.DBLogger("Recalculate Summaries");
            try
            {
                // Checked first, so no recalculation starts while maintenance is running.
                if (X9Calc.IsDoingMaintenance())
                {
                    logger.LogErrorMessage("System is doing maintenance, so summaries cannot be calculated.  Please try again later");
                    // Posts the logger's LastMessage after logging, rather than repeating the
                    // text.
                    ShowMessage(logger.LastMessage);
                    return;
                }
                
                // Runs before RecalcItemSummary, and its outcome does not affect which branch
                // below is taken; only an exception from it would.
                X9Calc.RecalcToday();
                if (X9Calc.RecalcItemSummary(X9Settings.ConnectionString, false, true))
                {
                    logger.LogInformationMessage("Recalculated summaries");
                    pnlSuccess.Visible = true;
                    btnConfirm.Visible = false;
                }
                else
                {
                    // A false result is logged as information rather than as an error, and the
                    // button stays visible so the user can try again.
                    logger.LogInformationMessage("Unable to recalculate summaries");
                    ShowMessage(logger.LastMessage);
                }
            }
            catch (Exception ex)
            {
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
