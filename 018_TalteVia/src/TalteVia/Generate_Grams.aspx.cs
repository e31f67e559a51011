/*
 * Queues preparing or printing of notification letters for a chosen days-back count and letter
 * type. Four buttons lead to X9Queue: prepare and print pass false as the second argument, and
 * re-prepare and re-print pass true, each with the same two dropdown values. After a successful
 * queue, Confirm hides the parameters and every action button and shows the matching success
 * panel. ShowDateRange posts the date range for the selected day count on first load and on
 * dropdown change. Errors are logged through DBLogger and posted as one fixed message.
 */
using MelsaRia.X9SQL;

namespace TalteVia
{
    #region U s i n g 

    using System;
    using System.Text;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Drawing.Imaging;

    using MelsaRia.X9SQL;
    using MelsaRia.X9SQL.Export;

    using GaltaVia;
    #endregion

    public partial class GenerateGrams : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "There was an error queueing notification letter generation.";

        #endregion

        #region M e m b e r   V a r i a b l e s

        private X9MasterPage myMP;

        #endregion

        #region S u p p o r t i v e   M e t h o d s 

        /// <summary>
        /// Hides the parameter panel and all four action buttons, then shows only the panel it is
        /// given. No further action can be queued from this page view.
        /// </summary>
        private void Confirm(System.Web.UI.Control oSuccess)
        {
            this.pnlPrepSuccess.Visible = false;
            this.pnlPrepSuccess.Visible = false;
            this.btnPrepConfirm.Visible = false;
            this.btnPrintConfirm.Visible = false;
            this.btnRePrintConfirm.Visible = false;
            this.btnRePrepConfirm.Visible = false;
            this.pnlParameters.Visible = false;
            oSuccess.Visible = true;

        }

        #endregion

        #region s e r v e r   c o n t r o l   e v e n t s

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                myMP = (X9MasterPage)Master;
                myMP.PageTitle = "Notification Letters";
                // Reset on each request so a success panel from an earlier postback does not
                // linger.
                this.pnlPrepSuccess.Visible = false;
                this.pnlPrepSuccess.Visible = false;

                if (!this.Page.IsPostBack)
                {
                    // Later changes to the days dropdown refresh the message through
                    // ddlDaysAgo_SelectedIndexChanged instead.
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

        protected void btnPrepConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
                // The dropdown value is cast to ELettersToProcess below, so each option's value
                // must be a number that maps to a member of that enum.
                int letterType = Convert.ToInt32(this.ddlLetterTypes.SelectedValue);

                var options = new ExportOptions();
                options.DaysAgo = daysAgo;
                // Posted before queueing. If the queue call then throws, the error message is
                // posted after this one.
                this.ShowMessage(String.Format("Letters summitted between {0} and {1} will be considered.",
                                options.BusinessDaysAgoStartDate, options.DaysAgoEndDate));

                var xqueue = new X9Queue(Globals.ConnectionString);
                // The false here is the only difference from btnRePrepConfirm_Click, which passes
                // true.
                xqueue.QueuePrepareLetters(daysAgo, false, (ELettersToProcess)letterType);


                Confirm(pnlPrepSuccess);
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }

        }

        protected void btnPrintConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
                int letterType = Convert.ToInt32(this.ddlLetterTypes.SelectedValue);

                var xqueue = new X9Queue(Globals.ConnectionString);
                // The false here is the only difference from btnRePrintConfirm_Click, which passes
                // true.
                xqueue.QueuePrintLetters(daysAgo, false, (ELettersToProcess)letterType);

                Confirm(pnlPrintSuccess);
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

        protected void btnRePrintConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
                int letterType = Convert.ToInt32(this.ddlLetterTypes.SelectedValue);

                var xqueue = new X9Queue(Globals.ConnectionString);
                // Same as btnPrintConfirm_Click except for true as the second argument. It ends on
                // the same print success panel.
                xqueue.QueuePrintLetters(daysAgo, true, (ELettersToProcess)letterType);

                Confirm(pnlPrintSuccess);
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }

        }

        protected void btnRePrepConfirm_Click(object sender, EventArgs e)
        {
            try
            {
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
                int letterType = Convert.ToInt32(this.ddlLetterTypes.SelectedValue);

                var xqueue = new X9Queue(Globals.ConnectionString);
                // Same as btnPrepConfirm_Click except for true as the second argument, and it
                // posts no date-range message first.
                xqueue.QueuePrepareLetters(daysAgo, true, (ELettersToProcess)letterType);

                Confirm(pnlPrepSuccess);
            }
            catch (Exception ex)
            {
                var logger = new MelsaRia.X9SQL.DBLogger();
                logger.LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        protected void ddlDaysAgo_SelectedIndexChanged(object sender, EventArgs e)
        {
            ShowDateRange();
        }

        /// <summary>
        /// Derives the dates from ExportOptions with DaysAgo set. Unlike the redeposit page, the
        /// start is BusinessDaysAgoStartDate.
        /// </summary>
        private void ShowDateRange()
        {
            // Inform the user how many days there were.
            int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
            int letterType = Convert.ToInt32(this.ddlLetterTypes.SelectedValue);

            var options = new MelsaRia.X9SQL.Export.ExportOptions();
            options.DaysAgo = daysAgo;
            StringBuilder msg = new StringBuilder();
            msg.AppendFormat("{0} is a {1}. ", options.DaysAgoEndDate.ToString("ddd MM-dd"),
                                X9Calendar.IsBusinessDay(options.NowDaysAgo) ? "business day" : "NON-business day");
            msg.AppendFormat("Includes notification letters submitted between {0} and {1}. ", 
                                    options.BusinessDaysAgoStartDate, options.DaysAgoEndDate);
            // The extra sentence is added only when NowDaysAgo falls on a non-business day, the
            // same test that picks the label above.
            if (!X9Calendar.IsBusinessDay(options.NowDaysAgo))
            {
                msg.Append("Notification letters are generated every day, but are printed only on business days. ");
            }

            ShowMessage(msg.ToString());
        }

        #endregion
    }
}
