/*
 * Admin page for viewing and changing runtime settings held in the static X9Settings, and for
 * asking the X9ImageClearing service to reload. On first load it fills the trace checkbox and the
 * monitor percent box. It shows the SOA health button only when the
 * ReturnDeposits_Routing_InReturns_OutForwards setting is on. Save and reload configuration check
 * Globals.IsAdmin first; the health check and business-day reload do not. The reload actions
 * refresh the service through its proxy and then the local copy, so both sides see the new data.
 * Errors are posted with the exception's own message.
 */
using System;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using GaltaVia;

public partial class TalteVia_X9Settings : AuthorizedPageBase
{
    #region M e m b e r   V a r i a b l e s

    private X9MasterPage myMP;

    #endregion

    #region s e r v e r   c o n t r o l   e v e n t s
    
    protected void Page_Load(object sender, EventArgs e)
    {
        // Controls are filled only on the first request, so values the user edits survive
        // postbacks.
        if (!this.Page.IsPostBack)
        {
            try
            {
                myMP = (X9MasterPage)Master;
                myMP.PageTitle = "Settings";

                // Load the settings we've got.
                cbTraceSQL.Checked = X9Settings.TraceSQL;

                tbMonitorPercent.Text = X9Settings.SQLMonitorPercentOfTimeout.ToString();

                // The health-check button only appears when this routing setting is on.
                btnCheckSOAHealth.Visible = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;

            }
            catch (Exception ex)
            {
                ShowMessage("Error loading information. " + ex.Message);
            }
        }
    }
  
    protected void btnSave_Click(object sender, EventArgs e)
    {
        try
        {
            if (!Globals.IsAdmin())
            {
                ShowMessage("Only admin users can change settings.");
                return;
            }

            // Validate runs the page's validators before any setting is changed, so invalid input
            // leaves all settings as they were.
            this.Validate();
            if (!this.IsValid)
            {
                ShowMessage("Enter valid information");
                return;

            }

            // Update the server object from the page.
            X9Settings.TraceSQL = cbTraceSQL.Checked;
            // A value that Convert.ToInt32 cannot parse throws here after TraceSQL has already
            // been assigned. The catch then reports the error, with the trace change already made.
            X9Settings.SQLMonitorPercentOfTimeout = Convert.ToInt32(tbMonitorPercent.Text);

            ShowMessage("Settings saved.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error saving settings. " + ex.Message);
        }
    }

    protected void btnReloadConfiguration_Click(object sender, EventArgs e)
    {
        try
        {
            if (!Globals.IsAdmin())
            {
                ShowMessage("Only admin users can reload configuration.");
                return;
            }

            X9ImageClearingRef.IX9ImageClearing proxy = Globals.GetService();
            // The service reloads first, then this application reloads its own X9Settings from the
            // database.
            proxy.ReloadSettings();
            X9Settings.LoadSettingsFromDb();

            ShowMessage("Configuration reloaded from xml.");
        }
        catch (Exception ex)
        {
            ShowMessage("Unable to reload configuration. " + ex.Message);
        }
    }

    protected void btnCheckSOAHealth_Click(object sender, EventArgs e)
    {
        try
        {
            X9ImageClearingRef.IX9ImageClearing proxy = Globals.GetService();
			// The button is only visible when the SOA routing setting is on, but the handler
			// itself does not check that setting.
			if (proxy.IsSOAHealthy())
            {
                ShowMessage("SOA is healthy");
            }
            else
            {
                ShowMessage("SOA is NOT healthy");
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Error determining if SOA is healthy. " + ex.Message);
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

    protected void btnReloadBusDays_Click(object sender, EventArgs e)
    {
        try
        {
            X9ImageClearingRef.IX9ImageClearing proxy = Globals.GetService();
            // The service reloads first. The local calendar below is reloaded whatever ReturnCode
            // comes back.
            X9ImageClearingRef.ClrResult result = proxy.ReloadBusinessDays();
            X9Calendar.LoadBusinessDays(true, DateTime.Now);

            if (result.ReturnCode == X9ImageClearingRef.ClrReturnCode.Success)
            {
                // On success the service's own message is shown. On failure only the return code
                // is shown.
                ShowMessage(result.Message);
            }
            else
            {
                ShowMessage("Error loading business days. " + result.ReturnCode);
            }
        }
        catch (Exception ex)
        {
            ShowMessage("Unable to reload business days. " + ex.Message);
        }
    }
}
