// Stands in for the native Ax9Lib64.dll: the TIFF side of X9 images (X9.100-181: one bitonal
// CCITT G4 page, white is zero, 200 or 240 dpi), through BitMiracle.LibTiff.NET.
using System;
using System.Collections.Generic;
using System.IO;
using BitMiracle.LibTiff.Classic;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    static class Tiff
    {
        /// <summary>Opens the image for reading as it is stored ("c": an uncompressed strip is not chopped into strips).</summary>
        static BitMiracle.LibTiff.Classic.Tiff Open(byte[] image) =>
            image == null || image.Length < 8 ? null : BitMiracle.LibTiff.Classic.Tiff.ClientOpen("image", "rc", new MemoryStream(image), new TiffStream());

        static int Tag(BitMiracle.LibTiff.Classic.Tiff t, TiffTag tag, int missing = -1)
        {
            var v = t.GetField(tag);
            return v == null ? missing : v[0].ToInt();
        }

        static float Res(BitMiracle.LibTiff.Classic.Tiff t, TiffTag tag)
        {
            var v = t.GetField(tag);
            return v == null ? 0 : v[0].ToFloat();
        }

        public static bool Readable(byte[] image)
        {
            using var t = Open(image);
            if (t == null) return false;
            var raster = new int[Tag(t, TiffTag.IMAGEWIDTH, 0) * Tag(t, TiffTag.IMAGELENGTH, 0)];
            return raster.Length > 0 && t.ReadRGBAImage(Tag(t, TiffTag.IMAGEWIDTH), Tag(t, TiffTag.IMAGELENGTH), raster);
        }

        /// <summary>The image's departures from the TIFF rules of the given tests (Ttp bits); none when it conforms.</summary>
        public static List<string> Check(byte[] image, int tests = Ttp.Rules181)
        {
            bool On(int bit) => (tests & bit) != 0;
            var problems = new List<string>();
            using var t = Open(image);
            if (t == null) { if (On(Ttp.NotTiff)) problems.Add("not a TIFF image"); return problems; }
            if (On(Ttp.SubFile) && t.NumberOfDirectories() != 1) problems.Add("more than one page");
            if (On(Ttp.TagsMissing) && (Tag(t, TiffTag.IMAGEWIDTH) <= 0 || Tag(t, TiffTag.IMAGELENGTH) <= 0)) problems.Add("no image width or length");
            if (On(Ttp.Compression | Ttp.CompressionG4) && Tag(t, TiffTag.COMPRESSION) != (int)Compression.CCITTFAX4) problems.Add("compression is not CCITT G4");
            if (On(Ttp.PhotoInterp) && Tag(t, TiffTag.PHOTOMETRIC) != (int)Photometric.MINISWHITE) problems.Add("photometric interpretation is not white-is-zero");
            if (On(Ttp.Bitonal) && (Tag(t, TiffTag.BITSPERSAMPLE, 1) != 1 || Tag(t, TiffTag.SAMPLESPERPIXEL, 1) != 1)) problems.Add("not bitonal");
            if (On(Ttp.Fill) && Tag(t, TiffTag.FILLORDER, 1) != 1) problems.Add("fill order is not 1");
            if (On(Ttp.Resolution | Ttp.Resolution200) && Tag(t, TiffTag.RESOLUTIONUNIT, 2) != 2) problems.Add("resolution unit is not inch");
            var x = Res(t, TiffTag.XRESOLUTION); var y = Res(t, TiffTag.YRESOLUTION);
            if (On(Ttp.Resolution200) && (x != 200 || y != x)) problems.Add($"resolution {x}x{y} is not 200 dpi");
            else if (On(Ttp.Resolution) && ((x != 200 && x != 240) || y != x)) problems.Add($"resolution {x}x{y} is not 200 or 240 dpi");
            if (On(Ttp.MultiStrip) && t.NumberOfStrips() != 1) problems.Add("more than one strip");
            if (On(Ttp.SubFile) && Tag(t, TiffTag.SUBFILETYPE, 0) != 0) problems.Add("new subfile type is not 0");
            return problems;
        }

        /// <summary>
        /// Re-encodes an image as one bitonal G4 page (white is zero, 200 or 240 dpi) in the asked
        /// TIFF byte order. Without conform, a conforming image in that byte order is kept as it is.
        /// </summary>
        public static byte[] Reencode(byte[] image, bool conform, X9ByteOrder byteOrder)
        {
            bool big = byteOrder == X9ByteOrder.Motorola || (byteOrder != X9ByteOrder.Intel && image.Length > 1 && image[0] == (byte)'M');
            if (!conform && image.Length > 1 && (image[0] == (byte)'M') == big && Check(image).Count == 0) return image;
            int width, height;
            float dpi;
            int[] raster;
            using (var t = Open(image))
            {
                if (t == null) throw new X9Exception(X9Result.ImageFailsX9ConformanceRule, "An image is not a TIFF image");
                width = Tag(t, TiffTag.IMAGEWIDTH);
                height = Tag(t, TiffTag.IMAGELENGTH);
                raster = new int[width * height];
                if (!t.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT))
                    throw new X9Exception(X9Result.ImageFailsX9ConformanceRule, "An image can't be decoded");
                dpi = Res(t, TiffTag.XRESOLUTION);
                if (dpi != 200 && dpi != 240) dpi = 200;
            }
            var output = new MemoryStream();
            using (var t = BitMiracle.LibTiff.Classic.Tiff.ClientOpen("image", big ? "wb" : "wl", output, new TiffStream()))
            {
                t.SetField(TiffTag.IMAGEWIDTH, width);
                t.SetField(TiffTag.IMAGELENGTH, height);
                t.SetField(TiffTag.BITSPERSAMPLE, 1);
                t.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                t.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4);
                t.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
                t.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB);
                t.SetField(TiffTag.XRESOLUTION, dpi);
                t.SetField(TiffTag.YRESOLUTION, dpi);
                t.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                t.SetField(TiffTag.ROWSPERSTRIP, height);
                t.SetField(TiffTag.SUBFILETYPE, 0);
                var row = new byte[(width + 7) / 8];
                for (int yy = 0; yy < height; yy++)
                {
                    Array.Clear(row);
                    for (int xx = 0; xx < width; xx++)
                    {
                        int p = raster[yy * width + xx];
                        int lum = (BitMiracle.LibTiff.Classic.Tiff.GetR(p) * 299 + BitMiracle.LibTiff.Classic.Tiff.GetG(p) * 587 + BitMiracle.LibTiff.Classic.Tiff.GetB(p) * 114) / 1000;
                        if (lum < 128) row[xx >> 3] |= (byte)(0x80 >> (xx & 7));
                    }
                    t.WriteScanline(row, yy);
                }
                t.WriteDirectory();
            }
            return output.ToArray();
        }
    }
}
