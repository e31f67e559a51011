/*
 * Renders an IRD onto a 300-pixel-per-inch bitmap through System.Drawing, driven by x9Out calls.
 * StartIRD creates the Bitmap and a Graphics whose page unit is inches. Image, Rect and Text then
 * draw onto it in inch coordinates relative to the IRD's top-left corner, and each returns early
 * while no Graphics exists. Placement state such as Bounds, scaling, position, rotation, input
 * crop and the current font is set beforehand by property, SetScale and SetFont calls, and read at
 * draw time. A status file under WorkFolder counts bundles: the constructor increments the count
 * and, for the first bundle only, picks an output folder kept in a static field shared by all
 * instances, which Open then creates.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using MelsaRia.Internal;

namespace MelsaRia.IRDPrint.x9Out
{
    public abstract class x9Image : x9Out, IDisposable
    {
        /// <summary>
        /// LoadFont and Text ask for fonts by these family names, and GetFont logs when the
        /// installed family it gets back differs.
        /// </summary>
        public const string OCRAFontName = "OCR A Extended";
        public const string MICRFontName = "MICR";

        public abstract int EndIRD();

        protected string IRDPrintPath { get; set; }

        /// <summary>
        /// Backing property for Rotation, so Image and Text see the same angle that Rotation and
        /// Reset set.
        /// </summary>
        private ampROTATION Angle
        {
            get { return m_angle; }

            set
            {
                x9Trace.WriteLine("x9Image::Angle - " + value.ToString());
                m_angle = value;
            }
        }

        private ampROTATION m_angle = ampROTATION.Angle0;

        /// <summary>
        /// Replaced by each StartIRD; derived classes reach the drawn IRD through it.
        /// </summary>
        internal Bitmap Bitmap { get; set; }

        private double CPI { get; set; }

        private PointF CursorPosition { get; set; }

        /// <summary>
        /// Horizontal and vertical factors handed to WorkImage. They start as (0,0) until SetScale
        /// or Reset assigns them, and only the two-float SetScale sets values other than (1,1).
        /// </summary>
        private PointF CustomScale { get; set; }

        private PointF m_customScale = new PointF(1, 1);

        /// <summary>
        /// Set by every drawing call and cleared by the constructor and StartIRD, so it tells
        /// whether anything has been drawn on the current IRD.
        /// </summary>
        internal bool DirtyPage { get; set; }

        protected string RNLPath { get; set; }

        protected Graphics Graphics { get; set; }

        private double LPI { get; set; }

        private ampSCALE Scale { get; set; }

        protected int Side { get; set; }

        /// <summary>
        /// IRD rectangle in page inches, as given to StartIRD. Its X and Y are subtracted from
        /// every drawing coordinate, so page positions land on the bitmap, whose origin is the
        /// IRD's top-left corner.
        /// </summary>
        private RectangleF IRDSize { get; set; }

        protected string ECE { get; set; }

        public x9Image(string s, string workFolder)
        {
            x9Trace.WriteLine("x9Image::x9Image (" + s + ")");
            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            System.Diagnostics.Trace.WriteLine("AssemblyName: " + baseDirectory);
            IRDPrintPath = baseDirectory;
            WorkFolder = workFolder;

            // The bundle count persists in the status file across instances. Only the instance
            // that brings the count to 1 picks an output folder; later ones keep the static folder
            // already chosen.
            var statusFile = new IrdStatusFile(WorkFolder);
            var status = statusFile.Get();
            status.BundleCount = status.BundleCount + 1;
            statusFile.Save(status);

            if (status.BundleCount == 1)
            {
                if (s.StartsWith("file://"))
                {
                    s = s.Substring(7);
                    if (s.Length > 2 && s[0] == '/' && s[2] == ':')
                        s = s.Substring(1);
                }

                // The folder is the input's directory plus its file name without extension, so
                // C:/out/run.x9 gives C:/out/run.
                string baseFolder = Path.Combine(Path.GetDirectoryName(s), Path.GetFileNameWithoutExtension(s));
                Folder = baseFolder;

                // If that folder exists, the suffixes (1), (2) and so on are tried in order,
                // giving C:/out/run (1) when only the plain name is taken; the loop stops after
                // (99).
                for (int n = 1; n < 100; n++)
                {
                    if (Directory.Exists(Folder))
                        Folder = baseFolder + " (" + n.ToString() + ")";
                    else
                        break;
                }
            }

            DirtyPage = false;
        }

        public RectangleF Bounds
        {
            private get { return m_bounds; }

            set
            {
                x9Trace.WriteLine("x9Image::Bounds - " + value.ToString());
                m_bounds = value;
            }
        }

        private RectangleF m_bounds = new RectangleF(0, 0, 0, 0);

        public int Close()
        {
            x9Trace.WriteLine("x9Image::Close");
            return 0;
        }

        public int Comment(string s)
        {
            x9Trace.WriteLine("x9Image::Comment - " + s);
            return 0;
        }

        public ampCOMPRESSION Compression
        {
            get { return m_compression; }

            set
            {
                x9Trace.WriteLine("x9Image::Compression - " + value.ToString());
                m_compression = value;
            }
        }

        private ampCOMPRESSION m_compression = ampCOMPRESSION.G4TIFF;

        public int DeleteAllFonts()
        {
            x9Trace.WriteLine("x9Image::DeleteAllFonts");
            return 0;
        }

        public int DeleteFont(int index)
        {
            x9Trace.WriteLine("x9Image::DeleteFont");
            return 0;
        }

        public bool DisableMargins
        {
            private get { return m_disableMargins; }

            set
            {
                x9Trace.WriteLine("x9Image::DisableMargins - " + value.ToString());
                m_disableMargins = value;
            }
        }

        private bool m_disableMargins = false;

        public int DPI
        {
            private get { return m_dpi; }

            set
            {
                x9Trace.WriteLine("x9Image::DPI - " + value.ToString());
                m_dpi = value;
            }
        }

        private int m_dpi = 200;

        public ampDUPLEX Duplex
        {
            private get { return m_duplex; }

            set
            {
                x9Trace.WriteLine("x9Image::Duplex - " + value.ToString());
                m_duplex = value;
            }
        }

        private ampDUPLEX m_duplex = ampDUPLEX.LongEdge;

        public int EndDocument()
        {
            x9Trace.WriteLine("x9Image::EndDocument");
            return 0;
        }

        /// <summary>
        /// Walks the list returned by GetImageDecoders for a codec whose FormatID equals the
        /// format's Guid, and returns null when none matches, so callers must handle null.
        /// </summary>
        protected ImageCodecInfo GetEncoder(ImageFormat format)
        {
            ImageCodecInfo[] codecs = ImageCodecInfo.GetImageDecoders();
            foreach (var codec in codecs)
            {
                if (codec.FormatID == format.Guid)
                {
                    return codec;
                }
            }
            return null;
        }

        public int EndPage()
        {
            x9Trace.WriteLine("x9Image::EndPage");
            return 0;
        }

        public string File { private get; set; }

        private string _WorkFolder;

        public string WorkFolder
        {
            get
            {
                // With no folder set, a fixed default folder is returned and stored, so the status
                // file and later reads use it.
                if (string.IsNullOrEmpty(_WorkFolder))
                {
                    _WorkFolder = "c:\\work";
                }
                return _WorkFolder;
            }

            set
            {
                // A value containing .ird anywhere is treated as a file path and reduced to its
                // directory, so passing an IRD file name gives the folder that holds it.
                if (value.Contains(".ird"))
                    _WorkFolder = Path.GetDirectoryName(value);
                else
                    _WorkFolder = value;
            }
        }

        /// <summary>
        /// Backed by the static s_folder, so the folder chosen by the first bundle's constructor is
        /// seen by every later instance, including those whose constructors skip the choice.
        /// </summary>
        protected string Folder
        {
            get { return s_folder; }

            set
            {
                s_folder = value;
            }
        }
        public int FirstPage { private get; set; }

        public bool GenerateSemaphoreFiles { private get; set; }

        /// <summary>
        /// Renders one input image. WorkImage loads the image at path and index, and applies the
        /// crop, scale, position, rotation and invert settings. The result is drawn at its physical
        /// size, and bVOID adds an outlined VOID over it. Nothing is drawn when Transform returns
        /// non-zero, yet the method still returns 0 on every path that completes.
        /// </summary>
        public int Image(string path, int index, bool bVOID)
        {
            if (Graphics == null) return 0;

            WorkImage img = null;
            System.Drawing.Image gdiImage = null;

            try
            {
                x9Trace.WriteLine("x9Image::Image - " + path + ", " + index.ToString()
                + " (" + bVOID.ToString() + ")"
                );

                // The page counts as dirty even if Transform later returns non-zero and nothing is
                // drawn.
                DirtyPage = true;

                x9Trace.WriteLine("IMAGE:Image");
                x9Trace.WriteLine("  path: " + path);
                x9Trace.WriteLine("  bounds: " + Bounds.ToString());
                x9Trace.WriteLine("  ird: " + IRDSize.ToString());
                x9Trace.WriteLine("  inp: " + InputDimensions.ToString());
                x9Trace.WriteLine("  out: " + Bounds.ToString());
                x9Trace.WriteLine("  scaling: " + Scale.ToString() + " [" + CustomScale.ToString() + "]");
                x9Trace.WriteLine("  pos: " + Position.ToString());
                x9Trace.WriteLine("  rot: " + Angle.ToString());
                x9Trace.WriteLine("  reverse: " + ReverseImage.ToString());
                x9Trace.WriteLine("");

                img = new WorkImage(path, index);
                img.InputCrop = InputDimensions;

                // When the crop height is above 6, the source file is copied into the output
                // Folder and the copy's path is kept in RNLPath.
                if (InputDimensions.Height > 6) RNLPath = axFile.CopyFile(path, Folder);

                // Bounds are in page inches, and subtracting the IRD origin gives the spot on the
                // bitmap. For example, Bounds at (2.5, 1.0) with an IRD at (2.0, 0.5) places the
                // image at (0.5, 0.5).
                img.OutputLocation = new PointF(Bounds.X - IRDSize.X, Bounds.Y - IRDSize.Y);
                img.CanvasSize = new SizeF(Bounds.Width, Bounds.Height);
                img.PrintablePage = new RectangleF(0, 0, IRDSize.Width, IRDSize.Height);

                x9Trace.WriteLine("pp: " + img.PrintablePage.ToString());

                // With a zero-width or zero-height Bounds, the whole IRD size is used as the
                // canvas instead.
                if (img.CanvasSize.Width == 0 || img.CanvasSize.Height == 0)
                    img.CanvasSize = IRDSize.Size;

                img.DPI = DPI;

                img.ScaleMethod = Scale;
                img.CustomScaleValues = CustomScale;
                img.PositionOnCanvas = Position;
                img.Rotation = Angle;
                img.Invert = ReverseImage;

                if (img.Transform() == 0)
                {
                    gdiImage = img.Image;

                    // The draw position is read back from img after Transform rather than
                    // recomputed from Bounds.
                    double ix = img.OutputLocation.X;
                    double iy = img.OutputLocation.Y;

                    x9Trace.WriteLine("ix: " + ix.ToString() + ", iy: " + iy.ToString());

                    try
                    {
                        // Drawn at its physical size given in full: libgdiplus (Mono) scales an
                        // image drawn at a point wrongly when the page unit is inches.
                        Graphics.DrawImage(gdiImage, (float)ix, (float)iy, gdiImage.Width / gdiImage.HorizontalResolution, gdiImage.Height / gdiImage.VerticalResolution);
                    }
                    catch (Exception e)
                    {
                        x9Trace.WriteLine(e);
                        throw;
                    }

                    if (bVOID)
                    {
                        GraphicsPath gpath = new GraphicsPath();
                        StringFormat strFormat = new StringFormat();
                        Pen pen = new Pen(Color.Red, 0.01f);

                        FontFamily _fontFamily = new FontFamily("Arial");

                        // emSize is the smaller of DX / xDPI / 2.44 and DY / yDPI / 0.74. For
                        // example, DX 1200 with xDPI 200 gives about 2.46, DY 500 with yDPI 200
                        // gives about 3.38, and 2.46 is used.
                        float dx = (float)img.DX / img.xDPI / 2.44f;
                        float dy = (float)img.DY / img.yDPI / 0.74f;

                        float emSize = (dx < dy) ? dx : dy;

                        // The path is laid out at the image origin only to obtain its bounds; the
                        // translation below decides where it is drawn.
                        gpath.AddString("VOID", _fontFamily, (int)FontStyle.Regular, emSize, new PointF((float)ix, (float)iy), strFormat);
                        RectangleF rect = gpath.GetBounds();

                        GraphicsState state = Graphics.Save();

                        // Moves the path so its bounding box is centred in a 5.75 by 2.75 area
                        // whose top-left is (ix, iy). The -rect offsets cancel where the glyphs
                        // actually begin, and half the leftover width and height is added. Save
                        // and Restore keep this shift out of later drawing.
                        Graphics.TranslateTransform(-rect.X + (float)ix + (5.75f - rect.Width) / 2, -rect.Y + (float)iy + (2.75f - rect.Height) / 2);
                        Graphics.DrawPath(pen, gpath);

                        gpath.Dispose();
                        strFormat.Dispose();
                        pen.Dispose();

                        Graphics.Restore(state);
                    }
                }
            }
            finally
            {
                // Both the drawn image and the WorkImage are disposed here, also when DrawImage
                // throws and the exception is rethrown.
                if (gdiImage != null) { gdiImage.Dispose(); gdiImage = null; }
                if (img != null) { img.Dispose(); img = null; }
            }
            return 0;
        }

        public RectangleF InputDimensions
        {
            private get { return m_inputDimensions; }

            set
            {
                x9Trace.WriteLine("x9Image::InputDimensions - " + value.ToString());
                m_inputDimensions = value;
            }
        }

        private RectangleF m_inputDimensions = new RectangleF(0, 0, 0, 0);

        public void JobSeparator()
        {
            x9Trace.WriteLine("x9Image::JobSeparator");
        }
        /// <summary>
        /// System.Drawing substitutes another family instead of throwing when the requested one is
        /// not installed, so the name check is the only sign of it; the substitute is still
        /// returned and used.
        /// </summary>
        private Font GetFont(string familyName, float emSize, FontStyle style)
        {
            Font newFont = new Font(familyName, emSize, style);
            if (!newFont.Name.Contains(familyName))
            {
                x9Log.LogInformationMessage(string.Format("Font {0} not loaded.  Using {1} instead", familyName, newFont.Name));
            }
            return newFont;
        }

        /// <summary>
        /// Maps a font file name to a font and stores it under the index's string form, overwriting
        /// any earlier font at that index. Names starting with micr give MICR at 12 points, and the
        /// three OCR A names give sizes 10, 10 and 12; only micr and ocra6-9.sfp go through
        /// GetFont's substitution log. Any other name stores null, so a later SetFont with that
        /// index selects no font.
        /// </summary>
        public int LoadFont(string font, int index)
        {
            try
            {
                x9Trace.WriteLine("x9Image::LoadFont " + index.ToString() + " -> " + font);

                Font f = null;

                if (font.StartsWith("micr"))
                {
                    f = GetFont(MICRFontName, 12, FontStyle.Regular);
                }
                else
                if (font == "ocra6-9.sfp")
                {
                    f = GetFont(OCRAFontName, 10, FontStyle.Regular);
                }
                else
                if (font == "ocra6-8.sfp")
                {
                    f = new Font(OCRAFontName, 10, FontStyle.Regular);
                }
                else
                if (font == "ocra6-12.sfp")
                {
                    f = new Font(OCRAFontName, 12, FontStyle.Regular);
                }

                m_fontTable[index.ToString()] = f;
                return 0;
            }
            catch (Exception e)
            {
                x9Log.LogErrorMessage(e, "Unable to load font " + font);
                return -1;
            }
        }

        /// <summary>
        /// Resets FrontCount in the status file, then uses the BundleCount the constructor stored,
        /// so it must follow construction. For the first bundle it creates a missing folder and
        /// returns 1 with hasXIP true. It returns 200 with hasXIP false when the folder already
        /// exists, and CREATE_FOLDER_FAILED if creation throws. Any later bundle returns 1 with
        /// hasXIP true.
        /// </summary>
        public int Open(out bool hasXIP)
        {
            x9Trace.WriteLine("x9Image::Open - " + Folder);
            hasXIP = false;

            var statusFile = new IrdStatusFile(WorkFolder);
            var status = statusFile.Get();
            status.FrontCount = 0;
            statusFile.Save(status);

            if (status.BundleCount == 1)
            {
                if (!Directory.Exists(Folder))
                {
                    x9Trace.WriteLine("  directory does not exist");
                    try
                    {
                        Directory.CreateDirectory(Folder);

                        //
                        // let UI know that we are working on one image
                        //
                        hasXIP = true;
                        return 1;
                    }
                    catch (Exception e)
                    {
                        x9Trace.WriteLine(e);
                        return (int)x9Result.Code.CREATE_FOLDER_FAILED;
                    }
                }

                return 200;
            }
            else
            {
                //
                // let UI know that we are working on multiple images
                //
                hasXIP = true;
            }

            return 1;
        }
        public int PageCount { private get; set; }
        public ampPOSITION Position
        {
            private get { return m_position; }

            set
            {
                x9Trace.WriteLine("x9Image::Position - " + value.ToString());
                m_position = value;
            }
        }

        private ampPOSITION m_position = ampPOSITION.LowerRight;

        /// <summary>
        /// Fills a rectangle given in page inches after moving it to IRD coordinates. rectType 1
        /// fills white and 2 fills a grey taken from pattern; every other value, including 0 and 3
        /// to 5, fills black.
        /// </summary>
        public void Rect(double x, double y, double w, double h, int rectType, int pattern)
        {
            if (Graphics == null)
                return;

            x9Trace.WriteLine("x9Image::Rect (" + x.ToString() + ", " + y.ToString() + ", " + w.ToString() + ", " + h.ToString() + ", " + rectType.ToString() + ", " + pattern.ToString());

            DirtyPage = true;

            SolidBrush brush = new SolidBrush(Color.Black);

            switch (rectType)
            {
                case 0:
                    break;

                case 1:
                    brush = new SolidBrush(Color.White);
                    break;

                case 2:
                    // pattern works as a darkness percentage: 25 gives 255 * 0.75 = 191, 100 gives
                    // black and 0 gives white. Above 100, c goes negative, and Color.FromArgb
                    // rejects that with an exception.
                    int c = (int)(255 * ((100 - pattern) / 100f));
                    brush = new SolidBrush(Color.FromArgb(c, c, c));
                    break;

                case 3:
                    break;

                case 4:
                    break;

                case 5:
                    break;
            }

            Graphics.FillRectangle(brush, (float)x - IRDSize.X, (float)y - IRDSize.Y, (float)w, (float)h);
        }

        /// <summary>
        /// Restores per-image drawing state between images and leaves fonts, Bounds and the IRD
        /// alone. The values set here (DPI 300, UpperLeft) differ from the field initializers (200,
        /// LowerRight), so a fresh instance draws differently until Reset runs.
        /// </summary>
        public void Reset()
        {
            x9Trace.WriteLine("x9Image::Reset");

            ReverseImage = false;
            Scale = ampSCALE.OS_BEST_FIT;
            CustomScale = new PointF(1, 1);
            DPI = 300;
            Position = ampPOSITION.UpperLeft;
            InputDimensions = new Rectangle(0, 0, 0, 0);
            Angle = ampROTATION.Angle0;
        }

        public void ResetFont()
        {
            x9Trace.WriteLine("x9Image::ResetFont");
        }

        public bool ReverseImage { private get; set; }

        public ampROTATION Rotation
        {
            get => Angle;

            set
            {
                x9Trace.WriteLine("x9Image::Rotation - " + value.ToString());
                Angle = value;
            }
        }

        public void SendFont()
        {
            x9Trace.WriteLine("x9Image::SendFont");
            if (m_font != null)
            { }
        }

        public void SetCursor(double cpi, double lpi)
        {
            x9Trace.WriteLine("x9Image::SetCursor - " + cpi.ToString() + ", " + lpi.ToString());
        }

        public void SetFont(int id)
        {
            x9Trace.WriteLine("x9Image::SetFont " + id.ToString());
            // A missing id clears the font, so following Text calls measure as zero size and draw
            // nothing.
            if (!m_fontTable.TryGetValue(id.ToString(), out m_font))
            {
                m_font = null;
            }
        }

        public void SetFont(int typeface,
                            double height,
                            ampFONT_ORIENTATION orientation,
                            double pitch,
                            ampFONT_SPACING spacing,
                            ampFONT_STROKE stroke,
                            ampFONT_STYLE style,
                            string symbolSet,
                            int underline)
        {
            x9Trace.WriteLine("x9Image::SetFont (typeface: " + typeface.ToString() + ", height: " + height.ToString() + ")");
            // Only the four typeface codes below produce a font; any other code clears the current
            // font, so Text draws nothing until another font is chosen. height goes to Font as its
            // size in points.
            switch (typeface)
            {
                case 2:
                    m_font = new Font("Courier", (float)height, FontStyle.Regular);
                    break;

                case 4148:
                    m_font = new Font("Arial", (float)height, FontStyle.Regular);
                    break;

                case 16602:
                    // A height of 6 is raised to 8 for this typeface and the next; other heights
                    // pass through unchanged.
                    if (height == 6)
                        height = 8;
                    m_font = new Font("Arial", (float)height, FontStyle.Bold);
                    break;

                case 31402:
                    if (height == 6)
                        height = 8;
                    m_font = new Font("Wingdings", (float)height, FontStyle.Bold);
                    break;

                default:
                    m_font = null;
                    break;
            }
        }

        public void SetPaper(ampPAPER amp, pclPAPER pcl, gdiPAPER gdi, float w, float h)
        {
            x9Trace.WriteLine("x9Image::SetPaper (" + w.ToString() + ", " + h.ToString() + ")");
        }

        public void SetScale(ampSCALE scale)
        {
            x9Trace.WriteLine("x9Image::SetScale (" + scale.ToString() + ")");
            // Choosing a named scale drops any earlier custom factors by resetting them to (1,1).
            Scale = scale;
            CustomScale = new PointF(1, 1);
        }

        public void SetScale(float hScale, float vScale)
        {
            x9Trace.WriteLine("x9Image::SetScale (" + hScale.ToString() + ", " + vScale.ToString() + ")");
            // Explicit factors always switch the method to NS_CUSTOM, and both reach WorkImage at
            // the next Image call.
            Scale = ampSCALE.NS_CUSTOM;
            CustomScale = new PointF(hScale, vScale);
        }

        public int StartDocument(string documentName, out uint jobID)
        {
            x9Trace.WriteLine("x9Image::StartDocument (" + documentName + ")");
            jobID = 0;
            return 0;
        }

        /// <summary>
        /// Starts a new IRD: the rectangle is kept in page inches and a fresh white bitmap is made
        /// at 300 pixels per inch, so w 6 and h 2.75 give 1800 by 825 pixels. Image, Rect and Text
        /// do nothing until this has run, because they return early while Graphics is null.
        /// </summary>
        public int StartIRD(int side, string ece, double x, double y, double w, double h)
        {
            x9Trace.WriteLine("x9Image::StartIRD (side: " + side.ToString() + ", ece: " + ece + ", x: " + x.ToString() + ", y: " + y.ToString() + ", w: " + w.ToString() + ", h: " + h.ToString() + ")");
            Side = side;
            // ece is trimmed, so a null ece throws here.
            ECE = ece.Trim();
            IRDSize = new RectangleF((float)x, (float)y, (float)w, (float)h);

            x9Trace.WriteLine("irdSize: " + IRDSize.ToString());

            // The cast truncates, so a width of 6.001 inches still gives 1800 pixels.
            Bitmap = new Bitmap((int)(w * 300), (int)(h * 300));
            Bitmap.SetResolution(300, 300);

            Graphics = Graphics.FromImage(Bitmap);
            Graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;
            // With the page unit in inches, every later coordinate, size and pen width on this
            // Graphics is in inches, and the resolution set above maps one inch to 300 pixels.
            Graphics.PageUnit = GraphicsUnit.Inch;

            // Fills the page with white, so areas left undrawn are white rather than the new
            // bitmap's transparent default.
            Graphics.FillRectangle(new SolidBrush(Color.White), 0, 0, IRDSize.Width, IRDSize.Height);

            DirtyPage = false;

            return 0;
        }

        public int StartPage()
        {
            x9Trace.WriteLine("[IMAGE] StartPage");
            return 0;
        }

        /// <summary>
        /// Measures with the same typographic format and trailing spaces that Text draws with,
        /// inside a 100 by 100 layout box. With no font it returns zero size, which makes the
        /// alignment steps treat the block as empty.
        /// </summary>
        private SizeF MeasureString(string s)
        {
            if (m_font != null)
            {
                StringFormat sf = StringFormat.GenericTypographic;
                sf.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;

                return Graphics.MeasureString(s, m_font, new SizeF(100, 100), sf);
            }
            else
                return new SizeF(0, 0);
        }

        /// <summary>
        /// Draws text, split on newlines, into the Bounds box at the current rotation. The box is
        /// moved to an anchor corner, and the graphics are translated and rotated there. The whole
        /// block is then placed by verticalAlignment and horizontalAlignment. Each line is shifted
        /// within the block by relativeAlignment and stacked downward by its measured height. The
        /// graphics state is saved and restored, so the transform does not leak into later calls.
        /// </summary>
        public int Text(string text, ampALIGNMENT verticalAlignment, ampALIGNMENT horizontalAlignment, ampALIGNMENT relativeAlignment, int startLocation)
        {
            if (Graphics == null)
                return 0;

            x9Trace.WriteLine("x9Image::Text: " + text);
            x9Trace.WriteLine("  bounds: " + Bounds.ToString());
            x9Trace.WriteLine("  alignment: " + verticalAlignment.ToString() + ", " + horizontalAlignment.ToString() + ", " + relativeAlignment.ToString());
            x9Trace.WriteLine("  graphics: " + (Graphics != null).ToString());
            x9Trace.WriteLine("  rotation: " + Angle.ToString());

            float tweakSometimesX = 0,
                  tweakSometimesY = 0;

            // Text starting with this phrase gets a trailing period and the block moves 0.095 inch
            // left. Bounds is widened by 0.1 inch through the property, so the wider box stays for
            // later calls too.
            if (text.StartsWith("Do not endorse"))
            {
                text += ".";
                Bounds = new RectangleF(Bounds.X, Bounds.Y, Bounds.Width + 0.1f, Bounds.Height);
                tweakSometimesX = -0.095f;
            }

            RectangleF boundsPlus;
            // Rotated text is re-anchored at a corner of Bounds: bottom-left for Angle90 and
            // top-right for Angle180 and Angle270, with width and height swapped for 90 and 270.
            // For example, Bounds (1, 2, 3, 0.5) at Angle90 gives (1, 2.5, 0.5, 3).
            switch (Angle)
            {
                case ampROTATION.Angle90:
                    boundsPlus = new RectangleF(Bounds.X, Bounds.Bottom, Bounds.Height, Bounds.Width);
                    break;

                case ampROTATION.Angle180:
                    boundsPlus = new RectangleF(Bounds.Right, Bounds.Y, Bounds.Width, Bounds.Height);
                    break;

                case ampROTATION.Angle270:
                    boundsPlus = new RectangleF(Bounds.Right, Bounds.Top, Bounds.Height, Bounds.Width);
                    break;

                default:
                    boundsPlus = Bounds;
                    break;
            }

            GraphicsState state = Graphics.Save();

            Graphics.TranslateTransform(boundsPlus.X - IRDSize.X, boundsPlus.Y - IRDSize.Y);
            // Rotates by 360 minus the integer value of Angle after the translation, so the turn
            // happens about the anchor corner.
            Graphics.RotateTransform((360) - (int)Angle);

            x9Trace.WriteLine("  textBox: " + boundsPlus.ToString());

            DirtyPage = true;

            // Alignment works in the rotated frame, with the origin at the anchor corner and the
            // re-anchored box's width and height.
            RectangleF printableArea = new RectangleF(0, 0, boundsPlus.Width, boundsPlus.Height);

            string[] split = text.Split('\n');

            x9Trace.WriteLine("  nrLines: " + split.Length.ToString());

            SizeF blockSize = MeasureString(text);
            x9Trace.WriteLine("  sz: " + blockSize.ToString());

            PointF blockPosition;
            float cx = tweakSometimesX;
            float cy = tweakSometimesY;

            //
            // handle misreading
            //
            if (text == "ê")
            {
                // For this single glyph the x offset replaces any earlier tweak: -0.485 inch in
                // boxes narrower than 1 inch, otherwise 0.05.
                if (boundsPlus.Width < 1)
                {
                    cx = -0.485f;
                }
                else
                    cx = 0.05f;
            }

            // Bracketed text at Angle90 switches to OCR A at 12 points. The change is kept in
            // m_font, so it also applies to later Text calls until SetFont runs again.
            if (Angle == ampROTATION.Angle90 && text.Contains("[") && text.Contains("]"))
            {
                m_font = new Font(OCRAFontName, 12);
            }

            // In a box 1 inch tall with a block 0.3 tall, cy gains 0.35 for Center and 0.7 for
            // Far, added to any tweak already in cy.
            switch (verticalAlignment)
            {
                case ampALIGNMENT.Near:
                    break;

                case ampALIGNMENT.Center:
                    cy += (printableArea.Height - blockSize.Height) / 2;
                    break;

                case ampALIGNMENT.Far:
                    cy += printableArea.Height - blockSize.Height;
                    break;
            }

            switch (horizontalAlignment)
            {
                case ampALIGNMENT.Near:
                    break;

                case ampALIGNMENT.Center:
                    cx += (printableArea.Width - blockSize.Width) / 2;
                    break;

                case ampALIGNMENT.Far:
                    cx += printableArea.Width - blockSize.Width;
                    break;
            }

            blockPosition = new PointF(cx, cy);

            x9Trace.WriteLine("  blockPosition: " + blockPosition.ToString());

            StringFormat sf = StringFormat.GenericTypographic;
            sf.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
            sf.LineAlignment = StringAlignment.Near;
            sf.Alignment = StringAlignment.Near;

            foreach (string s in split)
            {
                // Blank lines are skipped without advancing Y, so empty lines close up; with no
                // font selected no line is drawn.
                if (s == null || s.Trim() == "" || m_font == null) continue;

                SizeF lineSize = MeasureString(s);
                x9Trace.WriteLine("  lineSize: " + lineSize.ToString());

                StringFormat stringFormat = StringFormat.GenericTypographic;
                RectangleF sizeOfText = new RectangleF(0.0f,
                                                       0.0f,
                                                       1000.0f,
                                                       1000.0f);
                CharacterRange[] ranges = { new CharacterRange(0, s.Length) };

                stringFormat.SetMeasurableCharacterRanges(ranges);

                Region[] measuredRanges =
                    this.Graphics.MeasureCharacterRanges(s,
                                                        m_font,
                                                        sizeOfText,
                                                        stringFormat);
                RectangleF boundsOfText = measuredRanges[0].GetBounds(this.Graphics);
                x9Trace.WriteLine("  nnn: " + boundsOfText.ToString());

                //
                // alignments
                //
                cx = blockPosition.X;
                // Both coordinates restart from the block position for each line, so
                // relativeAlignment offsets do not build up from line to line.
                cy = blockPosition.Y;

                switch (relativeAlignment)
                {
                    case ampALIGNMENT.Near:
                        break;

                    case ampALIGNMENT.Center:
                        // Each line is aligned against the whole block's measured width: a 2-inch
                        // block and a 1.2-inch line give 0.4 extra for Center and 0.8 for Far.
                        cx += (blockSize.Width - lineSize.Width) / 2;
                        break;

                    case ampALIGNMENT.Far:
                        cx += blockSize.Width - lineSize.Width;
                        break;
                }

                Graphics.DrawString(s,
                          m_font,
                          Brushes.Black,
                          new PointF(cx,
                                     cy),
                          sf);

                // Only drawn lines move Y down, each by its own measured height.
                blockPosition.Y += lineSize.Height;
            }

            Graphics.Restore(state);

            return 0;
        }

        public int Tray { private get; set; }

        #region IDisposable Support

        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Marks the instance disposed the first time; later calls return without effect.
        /// </summary>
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

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion

        /// <summary>
        /// Fonts stored by LoadFont, keyed by the decimal string of the index and looked up the
        /// same way by SetFont(int).
        /// </summary>
        private Dictionary<string, Font> m_fontTable = new Dictionary<string, Font>();
        /// <summary>
        /// Current font for MeasureString and Text; while it is null, measurements are zero and
        /// Text draws nothing.
        /// </summary>
        private Font m_font = null;

        static string s_folder = "";
    }
}
