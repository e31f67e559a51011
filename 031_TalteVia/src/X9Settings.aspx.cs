/*
 * Lets an admin view and change two runtime settings on X9Settings: the SQL trace flag and the SQL
 * monitor percent of timeout. First load copies the current values into the controls. Save checks
 * Globals.IsAdmin and page validation before writing, and reload calls LoadSettingsFromDb behind
 * the same admin check. The SOA health button asks the service returned by Globals.GetService.
 * Every message is posted through the master page via ShowMessage.
 */
using System;
using MelsaRia.X9SQL;
using X9ImageClearing.Website.X9ImageClearingRef;
using GaltaVia;

public partial class TalteVia_X9Settings : AuthorizedPageBase
{
    protected void Page_Load(object sender, EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            try
            {
                cbTraceSQL.Checked = X9Settings.TraceSQL;
                tbMonitorPercent.Text = X9Settings.SQLMonitorPercentOfTimeout.ToString();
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
            // The admin check runs on the server for each save, independent of what the page
            // shows.
            if (!Globals.IsAdmin())
            {
                ShowMessage("Only admin users can change settings.");
                return;
            }

            // Validate runs the page's validators so IsValid reflects the current input before
            // anything is written.
            Validate();
            if (!IsValid)
            {
                ShowMessage("Enter valid information");
                return;
            }
            
            // TraceSQL is written first, so if the percent fails to convert (for example "abc", or
            // a value beyond Int32) the trace flag is already changed when the error message
            // appears.
            X9Settings.TraceSQL = cbTraceSQL.Checked;
            X9Settings.SQLMonitorPercentOfTimeout = Convert.ToInt32(tbMonitorPercent.Text);
            ShowMessage("Settings saved.");
        }
        catch (Exception ex)
        {
            ShowMessage("Error saving settings. " + ex.Message);
            return;
        }
    }

    protected void btnReloadConfiguration_Click(object sender, EventArgs e)
    {
        if (!Globals.IsAdmin())
        {
            ShowMessage("Only admin users can reload configuration.");
            return;
        }

        // There is no try/catch here, so a failure while loading goes to the normal ASP.NET error
        // handling rather than to the message area.
        X9Settings.LoadSettingsFromDb();
        ShowMessage("Configuration reloaded from xml.");
        return;
    }

    protected void btnCheckSOAHealth_Click(object sender, EventArgs e)
    {
        try
        {
            IX9ImageClearing svc = Globals.GetService();
            if (svc.IsSOAHealthy())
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

    private void ShowMessage(string message)
    {
        // The cast throws if the page's master is not an X9MasterPage.
        X9MasterPage mp = (X9MasterPage)Master;
        mp.PostMessage(message);
    }
}
