using System;
using System.Drawing;
using System.Windows.Forms;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// The progress dialog X9Lib shows during long native operations: a bar, a label and a Cancel
    /// button that sets cancelled.
    /// </summary>
    internal class FormProgress : Form
    {
        internal ProgressBar progressBarItems;
        internal Label labelProgress;
        internal bool cancelled;

        public FormProgress()
        {
            Text = "X9Lib";
            ClientSize = new Size(360, 100);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            progressBarItems = new ProgressBar { Location = new Point(12, 12), Size = new Size(336, 20) };
            labelProgress = new Label { Location = new Point(12, 40), Size = new Size(336, 20) };
            var buttonCancel = new Button { Text = "Cancel", Location = new Point(273, 66), Size = new Size(75, 25) };
            buttonCancel.Click += (s, e) => cancelled = true;
            Controls.AddRange(new Control[] { progressBarItems, labelProgress, buttonCancel });
        }
    }
}
