/*
 * Prints IRD images straight to a System.Drawing printer. Print copies the tray names and side
 * offsets from the IRD into fields, sets up a duplex PrintDocument with zero margins and the IRD's
 * paper size, then calls PrintDocument.Print, which raises PrintDocument_PrintPage once per page
 * before it returns. The handler reads those fields plus the inherited page state (m_images,
 * m_imageIndex, m_isPageSide1, m_isPageSeparator) to draw up to nUp images per side, and its
 * finally block advances that state to decide whether another page follows. GetIrd loads each
 * image and DrawAtSize draws it, while PrinterBounds supplies the hard margins used to place
 * images from the paper edge.
 */
namespace MelsaRia.IRDPrint.OutputDevices
{
    public class x9Direct_Printer : x9Printer
    {
        /// <summary>
        /// Placeholder name meaning the system default printer; Print never copies it into the
        /// PrintDocument, so the document keeps its default printer.
        /// </summary>
        public const string DefaultPrinter = "<Default Printer>";

        /// <summary>
        /// Passed to the base class and, like DefaultPrinter, treated in Print as naming no
        /// particular printer.
        /// </summary>
        internal const string DeviceName = "Direct Printer";

        /// <summary>
        /// Tray names copied from the IRD by Print and read on every page: the separator tray for
        /// separator sheets, the main tray otherwise.
        /// </summary>
        private string m_separatorTray;

        private string m_mainTray;

        /// <summary>
        /// Per-side offsets in the page's hundredths of an inch, added to each page's start point
        /// and truncated to whole hundredths when used.
        /// </summary>
        private float m_front_Xoffset = 0f;

        private float m_front_Yoffset = 0f;

        private float m_back_Xoffset = 0f;

        private float m_back_Yoffset = 0f;

        //
        // Summary:
        //     Class constructor
        public x9Direct_Printer()
            : base(DeviceName)
        {
            // Starts on the placeholder, so the system default printer is used unless a printed
            // IRD names another.
            PrinterName = DefaultPrinter;
        }

