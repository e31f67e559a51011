using System.Drawing;
using PdfSharp.Drawing;

namespace MelsaRia.IRDPrint.OutputDevices
{
    /// <summary>
    /// PDFsharp's netstandard build draws at an XPoint only; the PDF device hands it a PointF.
    /// </summary>
    internal static class XGraphicsEx
    {
        public static void DrawImage(this XGraphics g, XImage image, PointF point)
        {
            g.DrawImage(image, point.X, point.Y);
        }
    }
}
