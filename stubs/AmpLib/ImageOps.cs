// Stand-in for the native AMPLIB64.DLL: the pixel operations (scale, rotate, threshold, filter,
// crop, text annotation).
using System;
using System.IO;
using StbTrueTypeSharp;
using static AmpLib.Exports;

namespace AmpLib
{
    static unsafe class ImageOps
    {
        /// <summary>Resamples to w x h by averaging the source area under each target pixel.</summary>
        public static Img Scale(Img s, int w, int h, int threshold)
        {
            if (w <= 0 || h <= 0) return null;
            var d = new Img(w, h, s.C, s);
            for (int y = 0; y < h; y++)
            {
                int y0 = (int)((long)y * s.H / h), y1 = Math.Max(y0 + 1, (int)((long)(y + 1) * s.H / h));
                for (int x = 0; x < w; x++)
                {
                    int x0 = (int)((long)x * s.W / w), x1 = Math.Max(x0 + 1, (int)((long)(x + 1) * s.W / w));
                    for (int c = 0; c < s.C; c++)
                    {
                        long sum = 0;
                        for (int yy = y0; yy < y1; yy++)
                            for (int xx = x0; xx < x1; xx++) sum += s.Px[(yy * s.W + xx) * s.C + c];
                        int v = (int)(sum / ((y1 - y0) * (x1 - x0)));
                        if (d.Bitonal) v = v < (threshold > 0 ? threshold : 128) ? 0 : 255;
                        d.Px[(y * w + x) * s.C + c] = (byte)v;
                    }
                }
            }
            return d;
        }

        /// <summary>Turns the image counter-clockwise by angle degrees; new area is white.</summary>
        public static Img Rotate(Img s, int angle)
        {
            angle = ((angle % 360) + 360) % 360;
            double a = angle * Math.PI / 180, cos = Math.Cos(a), sin = Math.Sin(a);
            if (angle % 90 == 0) { cos = Math.Round(cos); sin = Math.Round(sin); }
            int w = (int)Math.Round(Math.Abs(s.W * cos) + Math.Abs(s.H * sin)), h = (int)Math.Round(Math.Abs(s.W * sin) + Math.Abs(s.H * cos));
            var d = new Img(w, h, s.C, s);
            if (angle == 90 || angle == 270) { d.XRes = s.YRes; d.YRes = s.XRes; }
            Array.Fill(d.Px, (byte)255);
            double cx = (s.W - 1) / 2.0, cy = (s.H - 1) / 2.0, dcx = (w - 1) / 2.0, dcy = (h - 1) / 2.0;
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                {
                    // Inverse map: a counter-clockwise turn on screen (y down).
                    double dx = x - dcx, dy = y - dcy;
                    int sx = (int)Math.Round(cx + dx * cos - dy * sin), sy = (int)Math.Round(cy + dx * sin + dy * cos);
                    if (sx < 0 || sy < 0 || sx >= s.W || sy >= s.H) continue;
                    Buffer.BlockCopy(s.Px, (sy * s.W + sx) * s.C, d.Px, (y * w + x) * s.C, s.C);
                }
            return d;
        }

        public static Img Invert(Img s)
        {
            var d = s.Clone();
            for (int i = 0; i < d.Px.Length; i++) d.Px[i] = (byte)(255 - d.Px[i]);
            return d;
        }

        public static Img ToGray(Img s)
        {
            var d = new Img(s.W, s.H, 1, s) { Bitonal = false };
            for (int i = 0; i < s.W * s.H; i++) d.Px[i] = (byte)s.Gray(i);
            return d;
        }

        /// <summary>1-bit image: mode 1 Atkinson diffusion, 3 ordered (cell) dither, else a threshold chosen by Otsu's method.</summary>
        public static Img ToBitonal(Img s, int mode)
        {
            int n = s.W * s.H;
            var g = new int[n];
            var hist = new long[256];
            for (int i = 0; i < n; i++) hist[g[i] = s.Gray(i)]++;
            var d = new Img(s.W, s.H, 1, s) { Bitonal = true };
            if (mode == 1)
            {
                for (int y = 0; y < s.H; y++)
                    for (int x = 0; x < s.W; x++)
                    {
                        int i = y * s.W + x, v = g[i] < 128 ? 0 : 255, e = (g[i] - v) / 8;
                        d.Px[i] = (byte)v;
                        void Add(int xx, int yy) { if (xx >= 0 && xx < s.W && yy < s.H) g[yy * s.W + xx] += e; }
                        Add(x + 1, y); Add(x + 2, y); Add(x - 1, y + 1); Add(x, y + 1); Add(x + 1, y + 1); Add(x, y + 2);
                    }
                return d;
            }
            if (mode == 3)
            {
                int[] bayer = { 0, 8, 2, 10, 12, 4, 14, 6, 3, 11, 1, 9, 15, 7, 13, 5 };
                for (int i = 0; i < n; i++)
                    d.Px[i] = (byte)(g[i] * 16 / 256 > bayer[(i / s.W % 4) * 4 + i % s.W % 4] ? 255 : 0);
                return d;
            }
            // Otsu: the threshold that best separates the two classes of the histogram.
            long total = 0; for (int v = 0; v < 256; v++) total += v * hist[v];
            long wB = 0, sumB = 0; double best = -1; int t = 128;
            for (int v = 0; v < 256; v++)
            {
                wB += hist[v]; if (wB == 0) continue;
                long wF = n - wB; if (wF == 0) break;
                sumB += v * hist[v];
                double mB = (double)sumB / wB, mF = (double)(total - sumB) / wF, between = (double)wB * wF * (mB - mF) * (mB - mF);
                if (between > best) { best = between; t = v; }
            }
            for (int i = 0; i < n; i++) d.Px[i] = (byte)(g[i] <= t ? 0 : 255);
            return d;
        }