        private void PrintDocument_PrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs e)
        {
            // With nothing to print the handler stops at once; this return is outside the try, so
            // the finally that advances page state does not run.
            if (m_images == null || m_images.Length < 1)
            {
                e.HasMorePages = false;
                return;
            }
            try
            {
                // Hard margins in hundredths of an inch; with OriginAtMargins off the Graphics
                // origin sits at the printable area's corner, so subtracting them measures
                // positions from the paper edge.
                PrinterBounds printerBounds = new PrinterBounds(e);
                System.Drawing.Printing.PaperSource paperSource = new System.Drawing.Printing.PaperSource();
                paperSource.SourceName = (m_isPageSeparator ? m_separatorTray.Trim() : m_mainTray.Trim());
                // A name containing "auto" or "default" in any letter case, or an empty name,
                // leaves the page on the printer's own paper source.
                if (!paperSource.SourceName.ToLower().Contains("auto") && !paperSource.SourceName.ToLower().Contains("default") && !string.IsNullOrEmpty(paperSource.SourceName))
                {
                    e.PageSettings.PaperSource = paperSource;
                }
                if (m_isPageSeparator)
                {
                    string s = "This is a SEPARATOR sheet.\n\r It is not valid for any use.\n\r Not Valid--Void\n\r Void";
                    System.Drawing.Font font = new System.Drawing.Font("Arial", 8f);
                    System.Drawing.Brush brush = new System.Drawing.SolidBrush(System.Drawing.Color.Black);
                    // The text box starts half an inch from the left and one inch from the top of
                    // the paper and is 5 by 2 inches; the return below still runs the finally,
                    // which steps through the separator sheet's two sides.
                    System.Drawing.RectangleF rectangleF = new System.Drawing.RectangleF(50 - printerBounds.HardMarginLeft, 100 - printerBounds.HardMarginTop, 500f, 200f);
                    e.Graphics.DrawString(s, font, brush, rectangleF);
                    return;
                }
                // Vertical step between stacked images, using the qualified height for qualified
                // returns.
                float slotHeight = x9Size.NonQualifiedHeight.Inches100;
                if (m_isQualifiedReturn)
                {
                    slotHeight = x9Size.QualifiedHeight.Inches100;
                }
                // Offsets are cast to int, so 12.7 becomes 12 hundredths.
                int xoffsetFrontBack = (int)(IsFront ? m_front_Xoffset : m_back_Xoffset);
                int yoffsetFrontBack = (int)(IsFront ? m_front_Yoffset : m_back_Yoffset);
                System.Drawing.PointF point = new System.Drawing.PointF(0 - printerBounds.HardMarginLeft + xoffsetFrontBack, 0 - printerBounds.HardMarginTop + yoffsetFrontBack);
                // RNL pages hold one item: on the front, the letter image (the same path with "_F"
                // changed to "_L") is drawn at the top, and a failure to load it is only logged;
                // the IRD itself is drawn two slots down on both sides.
                if (m_isRNL)
                {
                    System.Drawing.Image ird = GetIrd(m_imageIndex);
                    if (ird != null && IsFront)
                    {
                        string letterPath = "";
                        try
                        {
                            letterPath = m_images[m_imageIndex].Replace("_F", "_L");
                            System.Drawing.Image image = System.Drawing.Image.FromFile(letterPath);
                            if (image != null)
                            {
                                DrawAtSize(e.Graphics, image, point);
                                image.Dispose();
                            }
                        }
                        catch (System.Exception ex)
                        {
                            MelsaRia.IRDPrint.x9Log.LogErrorMessage(ex, "Unable to print letter " + letterPath);
                        }
                    }
                    point.Y += slotHeight * 2f;
                    DrawAtSize(e.Graphics, ird, point);
                    ird.Dispose();
                    return;
                }
                // A single image on this paper type is pushed down two slots to sit at the bottom
                // of the sheet.
                if (m_nUp == 1 && m_PaperType == MelsaRia.IRDPrint.Formatters.PaperType.NonQualified_1up_11inch_AtBottom)
                {
                    point.Y += slotHeight * 2f;
                }
                // Up to four images are stacked one slot apart; indexes past the end of m_images
                // draw the void front or rear image through GetIrd, which fills the empty slots of
                // a short last sheet.
                DrawImage(m_imageIndex, point, e.Graphics);
                if (m_nUp > 1)
                {
                    point.Y += slotHeight;
                    DrawImage(m_imageIndex + 1, point, e.Graphics);
                }
                if (m_nUp > 2)
                {
                    point.Y += slotHeight;
                    DrawImage(m_imageIndex + 2, point, e.Graphics);
                }
                if (m_nUp > 3)
                {
                    point.Y += slotHeight;
                    DrawImage(m_imageIndex + 3, point, e.Graphics);
                }
            }
            catch (System.Exception ex)
            {
                HandleException(ex, "Error with printing page", true);
            }
            finally
            {
                // Side 1 always has a side 2 to follow; after side 2, another sheet follows only
                // while images remain. With 5 images at 2-up, sheets start at indexes 0, 2 and 4;
                // after the third sheet's side 2 the test 4 + 2 < 5 fails and printing stops, with
                // the sixth slot void.
                e.HasMorePages = (m_isPageSide1 || (!m_isPageSide1 && m_imageIndex + m_nUp < m_images.Length));
                if (e.HasMorePages)
                {
                    if (!m_isPageSide1)
                    {
                        // The index moves only after side 2, so both sides of a sheet draw the
                        // same images.
                        m_imageIndex += m_nUp;
                    }
                    m_isPageSide1 = !m_isPageSide1;
                }
                // When the last sheet ends and separators are on, a separator sheet follows:
                // separator mode starts on side 1, and side 1 always asks for side 2. After side
                // 2, with the index unchanged and no images left, this block turns separator mode
                // off and resets to side 1.
                if (!e.HasMorePages && m_genSeparatorPages)
                {
                    if (!m_isPageSeparator)
                    {
                        m_isPageSeparator = true;
                        e.HasMorePages = true;
                        m_isPageSide1 = true;
                    }
                    else if (m_isPageSide1)
                    {
                        e.HasMorePages = true;
                        m_isPageSide1 = false;
                    }
                    else
                    {
                        m_isPageSeparator = false;
                        m_isPageSide1 = true;
                    }
                }
            }
        }

