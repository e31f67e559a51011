/*
 * Checks that a file carrying a check image keeps its image-view sizes consistent through a CSV
 * round trip. A grey TIFF is built in memory and placed in a 50/52 record pair inside an otherwise
 * plain X9Maker file. The file is converted to CSV and back with Intel byte order asked for. The
 * size held in the 50 record is then compared with the image bytes actually written in the 52.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using BitMiracle.LibTiff.Classic;
using MelsaRia.X9Lib;
using Xunit;

namespace Ax9LibNet.Tests
{
    public class CsvImageTests : IDisposable
    {
        readonly string dir = X9Maker.Folder();

        /// <summary>
        /// xUnit makes a new instance for each test and disposes it afterwards, so each test's
        /// temporary folder is removed recursively with everything the library wrote there.
        /// </summary>
        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>An uncompressed 8-bit grey TIFF at 200 dpi.</summary>
        static byte[] GreyTiff()
        {
            var ms = new MemoryStream();
            using (var t = Tiff.ClientOpen("grey", "w", ms, new TiffStream()))
            {
                t.SetField(TiffTag.IMAGEWIDTH, 400);
                t.SetField(TiffTag.IMAGELENGTH, 180);
                t.SetField(TiffTag.BITSPERSAMPLE, 8);
                t.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                t.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK);
                t.SetField(TiffTag.XRESOLUTION, 200f);
                t.SetField(TiffTag.YRESOLUTION, 200f);
                t.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                t.SetField(TiffTag.ROWSPERSTRIP, 180);
                // One scanline is shared by every row: the left 200 pixels are 40 and the right
                // 200 are 230, on the MINISBLACK scale where 0 is black.
                var row = Enumerable.Range(0, 400).Select(x => (byte)(x < 200 ? 40 : 230)).ToArray();
                for (int y = 0; y < 180; y++) t.WriteScanline(row, y);
            }
            // The bytes are taken after the using block, once the Tiff has finished writing into
            // the stream.
            return ms.ToArray();
        }

        [Fact]
        public void CsvBackGivesTheImageViewTheSizeOfTheImageWritten()
        {
            var grey = GreyTiff();
            var records = X9Maker.Records(new[] { new long[] { 1000 } });
            // Records gives 01, 10, 20, the single 25 and then the 70 at index 4, so this 50
            // follows the check and the 52 below follows it. The 50's seven-digit size starts at
            // offset 24 (3+9+8+4).
            records.Insert(4, "501" + X9Maker.Origin + "20240102" + "0000" + grey.Length.ToString("0000000") + "0000" + new string(' ', 45));
            // Latin-1 (28591) maps each byte to the char of the same value, so the TIFF bytes pass
            // through the string and come back unchanged when X9Maker.Write encodes with the same
            // code page.
            records.Insert(5, "52" + X9Maker.Origin + "20240102" + "01" + "000000000000001" + new string(' ', 48) + "0" + new string('0', 25) + grey.Length.ToString("0000000") + Encoding.GetEncoding(28591).GetString(grey));
            var x9 = new X9Lib { WorkingDirectory = dir, DestinationFile = Path.Combine(dir, "grey.csv") };
            Assert.Equal(X9Result.Success, x9.ConvertToCsvSit(X9Maker.Write(Path.Combine(dir, "grey.x9"), records, ebcdic: false)));

            // back with the images in Intel TIFF byte order: the grey image is re-encoded
            x9.DestinationFile = Path.Combine(dir, "back.x9");
            Assert.Equal(X9Result.Success, x9.ConvertFromCsv(Path.Combine(dir, "grey.csv"), X9CharType.Ascii, X9ByteOrder.Motorola, X9ByteOrder.Intel));
            var back = X9Maker.Read(x9.DestinationFile, ebcdic: false);
            // The 52 record's fixed fields before the image take 117 characters
            // (2+9+8+2+15+48+1+25+7), so the remainder is the image data the library wrote.
            int written = back.Single(r => r.StartsWith("52")).Length - 117;
            Assert.True(written < grey.Length);
            Assert.Equal(written.ToString("0000000"), back.Single(r => r.StartsWith("50")).Substring(24, 7));
        }
    }
}
