/*
 * Forces one item, chosen by its RRN, into the Exceptions status. The click handler parses the RRN
 * and looks the item up through X9ItemClient. It then reserves the item, writes the new status,
 * category and routing rule, records an audit entry, and releases the reservation. The success
 * panel appears only if the lookup, reservation and update all get through.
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

    using MelsaRia.X9SQL;

    using GaltaVia;
    #endregion

    public partial class MoveItemToExceptionQueue : AuthorizedPageBase
    {
        #region C o n s t a n t s

        /// <summary>
        /// Passed to the DBLogger constructor as the subject of errors logged by this page.
        /// </summary>
        private static string LoggerSubject = "Move Item to Exception Queue";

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
                myMP.PageTitle = "Move Item";
                pnlSuccess.Visible = false;
            }
            catch (Exception ex)
            {
                string msg = "Error loading page.";
                var logger = new MelsaRia.X9SQL.DBLogger(LoggerSubject);
                logger.LogErrorMessage(ex, msg);
                ShowMessage(msg);
            }
        }

        protected void btnConfirm_Click(object sender, EventArgs e)
        {
            long rrn;
            try
            {
                // An empty, non-numeric or out-of-range value makes Convert.ToInt64 throw. The
                // bare catch below turns that into a message before any item lookup.
                rrn = Convert.ToInt64(this.txtRRN.Text);
            }
            catch
            {
                ShowMessage("RRN must be a number.");
                return;
            }

            // Created before the try so the inner finally and the outer catch log through the same
            // instance.
            MelsaRia.X9SQL.DBLogger logger = new MelsaRia.X9SQL.DBLogger();
            try
            {
                ConnectionInfo info = new ConnectionInfo();
                X9ItemClient ic = new X9ItemClient(info);
                // A false result means no item matched the RRN. The method returns before
                // reserving, so nothing needs releasing.
                if (!ic.SetItemIndentifier(rrn))
                {
                    ShowMessage("Item for " + this.txtRRN.Text + " not found.");
                    return;
                }

                // When the reserve fails, the method returns without calling Release, since
                // nothing was reserved.
                if (!ic.Reserve())
                {
                    string errMsg = "Error reserving item.";
                    ShowMessage(errMsg);
                    new MelsaRia.X9SQL.DBLogger(LoggerSubject).LogErrorMessage(errMsg);
                    return;
                }

                // The try/finally releases the reservation whether Update and the audit entry
                // succeed or throw. If they throw, the exception still reaches the outer catch
                // after the release.
                try
                {
                    ItemUpdateInfo newInfo = new ItemUpdateInfo();
                    newInfo.ItemStatus = EItemStatus.Exceptions;
                    // The category ID is read from RoutingRules settings and written together with
                    // the Exceptions status.
                    newInfo.ItemCategoryID = MelsaRia.X9SQL.X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
                    newInfo.RoutingRule = ERoutingRule.ManuallyMovedToExceptions;
                    ic.Update(newInfo);
                    logger.LogItemAudit(ic.ItemIdentifier, EAuditType.ManualException, null, "Forced item to move to excpetions from the Administrative menu");
                }
                finally
                {
                    // A failure to release is caught and reported here, so it does not replace an
                    // exception from the update. After a successful update, execution continues to
                    // the success panel.
                    try
                    {
                        ic.Release();
                    }
                    catch (Exception ex)
                    {
                        string releaseErrMsg = "Error releasing item.";
                        ShowMessage(releaseErrMsg);
                        logger.LogErrorMessage(ex, releaseErrMsg);
                    }
                }

                pnlSuccess.Visible = true;
                btnConfirm.Visible = false;
                PanelTimeframe.Visible = false;
            }
            catch (Exception ex)
            {
                string msg = "Error moving item to Exception queue.";
                logger.LogErrorMessage(ex, msg);
                ShowMessage(msg);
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
