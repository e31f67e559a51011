/*
 * Acts as an x9Out output that renders nothing. Each int-returning operation passes its name, and
 * sometimes its arguments, to x9Trace and returns 0. The void operations either do nothing or only
 * trace. Property setters throw their values away, except DPI and Duplex, which are stored in
 * fields. Open reports no XIP and StartDocument hands back job ID 0, so a caller running the usual
 * open, document, page and IRD sequence gets success at every step and no output is produced.
 */
using MelsaRia.Internal;

namespace MelsaRia.IRDPrint.x9Out
{
    public class x9GDI : x9Out, System.IDisposable
    {
        /// <summary>
        /// The argument is ignored and every field keeps its default, so WorkFolder stays null
        /// until it is set or first read.
        /// </summary>
        public x9GDI(string s)
        {

        }

        /// <summary>
        /// Write-only setters like this one accept a value and keep nothing, so these settings
        /// cannot be read back through this class.
        /// </summary>
        public System.Drawing.RectangleF Bounds { set { } }

        public int Close()
        {
            x9Trace.WriteLine("x9GDI::Close");
            return 0;
        }

        public int Comment(string s)
        {
            x9Trace.WriteLine("x9PDF::Comment: " + s);
            return 0;
        }

        public ampCOMPRESSION Compression { set { } }

        public int DeleteAllFonts()
        {
            x9Trace.WriteLine("x9PDF::DeleteAllFonts");
            return 0;
        }

        public int DeleteFont(int index) {
            x9Trace.WriteLine("x9GDI::DeleteFont: " + index.ToString());
            return 0;
        }

        public bool DisableMargins { set { } }

        private int m_dpi;
        public int DPI { set { m_dpi = value; } }

        private ampDUPLEX m_duplex;
        public ampDUPLEX Duplex { set { m_duplex = value; } }

        public int EndDocument()
        {
            x9Trace.WriteLine("x9GDI::EndDocument");
            return 0;
        }

        public int EndIRD()
        {
            x9Trace.WriteLine("x9GDI::EndIRD");
            return 0;
        }

        public int EndPage()
        {
            x9Trace.WriteLine("x9GDI::EndPage");
            return 0;
        }

        public string File { set { } }

        public int FirstPage { set { } }

        public x9Font Font { set { } }

        public bool GenerateSemaphoreFiles { set { } }

        public int Image(string path, int index, bool bVOID)
        {
            x9Trace.WriteLine("x9GDI::Image: " + path);
            return 0;
        }

        public System.Drawing.RectangleF InputDimensions { set { } }

        public void JobSeparator() { }
        public int LoadFont(string font, int index)
        {
            x9Trace.WriteLine("x9GDI::LoadFont: " + font);
            return 0;
        }

        /// <summary>
        /// hasXIP is set to false before tracing, so the out value is false on every return.
        /// </summary>
        public int Open(out bool hasXIP)
        {
            hasXIP = false;
            x9Trace.WriteLine("x9GDI::Open");
            return 0;
        }
        public int PageCount { set { } }
        public ampPOSITION Position { set { } }

        public void Rect(double x, double y, double w, double h, int rectType, int rectPattern) { }

        public void Reset()  { }

        public void ResetFont() { }

        public bool ReverseImage { set { } }

        public ampROTATION Rotation { set { } }

        public void SendFont() { }

        public void SetCursor(double cpi, double lpi) { }

        public void SetFont(int id) { }

        public void SetFont(int typeface, double height, ampFONT_ORIENTATION orientation, double pitch, ampFONT_SPACING spacing, ampFONT_STROKE stroke, ampFONT_STYLE style, string symbolSet, int underline) { }

        public void SetPaper(ampPAPER amp, pclPAPER pcl, gdiPAPER gdi, float w, float h)
        {
            x9Trace.WriteLine("x9GDI::SetPaper");
        }

        public void SetScale(ampSCALE scale)
        {
            x9Trace.WriteLine("x9GDI::SetScale");
        }

        public void SetScale(float hScale, float vScale)
        {
            x9Trace.WriteLine("x9GDI::SetScale");
        }

        public int StartPage()
        {
            x9Trace.WriteLine("x9GDI::StartPage");
            return 0;
        }

        /// <summary>
        /// jobID is always 0, so the IDs this output returns cannot tell one job from another.
        /// </summary>
        public int StartDocument(string documentName, out uint jobID)
        {
            x9Trace.WriteLine("x9GDI::StartDocument");
            jobID = 0;
            return 0;
        }

        public int StartIRD(int side, string ece, double x, double y, double w, double h)
        {
            // All placement arguments are traced but none of them are kept, and no IRD is sized or
            // drawn.
            x9Trace.WriteLine("x9GDI::StartIRD (side: " + side.ToString() + ", ece: " + ece + ", x: " + x.ToString() + ", y: " + y.ToString() + ", w: " + w.ToString() + ", h: " + h.ToString() + ")");
            return 0;
        }

        public int Text(string text, ampALIGNMENT verticalAlignment, ampALIGNMENT horizontalAlignment, ampALIGNMENT relativeAlignment, int startLocation)
        {
            x9Trace.WriteLine("x9GDI::Text: " + text);
            return 0;
        }

        public int Tray { set { } }

        private string _WorkFolder;

        #region IDisposable Support
        /// <summary>
        /// Set once by Dispose(bool); no other member checks it.
        /// </summary>
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// Passes true to the virtual overload, so a derived class that overrides Dispose(bool)
        /// sees a managed dispose. No finalizer here ever takes the false path.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion

        public string WorkFolder
        {
            get
            {
                // A null or empty folder is replaced by an empty string, so the getter never
                // returns null. Unlike x9Image, no default folder path is supplied.
                if (string.IsNullOrEmpty(_WorkFolder))
                {
                    _WorkFolder = "";
                }
                return _WorkFolder;
            }

            set
            {
                _WorkFolder = value;
            }
        }
    }
}
