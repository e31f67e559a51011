// Stand-in for the native AMPLIB64.DLL imaging library (Windows only, not available here).
// Published with NativeAOT as libAMPLIB64.so; exports only the entry points that AmpLibNetClasses'
// AmpLibAPI wrappers call for AmpLibNet and for x9TIF, and those X9SQL's WorkImage imports itself
// (its ordinals #121 and #139 are ampGetImageBlock and ampGrayGetImageBlock by name here). The image work is real (ImageCodec, ImageOps).
// Recognition (camera MICR read, coupon detection) and the licence refresh answer as an unlicensed
// library does: ampERR_SECLICREQUIRED, with empty results.
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace AmpLib
{
    public static unsafe class Exports
    {
        // Error codes, as AmpLibAPI.vb names them.
        internal const int SUCCESS = 0, NOIMAGE = 3, BADHANDLE = 15, CALLERR = 19, BADFILENAME = 23, IO = 24,
            TIFF = 27, INVPAGE = 41, INVARG = 47, CREATEF = 48, FILEFMT = 76, DECOMPERR = 87, IONOSUCH = 96,
            NOTENABLED = 30, SECLICREQUIRED = 107, ZEROIMAGE = 108;

        static string traceFile;

        static string Str(byte* p) => p == null ? "" : Marshal.PtrToStringUTF8((IntPtr)p) ?? "";

        static Img Get(IntPtr h) => h == IntPtr.Zero ? null : GCHandle.FromIntPtr(h).Target as Img;

        // Appends one line per call to the trace file while tracing is on (ampTraceEnable).
        static int R(int rc, [CallerMemberName] string name = "")
        {
            if (traceFile != null)
            {
                try { File.AppendAllText(traceFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {name} rc={rc}\n"); } catch { }
            }
            return rc;
        }

        static int Run(Func<int> f, [CallerMemberName] string name = "")
        {
            try { return R(f(), name); }
            catch (Exception) { return R(CALLERR, name); }
        }

        [UnmanagedCallersOnly(EntryPoint = "ampCreateWorkImage")]
        public static int ampCreateWorkImage(IntPtr* pWorkImage, int maxWidth, int maxHeight)
        {
            *pWorkImage = GCHandle.ToIntPtr(GCHandle.Alloc(new Img()));
            return R(SUCCESS);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampCreateGrayWorkImage")]
        public static int ampCreateGrayWorkImage(IntPtr* pWorkImage, int maxWidth, int maxHeight)
        {
            *pWorkImage = GCHandle.ToIntPtr(GCHandle.Alloc(new Img { GrayWork = true }));
            return R(SUCCESS);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampFreeImage")]
        public static int ampFreeImage(IntPtr pWorkImage)
        {
            if (pWorkImage == IntPtr.Zero) return R(BADHANDLE);
            GCHandle.FromIntPtr(pWorkImage).Free();
            return R(SUCCESS);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampLoadImage")]
        public static int ampLoadImage(IntPtr pWorkImage, byte* fileName, byte* opts, byte* ctype, int imgnum)
        {
            string file = Str(fileName), o = Str(opts);
            return Run(() =>
            {
                var img = Get(pWorkImage);
                if (img == null) return BADHANDLE;
                if (file.Length == 0) return BADFILENAME;
                if (!File.Exists(file)) return IONOSUCH;
                return ImageCodec.Load(img, File.ReadAllBytes(file), imgnum, o);
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ampLoadImageBuffer")]
        public static int ampLoadImageBuffer(IntPtr pWorkImage, byte* opts, byte* ctype, int imgnum, byte* buffer, int size)
        {
            string o = Str(opts);
            var data = buffer == null || size <= 0 ? Array.Empty<byte>() : new ReadOnlySpan<byte>(buffer, size).ToArray();
            return Run(() =>
            {
                var img = Get(pWorkImage);
                if (img == null) return BADHANDLE;
                return data.Length == 0 ? ZEROIMAGE : ImageCodec.Load(img, data, imgnum, o);
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ampLoadImageBufferEx")]
        public static int ampLoadImageBufferEx(IntPtr pWorkImage, byte* opts, byte* ctype, int imgnum, byte* buffer, int size, IntPtr license)
        {
            string o = Str(opts);
            var data = buffer == null || size <= 0 ? Array.Empty<byte>() : new ReadOnlySpan<byte>(buffer, size).ToArray();
            return Run(() =>
            {
                var img = Get(pWorkImage);
                if (img == null) return BADHANDLE;
                return data.Length == 0 ? ZEROIMAGE : ImageCodec.Load(img, data, imgnum, o);
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ampSaveImage")]
        public static int ampSaveImage(IntPtr pWorkImage, byte* fileName, byte* opts, byte* ctype, int kdy)
            => Save(pWorkImage, Str(fileName), Str(opts), Str(ctype));

        [UnmanagedCallersOnly(EntryPoint = "ampSaveImageEx")]
        public static int ampSaveImageEx(IntPtr pWorkImage, byte* fileName, byte* opts, byte* ctype, int kdy, int noAscii)
            => Save(pWorkImage, Str(fileName), Str(opts), Str(ctype));

        static int Save(IntPtr h, string file, string opts, string ctype, [CallerMemberName] string name = "")
        {
            return Run(() =>
            {
                var img = Get(h);
                if (img == null) return BADHANDLE;
                if (img.W == 0) return NOIMAGE;
                if (file.Length == 0) return BADFILENAME;
                return ImageCodec.Save(img, file, opts, ctype);
            }, name);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampCopyImage")]
        public static int ampCopyImage(IntPtr src, IntPtr dest) => Op(src, dest, s => s.Clone());

        [UnmanagedCallersOnly(EntryPoint = "ampScaleImage")]
        public static int ampScaleImage(IntPtr src, IntPtr dest, int threshold, int xIn, int xOut, int yIn, int yOut)
        {
            if (xIn <= 0 || yIn <= 0 || xOut <= 0 || yOut <= 0) return R(INVARG);
            return Op(src, dest, s => ImageOps.Scale(s, (int)((long)s.W * xOut / xIn), (int)((long)s.H * yOut / yIn), threshold));
        }

        [UnmanagedCallersOnly(EntryPoint = "ampRotateImage")]
        public static int ampRotateImage(IntPtr src, IntPtr dest, int angle) => Op(src, dest, s => ImageOps.Rotate(s, angle));

        // nStyle 1 makes a 1-bit image (nMode 1 Atkinson, 2 simple threshold, 3 ordered dither); 8 a grey one.
        [UnmanagedCallersOnly(EntryPoint = "ampConvertImage")]
        public static int ampConvertImage(IntPtr src, IntPtr dest, int style, int mode)
        {
            if (style != 1 && style != 8) return R(INVARG);
            return Op(src, dest, s => style == 1 ? ImageOps.ToBitonal(s, mode) : ImageOps.ToGray(s));
        }

        [UnmanagedCallersOnly(EntryPoint = "ampFilterImage")]
        public static int ampFilterImage(IntPtr src, IntPtr dest, byte* filterName, byte* subcode, int threshold)
        {
            string f = Str(filterName);
            if (!f.Equals("Major", StringComparison.OrdinalIgnoreCase)) return R(INVARG);
            return Op(src, dest, s => ImageOps.Majority(s, threshold));
        }

        [UnmanagedCallersOnly(EntryPoint = "ampInvertImage")]
        public static int ampInvertImage(IntPtr pWorkImage) => Op(pWorkImage, pWorkImage, ImageOps.Invert);

        // 1-bit image at nDestRes dpi (0: as it is), dblInchesWidth x dblInchesHeight (0: as it is).
        [UnmanagedCallersOnly(EntryPoint = "ampThresholdImage")]
        public static int ampThresholdImage(IntPtr src, IntPtr dest, int destRes, double inchesWidth, double inchesHeight, int type)
            => Op(src, dest, s =>
            {
                int res = destRes > 0 ? destRes : s.XRes;
                int w = inchesWidth > 0 ? (int)(inchesWidth * res) : s.W * res / s.XRes;
                int h = inchesHeight > 0 ? (int)(inchesHeight * res) : s.H * res / s.XRes;
                var d = w == s.W && h == s.H ? s : ImageOps.Scale(s, w, h, 0);
                if (d == null) return null;
                d = ImageOps.ToBitonal(d, type == 1 || type == 3 ? type : 2);
                d.XRes = d.YRes = res;
                return d;
            });

        // Crops the image to what lies inside the given margins.
        [UnmanagedCallersOnly(EntryPoint = "ampSetImageMargins")]
        public static int ampSetImageMargins(IntPtr pWorkImage, int top, int left, int bottom, int right)
            => Op(pWorkImage, pWorkImage, s => ImageOps.Crop(s, left, top, s.W - left - right, s.H - top - bottom));

        // Applies f to the image at src and stores the result at dest (which may be src).
        static int Op(IntPtr src, IntPtr dest, Func<Img, Img> f, [CallerMemberName] string name = "")
        {
            return Run(() =>
            {
                Img s = Get(src), d = Get(dest);
                if (s == null || d == null) return BADHANDLE;
                if (s.W == 0) return NOIMAGE;
                var r = f(s);
                if (r == null) return INVARG;
                d.Set(r);
                return SUCCESS;
            }, name);
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct AmpRect { public int Left, Top, Right, Bottom; }

        [UnmanagedCallersOnly(EntryPoint = "ampAnnotateImage")]
        public static int ampAnnotateImage(IntPtr pWorkImage, byte* data, byte* font, byte* opts, AmpRect* roi)
        {
            string text = Str(data), f = Str(font), o = Str(opts);
            var r = *roi;
            return Run(() =>
            {
                var img = Get(pWorkImage);
                if (img == null) return BADHANDLE;
                if (img.W == 0) return NOIMAGE;
                return ImageOps.Annotate(img, text, f, o, r.Left, r.Top, r.Right, r.Bottom);
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ampGetImageMetrics")]
        public static int ampGetImageMetrics(IntPtr pWorkImage, int* dx, int* dy, int* ix, int* iy, int* pitch, int* height)
        {
            int bpp = 0;
            return Metrics(pWorkImage, dx, dy, ix, iy, pitch, height, &bpp);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampGetGrayImageMetrics")]
        public static int ampGetGrayImageMetrics(IntPtr pWorkImage, int* dx, int* dy, int* ix, int* iy, int* pitch, int* height, int* bpp)
            => Metrics(pWorkImage, dx, dy, ix, iy, pitch, height, bpp);

        static int Metrics(IntPtr h, int* dx, int* dy, int* ix, int* iy, int* pitch, int* height, int* bpp, [CallerMemberName] string name = "")
        {
            var img = Get(h);
            if (img == null) return R(BADHANDLE, name);
            if (img.W == 0) return R(NOIMAGE, name);
            *dx = img.W; *dy = img.H; *ix = 1; *iy = 1; *height = img.H;
            *bpp = img.Bitonal ? 1 : 8 * img.C;
            // Row length in pixels, a whole number of dwords.
            *pitch = img.Bitonal ? (img.W + 31) / 32 * 32 : (img.W + 3) / 4 * 4;
            return R(SUCCESS, name);
        }

        // A dx x dy block from (x, y) into buf, rows of dx pixels: 1 bit a pixel (1 = black) or, for
        // the grey form, 1 byte a pixel (grey level). Outside the image is white.
        [UnmanagedCallersOnly(EntryPoint = "ampGetImageBlock")]
        public static int ampGetImageBlock(IntPtr pWorkImage, int dx, int dy, int x, int y, byte* buf) => Block(pWorkImage, dx, dy, x, y, buf, false);

        [UnmanagedCallersOnly(EntryPoint = "ampGrayGetImageBlock")]
        public static int ampGrayGetImageBlock(IntPtr pWorkImage, int dx, int dy, int x, int y, byte* buf) => Block(pWorkImage, dx, dy, x, y, buf, true);

        static int Block(IntPtr h, int dx, int dy, int x0, int y0, byte* buf, bool gray, [CallerMemberName] string name = "")
        {
            var img = Get(h);
            if (img == null) return R(BADHANDLE, name);
            if (img.W == 0) return R(NOIMAGE, name);
            if (buf == null || dx <= 0 || dy <= 0) return R(INVARG, name);
            int stride = gray ? dx : (dx + 7) / 8;
            for (int y = 0; y < dy; y++)
            {
                byte* row = buf + (long)y * stride;
                if (!gray) new Span<byte>(row, stride).Clear();
                for (int x = 0; x < dx; x++)
                {
                    int sx = x0 + x, sy = y0 + y;
                    int v = sx < img.W && sy < img.H && sx >= 0 && sy >= 0 ? img.Gray(sy * img.W + sx) : 255;
                    if (gray) row[x] = (byte)v;
                    else if (v < 128) row[x >> 3] |= (byte)(0x80 >> (x & 7));
                }
            }
            return R(SUCCESS, name);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampGetImageResolution")]
        public static int ampGetImageResolution(IntPtr pWorkImage, int* xRes, int* yRes)
        {
            var img = Get(pWorkImage);
            if (img == null) return R(BADHANDLE);
            if (img.W == 0) return R(NOIMAGE);
            *xRes = img.XRes; *yRes = img.YRes;
            return R(SUCCESS);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampSetImageResolution")]
        public static int ampSetImageResolution(IntPtr pWorkImage, int xRes, int yRes)
        {
            var img = Get(pWorkImage);
            if (img == null) return R(BADHANDLE);
            if (img.W == 0) return R(NOIMAGE);
            if (xRes <= 0 || yRes <= 0) return R(INVARG);
            img.XRes = xRes; img.YRes = yRes;
            return R(SUCCESS);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampTraceEnable")]
        public static int ampTraceEnable(int state, byte* file)
        {
            string f = Str(file);
            traceFile = state != 0 && f.Length > 0 ? f : null;
            return R(SUCCESS);
        }

        // Recognition and licence entry points: an unlicensed library reads nothing.
        [UnmanagedCallersOnly(EntryPoint = "ampReadCameraEx")]
        public static int ampReadCameraEx(IntPtr front, IntPtr rear, byte* options, byte* micrOutput, IntPtr frontTiff, IntPtr rearTiff,
            byte* cameraResult, byte* resultInfo, IntPtr frontGray, IntPtr rearGray)
        {
            if (micrOutput != null) *micrOutput = 0;
            return R(SECLICREQUIRED);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampPrepMicrEx")]
        public static int ampPrepMicrEx(IntPtr src, IntPtr dest, byte* prepInfo, byte* virtualCoord) => R(SECLICREQUIRED);

        [UnmanagedCallersOnly(EntryPoint = "ampDetectCoupon")]
        public static int ampDetectCoupon(IntPtr front, IntPtr back, int forceResolution, int fieldsCount, int* detected, int* rotated180, int* side,
            int fieldType1, long symbologyMask1, int checksum1, int minLength1, int maxLength1,
            int fieldType2, long symbologyMask2, int checksum2, int minLength2, int maxLength2,
            int* lengthField1, int* lengthField2, byte* results1, byte* results2,
            int* dx1, int* dy1, int* x1, int* y1, int* dx2, int* dy2, int* x2, int* y2)
        {
            *detected = 0; *lengthField1 = 0; *lengthField2 = 0;
            return R(SECLICREQUIRED);
        }

        [UnmanagedCallersOnly(EntryPoint = "ampRefreshLicense")]
        public static int ampRefreshLicense(byte* primaryFolder, byte* secondaryFolder) => R(SECLICREQUIRED);
    }
}