        //
        // Summary:
        //     Print from an IRD file
        //
        //
        // Parameters:
        //   ird:
        //     IRD with printing properties
        //
        // Returns:
        //     x9Result object of status
        public override x9Result Print(MelsaRia.IRDPrint.Formatters.x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                ird.Validate();
                // Later steps overwrite this result; an unsuccessful result from
                // PrintIntermediateTIFs returns before any printer setup.
                result = PrintIntermediateTIFs(ird);
                if (!result.Success)
                {
                    return result;
                }
                // A tray description set directly on the IRD takes precedence over the tray
                // object's own description.
                m_separatorTray = ((ird.SeparatorTrayDescription == null) ? ird.SeparatorTray.Description : ird.SeparatorTrayDescription);
                m_mainTray = ((ird.MainTrayDescription == null) ? ird.MainTray.Description : ird.MainTrayDescription);
                m_front_Xoffset = ird.FrontSideOffsets.X;
                m_front_Yoffset = ird.FrontSideOffsets.Y;
                m_back_Xoffset = ird.BackSideOffsets.X;
                m_back_Yoffset = ird.BackSideOffsets.Y;
                // An IRD that names the placeholder leaves the current PrinterName as it is.
                if (ird.PrinterName != DefaultPrinter)
                {
                    PrinterName = ird.PrinterName;
                }
                // Paper size in hundredths of an inch, truncated to int; 8.5 by 11 inches gives
                // 850 by 1100.
                System.Drawing.Printing.PaperSize paperSize = new System.Drawing.Printing.PaperSize("IRDPaper", (int)ird.PaperSizeX.Inches100, (int)ird.PaperSizeY.Inches100);
                System.Drawing.Printing.PrintDocument printDocument = new System.Drawing.Printing.PrintDocument();
                // Empty or placeholder names leave the PrintDocument on the system default
                // printer.
                if (!string.IsNullOrEmpty(PrinterName) && PrinterName != DeviceName && PrinterName != DefaultPrinter)
                {
                    printDocument.PrinterSettings.PrinterName = PrinterName;
                }
                // Long-edge duplex pairs each side-1 page with the side-2 page the handler draws
                // next, as the front and back of one sheet.
                printDocument.PrinterSettings.Duplex = System.Drawing.Printing.Duplex.Vertical;
                printDocument.PrinterSettings.DefaultPageSettings.Margins.Left = 0;
                printDocument.PrinterSettings.DefaultPageSettings.Margins.Right = 0;
                printDocument.PrinterSettings.DefaultPageSettings.Margins.Top = 0;
                printDocument.PrinterSettings.DefaultPageSettings.Margins.Bottom = 0;
                printDocument.PrinterSettings.DefaultPageSettings.PaperSize = paperSize;
                printDocument.PrinterSettings.DefaultPageSettings.PaperSize.RawKind = 119;
                // Keeps the Graphics origin at the printable area's corner, which the hard-margin
                // subtraction in the page handler relies on.
                printDocument.OriginAtMargins = false;
                printDocument.DefaultPageSettings.PaperSize = paperSize;
                printDocument.DefaultPageSettings.PaperSize.RawKind = 119;
                printDocument.DefaultPageSettings.Landscape = false;
                // Print raises PrintPage for every page before it returns, so the fields set above
                // must already be in place, and CleanUp runs only after the last page.
                printDocument.PrintPage += PrintDocument_PrintPage;
                printDocument.Print();
                CleanUp(ird);
            }
            catch (System.x9Exception ex)
            {
                HandleException(ex, "Error printing to printer", false);
                result = ex.Result;
            }
            catch (System.Exception ex)
            {
                result = HandleException(ex, "Error printing to printer", false);
            }
            return result;
        }

        //
        // Summary:
        //     Draw the specified image to the printer
        //
        // Parameters:
        //   imageIndex:
        //     Index into the array of images to be printed
        //
        //   loc:
        //     Location to start printing
        //
        //   g:
        //     Graphics object to write image to
        internal void DrawImage(int imageIndex, System.Drawing.PointF loc, System.Drawing.Graphics g)
        {
            // A failed load makes GetIrd return null and leaves the slot blank; drawing errors go
            // to HandleException rather than ending the page.
            try
            {
                using (System.Drawing.Image image = GetIrd(imageIndex))
                {
                    if (image != null)
                    {
                        DrawAtSize(g, image, loc);
                        image.Dispose();
                    }
                }
            }
            catch (System.Exception ex)
            {
                HandleException(ex, "Unable to draw image", true);
            }
        }

        // Draws the image at its own size in the page's hundredths of an inch (a 2550-pixel IRD at
        // 300 dpi is 850 wide), as DrawImage(image, point) does on Windows; libgdiplus ignores the
        // image's resolution there and draws one hundredth of an inch a pixel. The void IRDs that
        // x9Device makes, sized in hundredths, read back with no resolution: they are drawn so.
        internal static void DrawAtSize(System.Drawing.Graphics g, System.Drawing.Image image, System.Drawing.PointF loc)
        {
            // Without a resolution the sized call would divide by zero, so such images go through
            // the plain call.
            if (image.HorizontalResolution <= 0 || image.VerticalResolution <= 0)
            {
                g.DrawImage(image, loc);
                return;
            }
            g.DrawImage(image, loc.X, loc.Y, image.Width * 100f / image.HorizontalResolution, image.Height * 100f / image.VerticalResolution);
        }

        //
        // Summary:
        //     Get the image to be printed based on whether it is the front/back of the IRD
        //
        // Parameters:
        //   index:
        //     index into the array of images to be printed
        //
        // Returns:
        //     Image object
        //
        // Exceptions:
        //   T:System.Exception:
        internal System.Drawing.Image GetIrd(int index)
        {
            // Front pages load the file named in m_images, and back pages load the same path with
            // "_F" changed to "_B". Indexes at or past the end give the void image for that side.
            // Any load failure is reported and returns null, which callers must allow for.
            try
            {
                if (IsFront)
                {
                    if (index < m_images.Length)
                    {
                        return System.Drawing.Image.FromFile(m_images[index]);
                    }
                    return System.Drawing.Image.FromFile(VoidFrontPath);
                }
                if (index < m_images.Length)
                {
                    return System.Drawing.Image.FromFile(m_images[index].Replace("_F", "_B"));
                }
                return System.Drawing.Image.FromFile(VoidRearPath);
            }
            catch (System.Exception ex)
            {
                HandleException(ex, "Error getting IRD Image from folder", false);
                return null;
            }
        }

        internal override MelsaRia.IRDPrint.x9Out.x9Out GetIF(string file)
        {
            string printerName = GetOutputKey(file).Substring(4);
            return new MelsaRia.IRDPrint.x9Out.x9GDI(printerName);
        }

        internal override string GetOutputKey(string file)
        {
            return "GDI " + (string.IsNullOrEmpty(file.Trim()) ? PrinterName : "file://" + file);
        }

        //
        // Summary:
        //     Gets the File extension for device output
        public override string Extension
        {
            get
            {
                return "gdi";
            }
        }

        //
        // Summary:
        //     True if the device prints to a folder on disk
        public override bool IsPrintToFolder
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Hard margins of the printer for one page, in hundredths of an inch, and the margin
        /// bounds shifted by them.
        /// </summary>
        internal class PrinterBounds
        {
            /// <summary>
            /// GDI GetDeviceCaps indexes for the printable area's offset from the paper edge, in
            /// device pixels.
            /// </summary>
            private const int PHYSICALOFFSETX = 112;

            private const int PHYSICALOFFSETY = 113;

            public readonly System.Drawing.Rectangle Bounds;

            public readonly int HardMarginLeft;

            public readonly int HardMarginTop;

            [System.Runtime.InteropServices.DllImport("gdi32.dll", EntryPoint = "GetDeviceCaps")]
            private static extern int GetDeviceCaps(System.IntPtr hdc, int capindex);

            public PrinterBounds(System.Drawing.Printing.PrintPageEventArgs e)
            {
                if (System.Environment.OSVersion.Platform == System.PlatformID.Unix)
                {
                    // No GDI device context here: the page settings give the hard margins, in
                    // hundredths of an inch.
                    HardMarginLeft = (int)e.PageSettings.HardMarginX;
                    HardMarginTop = (int)e.PageSettings.HardMarginY;
                }
                else
                {
                // The device offsets are read through the page's HDC, which is released before the
                // Graphics is used again. Pixels become hundredths through the DPI: 150 pixels at
                // 600 dpi give 150 × 100 / 600 = 25.
                System.IntPtr hdc = e.Graphics.GetHdc();
                HardMarginLeft = GetDeviceCaps(hdc, PHYSICALOFFSETX);
                HardMarginTop = GetDeviceCaps(hdc, PHYSICALOFFSETY);
                e.Graphics.ReleaseHdc(hdc);
                HardMarginLeft = (int)(HardMarginLeft * 100.0 / e.Graphics.DpiX);
                HardMarginTop = (int)(HardMarginTop * 100.0 / e.Graphics.DpiY);
                }
                // The margin rectangle, moved into the coordinates of the Graphics, whose origin
                // lies at the hard margins.
                Bounds = e.MarginBounds;
                Bounds.Offset(-HardMarginLeft, -HardMarginTop);
            }
        }
    }
}
