/*
 * Shows an image supplied as raw bytes in an auto-scrolling panel. The caller sets m_buf before
 * the form loads. The load handler then decodes the bytes and sizes the picture box to the image's
 * pixel dimensions, so the panel shows scrollbars for images larger than itself.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace MelsaRia.X9SQL.Forms
{
    public partial class FrmImageViewer : Form
    {
        public FrmImageViewer()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Read only once, in the Load handler, so it must be assigned before the form is shown.
        /// Null leaves the picture box empty, and undecodable bytes produce an error message box
        /// instead of an image.
        /// </summary>
        public byte[] m_buf;
        private void FrmImageViewer_Load(object sender, EventArgs e)
        {
            try
            {
                panel1.Top = 0;
                panel1.Left = 0;
                pictureBox1.Left = 0; pictureBox1.Top = 0;
                int offset = 25;
                // The panel takes the form's outer size minus 25 on each axis. For example, a form
                // 669 pixels wide gives a panel 644 pixels wide.
                panel1.Width = this.Width - offset;
                panel1.Height = this.Height - offset;
                if (m_buf != null)
                {
                    // change byte[] to Image type
                    System.IO.MemoryStream ms1 = new System.IO.MemoryStream(m_buf, 0, m_buf.Length);
                    Image ImageVal = Image.FromStream(ms1);
                    pictureBox1.Image = ImageVal;
                    pictureBox1.Width = ImageVal.Size.Width;
                    pictureBox1.Height = ImageVal.Size.Height;
                    // GDI+ needs the source stream to stay open for as long as the Image is in
                    // use, so the stream is disposed together with the form rather than at the end
                    // of this method.
                    this.Disposed += (s, a) => ms1.Dispose();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Error opening image");
            }
        }
    }
}
