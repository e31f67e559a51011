/*
 * Lets a user queue generation of a return ICL file for a chosen number of days back. On first
 * load and on dropdown change, ShowDateRange posts the range of items that would be included.
 * Confirming hands the day count to X9Queue and switches the page to its success state. Errors are
 * logged through DBLogger and shown as one fixed message.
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
    using System.IO;

    using MelsaRia.X9SQL;
    using MelsaRia.X9SQL.Export;

    using GaltaVia;
    #endregion

    public partial class GenerateReturnICLFile : AuthorizedPageBase
    {
        #region C o n s t a n t s 

        private const string errMsg = "Error queueing Return ICL File generation.";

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
                myMP.PageTitle = "Return ICL File";
                // Cleared on every request, so it shows only after a successful click in the
                // current postback.
                this.pnlSuccess.Visible = false;

                if (!this.Page.IsPostBack)
                {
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
                // A non-numeric selection throws here and is handled by the catch, so nothing is
                // queued.
                int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);

                var xqueue = new X9Queue(Globals.ConnectionString);
                xqueue.QueueGenerateReturnICLFile(daysAgo);

                // Hiding the button and the timeframe panel stops this page view from queueing the
                // file twice.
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
        /// The range starts at LongRangeDaysAgoStartDate rather than a business-day start, and no
        /// business-day label is added.
        /// </summary>
        private void ShowDateRange()
        {
            // Inform the user how many days there were.
            int daysAgo = Convert.ToInt32(this.ddlDaysAgo.SelectedValue);
            var options = new ExportOptions();
            options.DaysAgo = daysAgo;
            StringBuilder msg = new StringBuilder();
            msg.AppendFormat("Includes items that were marked for returned between {0} and {1} and were not included in an earlier return icl file. ",
                                options.LongRangeDaysAgoStartDate, options.DaysAgoEndDate);
            ShowMessage(msg.ToString());
        }

        #endregion
    }
}
