// Stand-in for the native AMPLIB64.DLL: the work image and its file formats. TIFF (CCITT G4,
// LZW, multipage) through BitMiracle.LibTiff.NET; JPEG, PNG and BMP through StbImageSharp and
// StbImageWriteSharp.
using System;
using System.IO;
using BitMiracle.LibTiff.Classic;
using StbImageSharp;
using StbImageWriteSharp;
using static AmpLib.Exports;

namespace AmpLib
{
    /// <summary>A work image: C = 1 (grey or 1-bit, 0 black .. 255 white) or 3 (RGB) bytes a pixel. A grey work
    /// image (ampCreateGrayWorkImage) holds 1-bit or 8-bit grey only: colour put into it becomes grey.</summary>
    public sealed class Img
    {
        public int W, H, C = 1, XRes = 200, YRes = 200;
        public bool Bitonal, GrayWork;
        public byte[] Px = Array.Empty<byte>();

        public Img() { }
        public Img(int w, int h, int c, Img like)
        {
            W = w; H = h; C = c; Px = new byte[w * h * c];
            if (like != null) { XRes = like.XRes; YRes = like.YRes; Bitonal = like.Bitonal && c == 1; }
        }

        public Img Clone() => new Img(W, H, C, this) { Px = (byte[])Px.Clone() };

        public void Set(Img o)
        {
            if (GrayWork && o.C == 3) o = ImageOps.ToGray(o);
            W = o.W; H = o.H; C = o.C; XRes = o.XRes; YRes = o.YRes; Bitonal = o.Bitonal; Px = o.Px;
        }

        /// <summary>Grey level of a pixel (luma for RGB).</summary>
        public int Gray(int i) => C == 1 ? Px[i] : (Px[3 * i] * 299 + Px[3 * i + 1] * 587 + Px[3 * i + 2] * 114) / 1000;
    }

    /// <summary>Load/save options, e.g. "B=1 r=200" (1-bit output at 200 dpi) or "AB=1" (append a 1-bit page).</summary>
    sealed class Opts
    {
        public bool Bitonal, Append;
        public int Res;

        public Opts(string s)
        {
            foreach (var tok in (s ?? "").Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = tok.IndexOf('=');
                if (eq <= 0) continue;
                string key = tok.Substring(0, eq).ToUpperInvariant();
                int.TryParse(tok.Substring(eq + 1), out int v);
                if (key.StartsWith("A")) { Append = true; key = key.Substring(1); }
                if (key == "B") Bitonal = v != 0;
                else if (key == "R" && v > 0) Res = v;
            }
        }
    }

    static class ImageCodec
    {
        sealed class QuietTiff : TiffErrorHandler
        {
            public override void ErrorHandler(Tiff tif, string method, string format, params object[] args) { }
            public override void WarningHandler(Tiff tif, string method, string format, params object[] args) { }
        }

        static ImageCodec() => Tiff.SetErrorHandler(new QuietTiff());

        /// <summary>Loads page imgnum (1-based; 0 is the first page too) of an image file's bytes into img.</summary>
        public static int Load(Img img, byte[] data, int imgnum, string options)
        {
            int page = Math.Max(imgnum, 1) - 1;
            Img r = null;
            int rc;
            if (data.Length > 4 && ((data[0] == 'I' && data[1] == 'I' && data[2] == 42) || (data[0] == 'M' && data[1] == 'M' && data[3] == 42)))
                rc = LoadTiff(data, page, out r);
            else if (data.Length > 4 && ((data[0] == 0xFF && data[1] == 0xD8) || (data[0] == 0x89 && data[1] == 'P') || (data[0] == 'B' && data[1] == 'M')))
                rc = page > 0 ? INVPAGE : LoadStb(data, out r);
            else
                return FILEFMT;
            if (rc != SUCCESS) return rc;
            var o = new Opts(options);
            if (o.Bitonal && !r.Bitonal) r = ImageOps.ToBitonal(r, 2);
            if (o.Res > 0) r.XRes = r.YRes = o.Res;
            img.Set(r);
            return SUCCESS;
        }

        static int LoadTiff(byte[] data, int page, out Img img)
        {
            img = null;
            using var tif = Tiff.ClientOpen("image", "r", new MemoryStream(data), new TiffStream());
            if (tif == null) return TIFF;
            if (page >= tif.NumberOfDirectories() || !tif.SetDirectory((short)page)) return INVPAGE;
            int w = tif.GetField(TiffTag.IMAGEWIDTH)[0].ToInt(), h = tif.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
            int bps = tif.GetField(TiffTag.BITSPERSAMPLE)?[0].ToInt() ?? 1, spp = tif.GetField(TiffTag.SAMPLESPERPIXEL)?[0].ToInt() ?? 1;
            var rgba = new int[w * h];
            if (!tif.ReadRGBAImageOriented(w, h, rgba, Orientation.TOPLEFT)) return DECOMPERR;
            bool color = spp >= 3;
            img = new Img(w, h, color ? 3 : 1, null) { Bitonal = bps == 1 && spp == 1 };
            for (int i = 0; i < rgba.Length; i++)
            {
                if (color) { img.Px[3 * i] = (byte)Tiff.GetR(rgba[i]); img.Px[3 * i + 1] = (byte)Tiff.GetG(rgba[i]); img.Px[3 * i + 2] = (byte)Tiff.GetB(rgba[i]); }
                else img.Px[i] = (byte)Tiff.GetG(rgba[i]);
            }
            float xr = tif.GetField(TiffTag.XRESOLUTION)?[0].ToFloat() ?? 0, yr = tif.GetField(TiffTag.YRESOLUTION)?[0].ToFloat() ?? 0;
            float unit = tif.GetField(TiffTag.RESOLUTIONUNIT)?[0].ToInt() == (int)ResUnit.CENTIMETER ? 2.54f : 1f;
            if (xr > 0) img.XRes = (int)Math.Round(xr * unit);
            img.YRes = yr > 0 ? (int)Math.Round(yr * unit) : img.XRes;
            return SUCCESS;
        }

