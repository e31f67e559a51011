/*
 * Wraps one x9Out interface, taken from either a printer or a file device, and forwards document,
 * page, font, text and image calls to it. The constructor opens the interface and sets its paper
 * from the form. StartDocument sets the paper again once the document has started. Each call is
 * skipped when no interface was obtained, and the int-returning ones then give 0x0b. Otherwise
 * they return the interface's own code, and StartDocument treats 0 as success. EndDocument also
 * closes and resets the interface after ending the document.
 */
using MelsaRia.IRDPrint.x9Out;
using System.Drawing;

namespace MelsaRia.IRDPrint.Formatters
{
    internal class x9DOC : x9BASE
    {
        /// <summary>
        /// Null when the device gave no interface; each method checks it before use.
        /// </summary>
        private MelsaRia.IRDPrint.x9Out.x9Out m_x9Out;

        /// <summary>
        /// device must be an x9Printer or an x9File: any other type makes the as-cast null, and the
        /// GetIF call then throws. form must be an x9Form_Implementation, or the cast throws
        /// InvalidCastException.
        /// </summary>
        public x9DOC(OutputDevices.x9Device device, x9Form form)
        {
            if (device is OutputDevices.x9Printer)
            {
                OutputDevices.x9Printer printer = device as OutputDevices.x9Printer;
                m_x9Out = printer.GetIF(null);
            }
            else
            {
                OutputDevices.x9File fileDevice = device as OutputDevices.x9File;
                m_x9Out = fileDevice.GetIF(null);
            }

            if (m_x9Out != null)
            {
                bool hasXIP;
                m_x9Out.Open(out hasXIP);


                x9Form_Implementation formSpec = (x9Form_Implementation)form;
                m_x9Out.SetPaper(formSpec.AMP, formSpec.PCL, formSpec.GDI, formSpec.Width, formSpec.Height);

            }
        }

        /// <summary>
        /// Returns EndDocument's code; Close and Reset run afterwards whatever that code is.
        /// </summary>
        public int EndDocument()
        {
            int n = 0x0b;
            if (m_x9Out != null)
            {
                n = m_x9Out.EndDocument();
                m_x9Out.Close();
                m_x9Out.Reset();
            }
            return n;
        }

        public int EndPage()
        {
            int n = 0x0b;
            if (m_x9Out != null)
            {
                n = m_x9Out.EndPage();
            }
            return n;
        }

        /// <summary>
        /// The crop, scale, position, rotation, DPI and reverse flag are set as properties on the
        /// interface just before the Image call, rather than passed to it.
        /// </summary>
        public int Image(
                string filename,
                int index,
                RectangleF inputCrop,
                global::ampSCALE scaling,
                PointF customScale,
                global::ampPOSITION position,
                global::ampROTATION rotation,
                int dpi,
                bool reverseImage, bool watermark)
        {
            int n = 0x0b;
            if (m_x9Out != null)
            {
                m_x9Out.InputDimensions = inputCrop;

                // Only the X_Y and CUSTOM modes use the explicit factors in customScale; every
                // other mode passes the enum, and customScale is ignored.
                if ((scaling == ampSCALE.ampSCALE_X_Y) || (scaling == ampSCALE.ampSCALE_CUSTOM))
                {
                    m_x9Out.SetScale(customScale.X, customScale.Y);
                }
                else
                {
                    m_x9Out.SetScale(scaling);
                }

                m_x9Out.Position = position;
                m_x9Out.Rotation = rotation;
                m_x9Out.DPI = dpi;
                m_x9Out.ReverseImage = reverseImage;

                n = m_x9Out.Image(filename, index, watermark);
            }
            return n;
        }

        public void SetBounds(RectangleF r)
        {
            if (m_x9Out != null)
            {
                m_x9Out.Bounds = r;
            }
        }

        public void SetFont(int typeface, double fontHeight, double fontPitch, global::ampFONT_STROKE nStroke, global::ampFONT_STYLE nStyle, global::ampFONT_SPACING nSpace, global::ampFONT_ORIENTATION nOrient, int nFontID, string szSymbolSet, int nUnderline)
        {
            if (m_x9Out != null)
            {
                // Arguments are forwarded in the interface's order (height, orientation, pitch,
                // spacing, stroke, style), not in this method's order.
                m_x9Out.SetFont(typeface, fontHeight, nOrient, fontPitch, nSpace, nStroke, nStyle, szSymbolSet, nUnderline);
            }
        }

        public int StartDocument(string docName, x9Form form, out uint jobID)
        {
            int n = 0x0b;
            jobID = 0;
            if (m_x9Out != null)
            {

                n = m_x9Out.StartDocument(docName, out jobID);
                // Paper is reapplied only when the document started with code 0; jobID stays 0
                // when no interface exists.
                if (n == 0)
                {
                    x9Form_Implementation formSpec = (x9Form_Implementation)form;
                    m_x9Out.SetPaper(formSpec.AMP, formSpec.PCL, formSpec.GDI, formSpec.Width, formSpec.Height);
                }
            }
            return n;
        }

        public int StartPage()
        {
            int n = 0x0b;
            if (m_x9Out != null)
            {
                n = m_x9Out.StartPage();
            }
            return n;
        }

        public int Text(string text, int cch, global::ampALIGNMENT verticalAlignment, global::ampALIGNMENT horizontalAlignment, global::ampALIGNMENT relativeAlignment)
        {
            int n = 0x0b;
            if (m_x9Out != null)
            {
                // The cursor is moved to the same fixed point before every text call.
                m_x9Out.SetCursor(6d, 7.2);

                // cch must lie between 0 and text.Length, or Substring throws
                // ArgumentOutOfRangeException; the last argument is always 0.
                n = m_x9Out.Text(text.Substring(0, cch), verticalAlignment, horizontalAlignment, relativeAlignment, 0);
            }
            return n;
        }
    }
}
