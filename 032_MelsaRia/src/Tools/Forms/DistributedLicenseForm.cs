/*
 * A modal dialog for the distributed licence settings. The constructor loads the current values
 * through DistributedSettings.Load into a check box and two text boxes. Pressing OK runs Save,
 * which writes each value back with axConfig.SaveOrAddAppSetting. The three public properties read
 * the controls directly, so they always reflect what is on screen.
 */
using System.Windows.Forms;

namespace MelsaRia.Tools.Forms
{
    /// <summary>
    /// Edits the DistributedSettings; OK saves them to the program's config file.
    /// </summary>
    public class DistributedLicenseForm : Form
    {
        private readonly CheckBox chkEnabled = new CheckBox { Text = "Use distributed licence folders", Left = 12, Top = 12, Width = 400 };
        private readonly TextBox txtPrimary = new TextBox { Left = 130, Top = 44, Width = 330 };
        private readonly TextBox txtSecondary = new TextBox { Left = 130, Top = 76, Width = 330 };

        /// <summary>
        /// When set, saving tells the user that the program must be restarted.
        /// </summary>
        public bool SaveRequiresRestart { get; set; } = true;

        public bool DistributedEnabled => chkEnabled.Checked;

        public string PrimaryFolder => txtPrimary.Text;

        public string SecondaryFolder => txtSecondary.Text;

        public DistributedLicenseForm()
        {
            // The controls start from the stored appSettings values, so reopening the dialog shows
            // what was last saved.
            var settings = new DistributedSettings();
            settings.Load();
            chkEnabled.Checked = settings.DistributedEnabled;
            txtPrimary.Text = settings.PrimaryFolder;
            txtSecondary.Text = settings.SecondaryFolder;

            Text = "Distributed License";
            Width = 490;
            Height = 180;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            var ok = new Button { Text = "OK", Left = 300, Top = 108, DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", Left = 385, Top = 108, DialogResult = DialogResult.Cancel };
            // Only OK has a Click handler. Cancel or Escape closes the dialog and leaves the
            // config file untouched.
            ok.Click += (s, e) => Save();
            AcceptButton = ok;
            CancelButton = cancel;
            Controls.AddRange(new Control[]
            {
                chkEnabled,
                new Label { Text = "Primary folder", Left = 12, Top = 47, Width = 115 }, txtPrimary,
                new Label { Text = "Secondary folder", Left = 12, Top = 79, Width = 115 }, txtSecondary,
                ok, cancel
            });
        }

        private void Save()
        {
            // bool.ToString writes "True" or "False". GetConfigValueAsBool compares ignoring case,
            // so the value reads back as the same bool on the next Load.
            axConfig.SaveOrAddAppSetting("DistributedEnabled", DistributedEnabled.ToString());
            // Each SaveOrAddAppSetting call opens, saves and refreshes the config file on its own,
            // so three writes happen, one per key.
            axConfig.SaveOrAddAppSetting("DistributedPrimaryFolder", PrimaryFolder);
            axConfig.SaveOrAddAppSetting("DistributedSecondaryFolder", SecondaryFolder);
            if (SaveRequiresRestart)
                MessageBox.Show("Restart the program to use the new settings.", Text);
        }
    }
}