        static int LoadStb(byte[] data, out Img img)
        {
            img = null;
            var info = ImageInfo.FromStream(new MemoryStream(data));
            if (info == null) return FILEFMT;
            bool gray = info.Value.ColorComponents == StbImageSharp.ColorComponents.Grey || info.Value.ColorComponents == StbImageSharp.ColorComponents.GreyAlpha;
            var r = ImageResult.FromMemory(data, gray ? StbImageSharp.ColorComponents.Grey : StbImageSharp.ColorComponents.RedGreenBlue);
            img = new Img(r.Width, r.Height, gray ? 1 : 3, null) { Px = r.Data };
            // JFIF density (APP0): units 1 = dots per inch, 2 = dots per cm.
            if (data.Length > 18 && data[0] == 0xFF && data[3] == 0xE0 && data[6] == 'J' && data[7] == 'F' && (data[13] == 1 || data[13] == 2))
            {
                int xd = data[14] << 8 | data[15], yd = data[16] << 8 | data[17];
                double f = data[13] == 2 ? 2.54 : 1;
                if (xd > 1 && yd > 1) { img.XRes = (int)Math.Round(xd * f); img.YRes = (int)Math.Round(yd * f); }
            }
            return SUCCESS;
        }

        /// <summary>Saves img as ctype (TIF, JPG, PNG, BMP; empty: by the file's extension, else TIF).</summary>
        public static int Save(Img img, string file, string options, string ctype)
        {
            var o = new Opts(options);
            string t = (ctype.Length > 0 ? ctype : Path.GetExtension(file).TrimStart('.')).ToUpperInvariant();
            var src = img;
            if (o.Res > 0) { src = img.Clone(); src.XRes = src.YRes = o.Res; }
            if (o.Bitonal && !src.Bitonal) src = ImageOps.ToBitonal(src, 2);
            try
            {
                switch (t)
                {
                    case "JPG": case "JPEG": case "PNG": case "BMP":
                        using (var fs = File.Create(file))
                        {
                            var w = new ImageWriter();
                            var cc = src.C == 1 ? StbImageWriteSharp.ColorComponents.Grey : StbImageWriteSharp.ColorComponents.RedGreenBlue;
                            if (t == "PNG") w.WritePng(src.Px, src.W, src.H, cc, fs);
                            else if (t == "BMP") w.WriteBmp(src.Px, src.W, src.H, cc, fs);
                            else w.WriteJpg(src.Px, src.W, src.H, cc, fs, 90);
                        }
                        return SUCCESS;
                    default:
                        return SaveTiff(src, file, o.Append && File.Exists(file));
                }
            }
            catch (IOException) { return CREATEF; }
            catch (UnauthorizedAccessException) { return CREATEF; }
        }

        static int SaveTiff(Img img, string file, bool append)
        {
            using var tif = Tiff.Open(file, append ? "a" : "w");
            if (tif == null) return CREATEF;
            tif.SetField(TiffTag.IMAGEWIDTH, img.W);
            tif.SetField(TiffTag.IMAGELENGTH, img.H);
            tif.SetField(TiffTag.XRESOLUTION, (float)img.XRes);
            tif.SetField(TiffTag.YRESOLUTION, (float)img.YRes);
            tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
            tif.SetField(TiffTag.ROWSPERSTRIP, img.H);
            tif.SetField(TiffTag.SAMPLESPERPIXEL, img.Bitonal ? 1 : img.C);
            tif.SetField(TiffTag.BITSPERSAMPLE, img.Bitonal ? 1 : 8);
            tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            byte[] row;
            if (img.Bitonal)
            {
                // CCITT Group 4, 0 = white, as image cash letters carry them.
                tif.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4);
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
                row = new byte[(img.W + 7) / 8];
            }
            else
            {
                tif.SetField(TiffTag.COMPRESSION, Compression.LZW);
                tif.SetField(TiffTag.PHOTOMETRIC, img.C == 1 ? Photometric.MINISBLACK : Photometric.RGB);
                row = new byte[img.W * img.C];
            }
            for (int y = 0; y < img.H; y++)
            {
                if (img.Bitonal)
                {
                    Array.Clear(row, 0, row.Length);
                    for (int x = 0; x < img.W; x++)
                        if (img.Px[y * img.W + x] < 128) row[x >> 3] |= (byte)(0x80 >> (x & 7));
                }
                else Buffer.BlockCopy(img.Px, y * row.Length, row, 0, row.Length);
                if (!tif.WriteScanline(row, y)) return IO;
            }
            return tif.WriteDirectory() ? SUCCESS : IO;
        }
    }
}
