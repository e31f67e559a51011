/*
 * Closes an item chosen by its RRN. Page_Load hides the success panel on every request.
 * btnConfirm_Click parses the RRN, looks up the item and force-closes it. On success it shows the
 * success panel; any failure is reported through the master page's message area.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.X9SQL;

namespace TalteVia
{
    public partial class CloseItem : AuthorizedPageBase
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // This runs on postbacks too, before the click handler, so only a successful close
                // in the same request can show the panel again.
                pnlSuccess.Visible = false;
            }
            catch (Exception ex)
            {
                string errMsg = "Error loading Close Item page.";
                new DBLogger().LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        protected void btnConfirm_Click(object sender, EventArgs e)
        {
            long? rrn = null;

            try
            {
                // Input such as "abc", or a number outside the range of long, throws here; the
                // catch reports it and stops.
                rrn = System.Convert.ToInt64(tbRRN.Text);
            }
            catch
            {
                ShowMessage(tbRRN.Text + " must be a number");
                return;
            }
            try
            {
                ConnectionInfo connectionInfo = new ConnectionInfo();
                X9Item item = new X9Item(connectionInfo);
                // The item must be found before ForceClose is tried.
                if (!item.SetItemIndentifier(rrn.Value))
                {
                    ShowMessage("Item for " + tbRRN.Text + " not found");
                    return;
                }
                if (!item.ForceClose())
                {
                    ShowMessage("Unable to close item for  " + tbRRN.Text);
                    return;
                }
                // successful closing of the item
                pnlSuccess.Visible = true;
                // Hiding the confirm button and input panel stops the same close from being
                // confirmed again.
                btnConfirm.Visible = false;
                PanelTimeframe.Visible = false;

            }
            catch (Exception ex)
            {
                string errMsg = "Error closing item.";
                new DBLogger().LogErrorMessage(ex, errMsg);
                ShowMessage(errMsg);
            }
        }

        private void ShowMessage(string message)
        {
            // The cast throws if the page's master is not an X9MasterPage.
            X9MasterPage x9MasterPage = (X9MasterPage)this.Master;
            x9MasterPage.PostMessage(message);
        }

    }
}
