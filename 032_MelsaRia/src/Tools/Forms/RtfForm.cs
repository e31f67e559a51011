/*
 * A resizable window that fills itself with a read-only rich text box. Text is added line by line
 * through AppendLine, or directly through the public rtbLicense field.
 */
using System;
using System.Windows.Forms;

namespace MelsaRia.Tools.Forms
{
    /// <summary>
    /// A window showing rich text (licence agreement, diagnostics).
    /// </summary>
    public class RtfForm : Form
    {
        /// <summary>
        /// ReadOnly stops the user from editing the text. Code can still add to it through
        /// AppendText.
        /// </summary>
        public RichTextBox rtbLicense = new RichTextBox { Dock = DockStyle.Fill, ReadOnly = true };

        public RtfForm()
        {
            Width = 640;
            Height = 480;
            StartPosition = FormStartPosition.CenterParent;
            Controls.Add(rtbLicense);
        }

        public bool WordWrap
        {
            get { return rtbLicense.WordWrap; }
            set { rtbLicense.WordWrap = value; }
        }

        public void AppendLine(string line)
        {
            // Each call adds one line followed by the platform newline.
            rtbLicense.AppendText(line + Environment.NewLine);
        }
    }
}