        /// <summary>Majority filter: each pixel takes the colour most of its window holds (window of about threshold pixels, 3x3 at least).</summary>
        public static Img Majority(Img s, int threshold)
        {
            var b = s.Bitonal ? s : ToBitonal(s, 2);
            int r = Math.Max(1, ((int)Math.Sqrt(Math.Max(threshold, 9)) - 1) / 2);
            var d = new Img(b.W, b.H, 1, b) { Bitonal = true };
            for (int y = 0; y < b.H; y++)
                for (int x = 0; x < b.W; x++)
                {
                    int black = 0, all = 0;
                    for (int yy = Math.Max(0, y - r); yy <= Math.Min(b.H - 1, y + r); yy++)
                        for (int xx = Math.Max(0, x - r); xx <= Math.Min(b.W - 1, x + r); xx++) { all++; if (b.Px[yy * b.W + xx] < 128) black++; }
                    d.Px[y * b.W + x] = (byte)(black * 2 > all ? 0 : 255);
                }
            return d;
        }

        public static Img Crop(Img s, int x0, int y0, int w, int h)
        {
            if (x0 < 0 || y0 < 0 || w <= 0 || h <= 0) return null;
            w = Math.Min(w, s.W - x0); h = Math.Min(h, s.H - y0);
            if (w <= 0 || h <= 0) return null;
            var d = new Img(w, h, s.C, s);
            for (int y = 0; y < h; y++) Buffer.BlockCopy(s.Px, ((y0 + y) * s.W + x0) * s.C, d.Px, y * w * s.C, w * s.C);
            return d;
        }

        static readonly string[] FontDirs = { "/usr/share/fonts/truetype/dejavu", "/usr/share/fonts/truetype/liberation" };

        static byte[] FontFile(bool bold)
        {
            foreach (var dir in FontDirs)
                foreach (var name in bold ? new[] { "DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf" } : new[] { "DejaVuSans.ttf", "LiberationSans-Regular.ttf" })
                    if (File.Exists(Path.Combine(dir, name))) return File.ReadAllBytes(Path.Combine(dir, name));
            return null;
        }

        /// <summary>
        /// Writes text in black into the box (left, top, right, bottom) in pixels, line by line from its top.
        /// Options: S=point size, J=L/C/R justification, W=weight (700 and up: bold); other letters are ignored.
        /// </summary>
        public static int Annotate(Img img, string text, string font, string opts, int left, int top, int right, int bottom)
        {
            int size = 10, weight = 400; char just = 'L';
            var u = opts.ToUpperInvariant();
            for (int i = 0; i + 1 < u.Length; i++)
            {
                if (u[i + 1] != '=' || i + 2 >= u.Length) continue;
                int j = i + 2, k = j; while (k < u.Length && char.IsDigit(u[k])) k++;
                int.TryParse(u.Substring(j, k - j), out int v);
                if (u[i] == 'S' && v > 0) size = v;
                else if (u[i] == 'W' && v > 0) weight = v;
                else if (u[i] == 'J') just = u[j];
            }
            var data = FontFile(weight >= 700);
            if (data == null) return NOTENABLED;
            var f = StbTrueType.CreateFont(data, 0);
            if (f == null) return FILEFMT;
            float scale = StbTrueType.stbtt_ScaleForPixelHeight(f, size * img.YRes / 72f);
            int asc, desc, gap;
            StbTrueType.stbtt_GetFontVMetrics(f, &asc, &desc, &gap);
            right = Math.Min(right, img.W); bottom = Math.Min(bottom, img.H);
            int baseline = top + (int)Math.Round(asc * scale);
            foreach (var line in text.Replace("\r", "").Split('\n'))
            {
                int width = 0;
                foreach (char ch in line) { int adv, lsb; StbTrueType.stbtt_GetCodepointHMetrics(f, ch, &adv, &lsb); width += (int)Math.Round(adv * scale); }
                int pen = just == 'R' ? right - width : just == 'C' ? (left + right - width) / 2 : left;
                foreach (char ch in line)
                {
                    int adv, lsb, gw, gh, xo, yo;
                    StbTrueType.stbtt_GetCodepointHMetrics(f, ch, &adv, &lsb);
                    byte* bmp = StbTrueType.stbtt_GetCodepointBitmap(f, scale, scale, ch, &gw, &gh, &xo, &yo);
                    for (int y = 0; y < gh; y++)
                        for (int x = 0; x < gw; x++)
                        {
                            int px = pen + xo + x, py = baseline + yo + y;
                            if (bmp[y * gw + x] < 128 || px < Math.Max(left, 0) || py < Math.Max(top, 0) || px >= right || py >= bottom) continue;
                            for (int c = 0; c < img.C; c++) img.Px[(py * img.W + px) * img.C + c] = 0;
                        }
                    if (bmp != null) StbTrueType.stbtt_FreeBitmap(bmp, null);
                    pen += (int)Math.Round(adv * scale);
                }
                baseline += (int)Math.Round((asc - desc + gap) * scale);
            }
            return SUCCESS;
        }
    }
}
