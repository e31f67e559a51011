/*
 * Lets a user queue generation of a redeposit file for a chosen number of days back. On the first
 * load, and whenever the days dropdown changes, ShowDateRange reads the dropdown and posts a
 * message with the date range. Confirming reads the same dropdown and hands that day count to
 * X9Queue, then switches the page to its success state. Any failure is logged through DBLogger and
 * shown on the master page as the same fixed message.
 */
using MelsaRia.X9SQL;
namespace TalteVia
{
    #region U s i n g 

    using System;
    using System.Text;
    using System.Web;
    using System.Web.DynamicData;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Drawing.Imaging;
    using System.IO;

    using MelsaRia.X9SQL;
    using MelsaRia.X9SQL.Export;

    using GaltaVia;
    #endregion

    public partial class GenerateRedepositFile : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        /// <summary>
        /// Shared by the load and click handlers, so the user sees the same text whichever step
        /// fails.
        /// </summary>
        private const string errMsg = "Error queueing Redeposit File generation.";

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
                myMP.PageTitle = "Redeposit File";
                // Reset on every request; a postback runs Page_Load before the click handler, so
                // the panel only ends up visible when the click in that same request succeeds.
                pnlSuccess.Visible = false;

                if (!this.Page.IsPostBack)
                {
                    // Only the first load needs this, because later dropdown postbacks refresh the
                    // message through ddlDaysAgo_SelectedIndexChanged.
                    this.ShowDateRange();
                }
                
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
                // A non-numeric selected value makes Convert.ToInt32 throw, which lands in the
                // catch below and nothing is queued.
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);

                var xqueue = new X9Queue(Globals.ConnectionString);
                xqueue.QueueRedepositFile(daysAgo);

                // Hiding the button and the timeframe panel keeps this page view from queueing the
                // same request a second time.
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

        private void ShowMessage(String message)
        {
            X9MasterPage masterPage = (X9MasterPage)this.Master;
            masterPage.PostMessage(message);
        }


        protected void ddlDaysAgo_SelectedIndexChanged(object sender, EventArgs e)
        {
            ShowDateRange();
        }

        /// <summary>
        /// Builds the message from an ExportOptions whose DaysAgo is the selected count. The start
        /// date comes from BusinessDaysAgoStartDateWithPartial, and the business-day label is
        /// tested on NowDaysAgo while the printed day is DaysAgoEndDate.
        /// </summary>
        private void ShowDateRange()
        {
            // Inform the user how many days there were.
            int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
            var options = new MelsaRia.X9SQL.Export.ExportOptions();
            options.DaysAgo = daysAgo;
            StringBuilder msg = new StringBuilder();
            msg.AppendFormat("{0} is a {1}. ", options.DaysAgoEndDate.ToString("ddd MM-dd"),
                                X9Calendar.IsBusinessDay(options.NowDaysAgo) ? "business day" : "NON-business day");
            msg.AppendFormat("Includes items that were added to the Redeposit queue between {0} and {1} and were not included in an earlier redeposit file. ",
                                options.BusinessDaysAgoStartDateWithPartial, options.DaysAgoEndDate);
            ShowMessage(msg.ToString());
        }

        #endregion
}
}
