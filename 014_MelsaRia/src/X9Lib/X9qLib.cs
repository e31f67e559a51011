using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using BitMiracle.LibTiff.Classic;
using MelsaRia.X9Lib.Native;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// X9Lib with the qualifier's test: the thresholds set through SetQA* go to the native
    /// exchange-readiness test (ax9ExchangeReady4) in one X9ExchangeParameters block.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class X9qLib : X9Lib, IX9qLib
    {
        X9ExchangeParameters qa = new X9ExchangeParameters
        {
            dblMinWidth = 4.2, dblMinHeight = 2.28, dblMaxWidth = 9.4, dblMaxHeight = 4.52,
            dblFrontBackDiffMaxWidth = 0.5, dblFrontBackDiffMaxHeight = 0.6,
            nFrontCompressedMinSize = 414, nFrontCompressedMaxSize = 130000,
            nBackCompressedMinSize = 414, nBackCompressedMaxSize = 130000,
            eShouldBeByte = X9ByteOrder.Motorola, eShouldBeChar = X9CharType.Ebcdic,
        };

        public bool EnableTestAllItems { get; set; }
        public bool EnableTestMicrUpsideDown { get; set; }
        public bool EnableIRDMicrMatch { get; set; }
        public bool DepositSlipAsPCSize { get; set; }
        public int MinMicrConfidence { get; set; }
        public int NotOriginallyPaperThreshold { get; set; }
        public int ConvertOptions { get; set; }

        /// <summary>
        /// Qualifies a file: record structure, field validity, bad characters, TIFF tags and (when
        /// iqaMask asks for it) image quality. The report text goes to ReportFile when one is set.
        /// </summary>
        public X9Result TestExchangeReadyEx(string fileName, int correctMask, int testMask, int iqaMask, out int nonConforming, out string report, out int itemCount)
        {
            nonConforming = 0;
            report = "";
            itemCount = 0;
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }
                var exchange = qa;
                exchange.szAnalysisFileName = AnalysisFile;
                exchange.nToleranceMask = correctMask;
                exchange.nUsageMask = testMask;
                exchange.nUsageMaskIqa = iqaMask;
                exchange.nTestDecompression = (testMask & ax9ExchangeNotDecomp) > 0 ? 1 : 0;
                exchange.nIrdMicrMatchOnly = EnableIRDMicrMatch ? 1 : 0;
                exchange.nMinMicrConfidence = MinMicrConfidence;
                exchange.nTestAllItems = EnableTestAllItems ? 1 : 0;
                exchange.nTestMicrUpSideDown = EnableTestMicrUpsideDown ? 1 : 0;
                exchange.nDepositSlipAsPC = DepositSlipAsPCSize ? 1 : 0;
                exchange.nNotOriginallyPaperThreshold = NotOriginallyPaperThreshold;
                exchange.nConvertOptions = ConvertOptions;
                LogX9Parameters(fileName, param, param2);

                rc = (X9Result)oNative.ax9ExchangeReadyEx(fileName, ref param, ref param2, ref exchange);
                report = param.szData;
                nonConforming = exchange.nNonConformingCount;
                itemCount = exchange.nItemCount;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>The TIFF tab's Correct: an image file rewritten as X9.100-181 wants it (TIFFImageCorrect is its Repair).</summary>
        public X9Result TIFFCorrect(string fileName, string destinationFile, int repair)
        {
            return TIFFImageCorrect(fileName, destinationFile, repair);
        }

        /// <summary>Rewrites one TIFF image as X9.100-181 wants it: one bitonal CCITT G4 page, white is zero, 200 or 240 dpi.</summary>
        public X9Result TIFFImageCorrect(string imageFile, string destinationFile, int repair)
        {
            var rc = X9Result.Success;
            try
            {
                if (!File.Exists(imageFile))
                {
                    return rc = X9Result.ImageNotFound;
                }
                int width, height;
                float dpi;
                int[] raster;
                using (var input = Tiff.Open(imageFile, "r"))
                {
                    if (input == null)
                    {
                        return rc = X9Result.ImageFailsX9ConformanceRule;
                    }
                    width = input.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
                    height = input.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
                    raster = new int[width * height];
                    if (!input.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT))
                    {
                        return rc = X9Result.ImageFailsX9ConformanceRule;
                    }
                    var resolution = input.GetField(TiffTag.XRESOLUTION);
                    dpi = resolution == null ? 200 : resolution[0].ToFloat();
                    if (dpi != 200 && dpi != 240)
                    {
                        dpi = 200;
                    }
                }
                using (var output = Tiff.Open(destinationFile, "w"))
                {
                    output.SetField(TiffTag.IMAGEWIDTH, width);
                    output.SetField(TiffTag.IMAGELENGTH, height);
                    output.SetField(TiffTag.BITSPERSAMPLE, 1);
                    output.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                    output.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4);
                    output.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
                    output.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB);
                    output.SetField(TiffTag.XRESOLUTION, dpi);
                    output.SetField(TiffTag.YRESOLUTION, dpi);
                    output.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                    output.SetField(TiffTag.ROWSPERSTRIP, height);
                    for (int y = 0; y < height; y++)
                    {
                        var row = new byte[(width + 7) / 8];
                        for (int x = 0; x < width; x++)
                        {
                            int p = raster[y * width + x];
                            if (Tiff.GetR(p) * 299 + Tiff.GetG(p) * 587 + Tiff.GetB(p) * 114 < 128000)
                            {
                                row[x >> 3] |= (byte)(0x80 >> (x & 7));
                            }
                        }
                        output.WriteScanline(row, y);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            finally
            {
                // The result and message the TIFF tab shows on a failure.
                Finish(imageFile, ref rc);
            }
            return rc;
        }

        public void SetQACompressionSizeParams(int frontMin, int frontMax, int backMin, int backMax)
        {
            qa.nFrontCompressedMinSize = frontMin;
            qa.nFrontCompressedMaxSize = frontMax;
            qa.nBackCompressedMinSize = backMin;
            qa.nBackCompressedMaxSize = backMax;
        }

        public void SetQAConfidenceParams(double auxOnUs, double route, double onUs, double amount)
        {
            qa.nCheckMinConfidence = (int)auxOnUs;
            qa.nRouteMinConfidence = (int)route;
            qa.nAccountMinConfidence = (int)onUs;
            qa.nAmountMinConfidence = (int)amount;
        }

        public void SetQADarknessParams(double frontMin, double frontMax, double backMin, double backMax)
        {
            qa.dblFrontMinDark = frontMin;
            qa.dblFrontMaxDark = frontMax;
            qa.dblBackMinDark = backMin;
            qa.dblBackMaxDark = backMax;
        }

        public void SetQADimensionParams(double minWidth, double minHeight, double maxWidth, double maxHeight, double maxHeightDelta, double maxWidthDelta)
        {
            qa.dblMinWidth = minWidth;
            qa.dblMinHeight = minHeight;
            qa.dblMaxWidth = maxWidth;
            qa.dblMaxHeight = maxHeight;
            qa.dblFrontBackDiffMaxHeight = maxHeightDelta;
            qa.dblFrontBackDiffMaxWidth = maxWidthDelta;
        }

        public void SetQAPCDimensionParams(double minWidth, double minHeight, double maxWidth, double maxHeight)
        {
            qa.dblPCMinWidth = minWidth;
            qa.dblPCMinHeight = minHeight;
            qa.dblPCMaxWidth = maxWidth;
            qa.dblPCMaxHeight = maxHeight;
        }

        public void SetQACornerParams(double frontUpperLeft, double frontLowerLeft, double frontUpperRight, double frontLowerRight, double backUpperLeft, double backLowerLeft, double backUpperRight, double backLowerRight)
        {
            qa.dblFrontCornerUpperLeft = frontUpperLeft;
            qa.dblFrontCornerLowerLeft = frontLowerLeft;
            qa.dblFrontCornerUpperRight = frontUpperRight;
            qa.dblFrontCornerLowerRight = frontLowerRight;
            qa.dblBackCornerUpperLeft = backUpperLeft;
            qa.dblBackCornerLowerLeft = backLowerLeft;
            qa.dblBackCornerUpperRight = backUpperRight;
            qa.dblBackCornerLowerRight = backLowerRight;
        }

        public void SetQASkewParams(double front, double back)
        {
            qa.dblFrontSkew = front;
            qa.dblBackSkew = back;
        }

        public void SetQASpotParams(int frontWidth, int frontHeight, int frontDensity, int backWidth, int backHeight, int backDensity)
        {
            qa.nFrontSpotSizeWidth = frontWidth;
            qa.nFrontSpotSizeHeight = frontHeight;
            qa.nFrontSpotsPerInch = frontDensity;
            qa.nBackSpotSizeWidth = backWidth;
            qa.nBackSpotSizeHeight = backHeight;
            qa.nBackSpotsPerInch = backDensity;
        }

        /// <summary>The qualifier's codes: byte order 1 Intel, 2 Motorola; encoding 1 EBCDIC, 2 ASCII; 0 neither (not tested).</summary>
        public void SetQATypeParams(int byteOrder, int encoding)
        {
            qa.eShouldBeByte = (X9ByteOrder)byteOrder;
            qa.eShouldBeChar = (X9CharType)encoding;
        }
    }
}
