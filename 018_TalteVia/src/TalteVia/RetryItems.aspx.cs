/*
 * Lets a user queue retries of failed work for every file received on a chosen day. The click
 * handler builds that day's time window and asks X9Wrapper for per-file summaries. For each file
 * it queues three retry jobs, then shows the success panel. Page_Load only hides the success
 * panel.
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
    using MelsaRia.X9SQL.Maintain;
    using MelsaRia.X9SQL.Query;

    using GaltaVia;
    #endregion

    public partial class RetryItems : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "Error queueing retry items.";

        #endregion

        #region s e r v e r   c o n t r o l   e v e n t s

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // Cleared on every request, so the panel shows only after a successful click in
                // the current postback.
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
        /// Queues the retries of posting notes, holds and member adjustments that failed, for each
        /// file received on the chosen day, then switches the page to its success state.
        /// </summary>
        protected void btnConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);

                // The window runs from midnight of the chosen day to one second before the next
                // midnight. For example, daysAgo 1 covers yesterday from 00:00:00 to 23:59:59.
                DateTime day = DateTime.Today.AddDays(-daysAgo);
                foreach (ItemSummary file in new X9Wrapper().SummaryByFile(new QueryOptions(), day, day.AddDays(1).AddSeconds(-1), false, true, X9Settings.X9Returns_InForwards_OutReturns))
                {
                    // If a summary has no FileID, .Value throws and the loop stops. Retries queued
                    // for earlier files stay queued, and the catch shows the error.
                    X9Queue.QueueRetryPostingNoteFailures(file.FileID.Value);
                    X9Queue.QueueRetryHoldFailures(file.FileID.Value);
                    X9Queue.QueueRetryMemberAdjustFailures(file.FileID.Value);
                }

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

        #endregion
    }
}
