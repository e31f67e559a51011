using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.x9Out;
using PdfSharp;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using System;
using System.Drawing;
using System.IO;
using System.Text;

namespace MelsaRia.IRDPrint.OutputDevices
{
    /// <summary>
    /// Writes IRD pages to a PDF file with PDFsharp, one PDF page per sheet side, with no hard
    /// margins or tray handling.
    /// </summary>
    public class x9PDF_File : x9File
    {
        //
        // Summary:
        //     The title that identifies this device type
        internal const string DeviceName = "PDF File";
        
        //
        // Summary:
        //     PDF_File constructor
        public x9PDF_File()
        {
        }
        
        //
        // Summary:
        //     Gets the name defining this device type
        public override string Description
        {
            get
            {
                return DeviceName;
            }
        }
        
        //
        // Summary:
        //     Gets the name of this device, formatted for COM clients
        public override string PrinterName
        {
            get
            {
                return Description;
            }
            // The setter ignores every value, so the name is always "PDF File".
            set
            {
            }
        }
        
        //
        // Summary:
        //     Get the image to be printed based on whether it is the front/back of the IRD using
        //     PDF Sharp library
        //
        // Parameters:
        //   index:
        //     index into the array of images to be printed
        //
        // Returns:
        //     Image XImage object
        //
        // Exceptions:
        //   T:System.Exception:
        private XImage GetIrdPdfSharp(int index)
        {
            try
            {
                if (IsFront)
                {
                    if (index < m_images.Length)
                    {
                        return FromFile(m_images[index]);
                    }
                    return FromFile(VoidFrontPath);
                }
                if (index < m_images.Length)
                {
                    return FromFile(m_images[index].Replace("_F", "_B"));
                }
                return FromFile(VoidRearPath);
            }
            catch (Exception ex)
            {
                HandleException(ex, "Error getting IRD Image from folder", false);
                return null;
            }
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
        //
        // Returns:
        //     Location of the next print starting point
        private PointF DrawImage(int imageIndex, PointF loc, XGraphics g)
        {
            PointF result = new PointF(loc.X, loc.Y);
            try
            {
                using (XImage xImage = GetIrdPdfSharp(imageIndex))
                {
                    if (xImage != null)
                    {
                        g.DrawImage(xImage, loc);
                        // The next position only moves down when an image was drawn; a failed load
                        // leaves the next image in the same slot.
                        result.Y += (m_isQualifiedReturn ? x9Size.QualifiedHeight.Points : x9Size.NonQualifiedHeight.Points);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, "Unable to draw image", true);
            }
            return result;
        }
        
        //
        // Summary:
        //     Print from an IRD file
        //
        // Parameters:
        //   ird:
        //     IRD with printing properties
        //
        // Returns:
        //     x9Result object of status
        public override x9Result Print(x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                // The destination is filled in before Validate runs, so a missing one does not
                // fail validation.
                if (string.IsNullOrEmpty(ird.OutputToFileDestination))
                {
                    ird.OutputToFileDestination = Path.Combine(Path.GetDirectoryName(ird.File), Path.GetFileNameWithoutExtension(ird.File) + ".pdf");
                }
                ird.Validate();
                // Void images have to exist because slots past the last image are filled from
                // them.
                CreateVoidIrds();
                result = PrintIntermediateTIFs(ird);
                if (!result.Success)
                {
                    return result;
                }
                result = ((ird.IsRNL) ? PrintRNL(ird) : PrintIRD(ird));
                CleanUp(ird);
            }
            catch (x9Exception ex)
            {
                HandleException(ex, "Error printing to PDF file", false);
                result = ex.Result;
            }
            catch (Exception ex)
            {
                result = HandleException(ex, "Error printing to PDF file. " + LastMessage, false);
            }
            return result;
        }

        //
        // Summary:
        //     Print an RNL
        //
        // Parameters:
        //   ird:
        //     IRD to print RNL from
        //
        // Returns:
        //     x9Result status
        private x9Result PrintRNL(x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                // The starting height is replaced by the height of the loaded IRD image on each
                // side.
                float heightInPoint = 300f;
                using (PdfDocument pdfDocument = new PdfDocument())
                {
                    // An RNL is a single sheet with two sides: the letter and IRD on the front,
                    // only the IRD on the back.
                    for (int i = 1; i <= 2; i++)
                    {
                        m_isPageSide1 = i == 1;
                        PdfPage pdfPage = new PdfPage();
                        pdfPage.Orientation = PageOrientation.Portrait;
                        pdfDocument.Pages.Add(pdfPage);
                        XGraphics xGraphics = XGraphics.FromPdfPage(pdfDocument.Pages[i - 1]);
                        XImage irdImage = GetIrdPdfSharp(0);
                        // Space for the letter is twice the IRD image's own height, not the
                        // standard slot height.
                        heightInPoint = (float)irdImage.PointHeight;
                        PointF point = new PointF(0f, 0f);
                        string letterPath = "";
                        try
                        {
                            if (irdImage != null && IsFront)
                            {
                                letterPath = m_images[m_imageIndex].Replace("_F", "_L");
                                XImage xImage = FromFile(letterPath);
                                if (xImage != null)
                                {
                                    xGraphics.DrawImage(xImage, point);
                                    xImage.Dispose();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            x9Log.LogErrorMessage(ex, "Unable to print letter " + letterPath);
                        }
                        point.Y += heightInPoint * 2f;
                        xGraphics.DrawImage(irdImage, point);
                        irdImage.Dispose();
                    }
                    pdfDocument.Save(ird.OutputToFileDestination);
                    pdfDocument.Close();
                }
            }
            catch (Exception ex)
            {
                result = HandleException(ex, "Error printing RNL to PDF File", false);
            }
            return result;
        }

        //
        // Summary:
        //     Print an IRD
        //
        // Parameters:
        //   ird:
        //     IRD
        //
        // Returns:
        //     x9Result object of status
        private x9Result PrintIRD(x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                using (PdfDocument pdfDocument = new PdfDocument())
                {
                    // Ceiling division gives the sheet count, e.g. 5 images at 2-up make (4 / 2) +
                    // 1 = 3 sheets.
                    int sheetCount = (m_images.Length - 1) / ird.nUp + 1;
                    int imageIndex = 0;
                    int pageIndex = 0;
                    for (int i = 1; i <= sheetCount; i++)
                    {
                        int sheetFirstImage = imageIndex;
                        for (int j = 1; j <= 2; j++)
                        {
                            m_isPageSide1 = j == 1;
                            // Each side restarts from the sheet's first image index, so the front
                            // and back show the same group.
                            imageIndex = sheetFirstImage;
                            PdfPage pdfPage = new PdfPage();
                            pdfPage.Orientation = PageOrientation.Portrait;
                            pdfPage.Height = ird.PaperSizeY.Points;
                            pdfDocument.AddPage(pdfPage);
                            // pageIndex counts every page added, two per sheet, so it always points at
                            // the page just added.
                            XGraphics xGraphics = XGraphics.FromPdfPage(pdfDocument.Pages[pageIndex]);
                            PointF point = new PointF(0f, 0f);
                            for (int k = 1; k <= ird.nUp; k++)
                            {
                                // On the 11-inch 1-up form the image goes in the third slot, as on
                                // the printer path.
                                if (ird.nUp == 1 && ird.PaperType == PaperType.NonQualified_1up_11inch_AtBottom)
                                {
                                    point.Y = x9Size.NonQualifiedHeight.Points * 2f;
                                }
                                point = DrawImage(imageIndex, point, xGraphics);
                                imageIndex++;
                            }
                            pageIndex++;
                        }
                    }
                    // Registers the code-page encodings before the PDF is saved.
                    Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
                    pdfDocument.Save(ird.OutputToFileDestination);
                    pdfDocument.Close();
                }
            }
            catch (Exception ex)
            {
                result = HandleException(ex, "Error printing IRD to PDF File. ", false);
            }
            return result;
        }

        // PDFsharp's netstandard build reads no TIFF: the image is handed to it as BMP, with the
        // image's own resolution put in its header (pixels per metre; libgdiplus writes 96 dpi). The
        // void IRDs x9Device makes, sized in hundredths of an inch, read back with none: 100 dpi.
        private static XImage FromFile(string path)
        {
            MemoryStream bmp = new MemoryStream();
            using (Image image = Image.FromFile(path))
            {
                image.Save(bmp, System.Drawing.Imaging.ImageFormat.Bmp);
                bmp.Position = 38;
                bool none = image.HorizontalResolution <= 0 || image.VerticalResolution <= 0;
                bmp.Write(BitConverter.GetBytes((int)Math.Round((none ? 100 : image.HorizontalResolution) / 0.0254)), 0, 4);
                bmp.Write(BitConverter.GetBytes((int)Math.Round((none ? 100 : image.VerticalResolution) / 0.0254)), 0, 4);
            }
            bmp.Position = 0;
            return XImage.FromStream(bmp);
        }

        internal override MelsaRia.IRDPrint.x9Out.x9Out GetIF(string file)
        {
            string printerName = GetOutputKey(file).Substring(4);
            return new x9GDI(printerName);
        }

        internal override string GetOutputKey(string file)
        {
            return "GDI " + (string.IsNullOrEmpty(file.Trim()) ? PrinterName : "file://" + file);
        }

        internal override void ForcePrintSettings(x9IRD ird)
        {
        }

        //
        // Summary:
        //     Gets the File extension for device output
        public override string Extension
        {
            get
            {
                return "pdf";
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
    }
}
