/*
 * Loads one page of an image file and, when Transform runs, builds a second bitmap from it for
 * printing, then moves OutputLocation for the chosen PositionOnCanvas. The settings do nothing
 * until Transform runs, either directly or through Scale. Each run replaces the previous result,
 * and Image returns whichever bitmap is current.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace MelsaRia.IRDPrint.x9Out
{
    /// <summary>
    /// One page of an image file made ready for an IRD: cropped (InputCrop, inches of the source),
    /// rotated, scaled onto the canvas (best fit or custom factors), inverted, rendered at DPI and
    /// positioned on the canvas (OutputLocation, inches). Transform() makes Image.
    /// </summary>
    public class WorkImage : IDisposable
    {
        private Bitmap m_source;
        private Bitmap m_image;

        public WorkImage(string path, int index)
        {
            // The page is copied into m_source inside this block, so the file is closed and
            // released as soon as the block ends.
            using (Image file = Image.FromFile(path))
            {
                // An index of 0, or any index past the last page, leaves the first page active.
                if (index > 0 && index < file.GetFrameCount(FrameDimension.Page))
                {
                    file.SelectActiveFrame(FrameDimension.Page, index);
                }
                // A resolution of 1 or less counts as missing and becomes 200 dpi, because the
                // inch-based crop and size arithmetic multiplies and divides by it.
                xDPI = file.HorizontalResolution > 1 ? file.HorizontalResolution : 200;
                yDPI = file.VerticalResolution > 1 ? file.VerticalResolution : 200;
                m_source = new Bitmap(file);
                m_source.SetResolution(xDPI, yDPI);
            }
            DPI = xDPI;
            ScaleMethod = ampSCALE.OS_BEST_FIT;
            CustomScaleValues = new PointF(1, 1);
            PositionOnCanvas = ampPOSITION.UpperLeft;
            Rotation = ampROTATION.Angle0;
        }

        public int DX { get { return m_source.Width; } }
        public int DY { get { return m_source.Height; } }
        public float xDPI { get; private set; }
        public float yDPI { get; private set; }
        public float DPI { get; set; }

        public RectangleF InputCrop { get; set; }
        public PointF OutputLocation { get; set; }
        public SizeF CanvasSize { get; set; }
        public RectangleF PrintablePage { get; set; }
        public ampSCALE ScaleMethod { get; set; }
        public PointF CustomScaleValues { get; set; }
        public ampPOSITION PositionOnCanvas { get; set; }
        public ampROTATION Rotation { get; set; }
        public bool Invert { get; set; }

        /// <summary>
        /// The transformed image, or the source page until Transform has run.
        /// </summary>
        public Image Image
        {
            get { return m_image ?? m_source; }
        }

        public void Scale(float x, float y)
        {
            ScaleMethod = ampSCALE.NS_CUSTOM;
            CustomScaleValues = new PointF(x, y);
            Transform();
        }

        public int Transform()
        {
            // Crop, given in inches of the source; an empty crop keeps the whole page.
            Rectangle crop = new Rectangle(0, 0, DX, DY);
            // The crop is converted from inches to pixels per axis. For example, X 1 and width 2
            // on a 200 dpi page start at pixel 200 and span 400 pixels. The intersection clips any
            // part of the crop that runs off the page.
            if (InputCrop.Width > 0 && InputCrop.Height > 0)
            {
                crop = Rectangle.Intersect(crop, Rectangle.Round(new RectangleF(InputCrop.X * xDPI, InputCrop.Y * yDPI, InputCrop.Width * xDPI, InputCrop.Height * yDPI)));
            }
            // A crop entirely outside the page intersects to an empty rectangle; Transform then
            // returns -1 and leaves the earlier Image in place.
            if (crop.Width <= 0 || crop.Height <= 0)
            {
                return -1;
            }

            using (Bitmap part = m_source.Clone(crop, PixelFormat.Format32bppArgb))
            {
                // The angles turn counter-clockwise; RotateFlip turns clockwise.
                switch (Rotation)
                {
                    case ampROTATION.Angle90: part.RotateFlip(RotateFlipType.Rotate270FlipNone); break;
                    case ampROTATION.Angle180: part.RotateFlip(RotateFlipType.Rotate180FlipNone); break;
                    case ampROTATION.Angle270: part.RotateFlip(RotateFlipType.Rotate90FlipNone); break;
                }
                // After a quarter turn, the bitmap's width lies along the source's vertical axis,
                // so the width is converted to inches with yDPI and the height with xDPI.
                bool turned = Rotation == ampROTATION.Angle90 || Rotation == ampROTATION.Angle270;
                float wIn = part.Width / (turned ? yDPI : xDPI);
                float hIn = part.Height / (turned ? xDPI : yDPI);

                float sx = CustomScaleValues.X, sy = CustomScaleValues.Y;
                // Best fit takes the smaller ratio so that both sides fit the canvas. For example,
                // an 8.5 by 4 inch page on a 6 by 3 canvas gets min(0.706, 0.75) = 0.706. Without
                // a canvas size the page keeps its own size.
                if (ScaleMethod == ampSCALE.OS_BEST_FIT)
                {
                    sx = sy = 1;
                    if (CanvasSize.Width > 0 && CanvasSize.Height > 0)
                    {
                        sx = sy = Math.Min(CanvasSize.Width / wIn, CanvasSize.Height / hIn);
                    }
                }

                float dpi = DPI > 0 ? DPI : xDPI;
                // Each side is at least one pixel. Continuing the example at 200 dpi, w =
                // round(8.5 × 0.706 × 200) = 1200 and h = round(4 × 0.706 × 200) = 565.
                int w = Math.Max(1, (int)Math.Round(wIn * sx * dpi));
                int h = Math.Max(1, (int)Math.Round(hIn * sy * dpi));
                Bitmap result = new Bitmap(w, h, PixelFormat.Format32bppArgb);
                result.SetResolution(dpi, dpi);
                using (Graphics g = Graphics.FromImage(result))
                using (ImageAttributes attributes = new ImageAttributes())
                {
                    if (Invert)
                    {
                        // The matrix maps each colour channel c to 1 − c and keeps alpha, which
                        // gives a negative.
                        attributes.SetColorMatrix(new ColorMatrix(new float[][] {
                            new float[] { -1, 0, 0, 0, 0 }, new float[] { 0, -1, 0, 0, 0 }, new float[] { 0, 0, -1, 0, 0 },
                            new float[] { 0, 0, 0, 1, 0 }, new float[] { 1, 1, 1, 0, 1 } }));
                    }
                    g.InterpolationMode = InterpolationMode.HighQualityBilinear;
                    g.DrawImage(part, new Rectangle(0, 0, w, h), 0, 0, part.Width, part.Height, GraphicsUnit.Pixel, attributes);
                }
                // The earlier result is disposed here, so a caller holding the old Image must not
                // use it after another Transform.
                if (m_image != null)
                {
                    m_image.Dispose();
                }
                m_image = result;

                // Place the result on the canvas.
                float outW = w / dpi, outH = h / dpi;
                // The offset is added to the current OutputLocation, so each Center or LowerRight
                // run moves it again, while UpperLeft leaves it unchanged. In the example, the
                // result is 6 by 2.825 inches, so centring shifts Y by 0.0875 and X by 0.
                if (PositionOnCanvas == ampPOSITION.Center)
                {
                    OutputLocation = new PointF(OutputLocation.X + (CanvasSize.Width - outW) / 2, OutputLocation.Y + (CanvasSize.Height - outH) / 2);
                }
                else if (PositionOnCanvas == ampPOSITION.LowerRight)
                {
                    OutputLocation = new PointF(OutputLocation.X + CanvasSize.Width - outW, OutputLocation.Y + CanvasSize.Height - outH);
                }
            }
            return 0;
        }

        public void Dispose()
        {
            // Both fields are set to null, so Image returns null after Dispose and a second
            // Dispose does nothing.
            if (m_image != null) { m_image.Dispose(); m_image = null; }
            if (m_source != null) { m_source.Dispose(); m_source = null; }
        }
    }
}
