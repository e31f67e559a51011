/*
 * Contract for one output of the IRD renderer, through which pages, IRD sides, images, text,
 * rectangles and fonts are passed with their placement. All setup is by write-only properties,
 * WorkFolder being the only one that can also be read back, and 14 of the 25 calls return an int
 * while the rest return nothing. Start and End calls come in pairs for documents, pages and IRD
 * sides.
 */
using System.Drawing;

namespace MelsaRia.IRDPrint.x9Out
{
    /// <summary>
    /// One output of the IRD renderer (a printer, TIF files or nothing): it is handed pages, IRD
    /// sides, images and text in inches. x9GDI, x9Image and x9TIF implement it.
    /// </summary>
    public interface x9Out
    {
        RectangleF Bounds { set; }
        ampCOMPRESSION Compression { set; }
        bool DisableMargins { set; }
        int DPI { set; }
        ampDUPLEX Duplex { set; }
        string File { set; }
        int FirstPage { set; }
        bool GenerateSemaphoreFiles { set; }
        RectangleF InputDimensions { set; }
        int PageCount { set; }
        ampPOSITION Position { set; }
        bool ReverseImage { set; }
        ampROTATION Rotation { set; }
        int Tray { set; }
        string WorkFolder { get; set; }

        /// <summary>
        /// Besides its int result, Open hands back hasXIP through an out parameter.
        /// </summary>
        int Open(out bool hasXIP);
        int Close();
        void Reset();
        int Comment(string s);
        /// <summary>
        /// The job ID comes back as an unsigned out value next to the int result.
        /// </summary>
        int StartDocument(string documentName, out uint jobID);
        int EndDocument();
        int StartPage();
        int EndPage();
        int StartIRD(int side, string ece, double x, double y, double w, double h);
        int EndIRD();
        void JobSeparator();
        int Image(string path, int index, bool bVOID);
        int Text(string text, ampALIGNMENT verticalAlignment, ampALIGNMENT horizontalAlignment, ampALIGNMENT relativeAlignment, int startLocation);
        void Rect(double x, double y, double w, double h, int rectType, int pattern);
        int LoadFont(string font, int index);
        int DeleteFont(int index);
        int DeleteAllFonts();
        void SendFont();
        void ResetFont();
        void SetFont(int id);
        /// <summary>
        /// Describes a font by all its attributes, unlike the SetFont(int id) overload above, which
        /// picks one by number.
        /// </summary>
        void SetFont(int typeface, double height, ampFONT_ORIENTATION orientation, double pitch, ampFONT_SPACING spacing, ampFONT_STROKE stroke, ampFONT_STYLE style, string symbolSet, int underline);
        void SetCursor(double cpi, double lpi);
        /// <summary>
        /// The paper is given three ways at once, as amp, pcl and gdi enum values, along with its
        /// width and height as floats.
        /// </summary>
        void SetPaper(ampPAPER amp, pclPAPER pcl, gdiPAPER gdi, float w, float h);
        void SetScale(ampSCALE scale);
        void SetScale(float hScale, float vScale);
    }
}
