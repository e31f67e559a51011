/*
 * Wraps a native gray work-image handle from amplib64.dll and offers load, rotate, invert, deskew,
 * clean, scale, threshold and save operations on it, plus static helpers that write TIF files with
 * fixed options and that crop and rescale image files. Most transforming methods allocate a fresh
 * native destination image, run one native call from the current handle into it, free the old
 * handle, adopt the new one and call Refresh to reload size, pitch, bit depth and DPI.
 * GetModifiedImage drives this pipeline: it loads bytes through FromBuffer, applies a
 * semicolon-separated list of modifications, optionally scales, then renders through
 * System.Drawing into a stream. GetModifiedImage and the byte-array WriteConformingTifImage hold
 * the shared lockAMPLIB around their native work; the other members do not lock.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Drawing;
using AmpLibNetClasses;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.Images;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace MelsaRia.X9SQL.Images
{
    /// <summary>
    /// Owns the native handle in m_workImage. Dispose frees it and zeroes it, so a second Dispose
    /// does nothing. The public properties describe the native image only as of the last Refresh.
    /// </summary>
    public class WorkImage : IDisposable
    {
        #region AmpLib Readonly  Properties and Structures

        //the properties are gotten using this object.
        //so they are readonly
        struct AMPQUAD
        {
            /// <summary>
            /// Passed by ref to ampPrepMicrEx, so field order and int widths must match what the
            /// native call expects. Deskew passes it zeroed and does not read it back.
            /// </summary>
            public int ulcX;
            public int ulcY;
            public int urcX;
            public int urcY;
            public int llcX;
            public int llcY;
            public int lrcX;
            public int lrcY;
        }
        struct ampPREPINFO
        {
            /// <summary>
            /// Passed by ref to ampPrepMicrEx; Deskew sets BlackEdges to true and leaves the other
            /// fields at zero.
            /// </summary>
            public bool BlackEdges;
            public float SkewDetected;
            public int Rotate;
            public int Resolution;
        }
        #endregion 

        #region AmpLib dll imports 
        /// <summary>
        /// The imports return an int status, and the wrappers below treat zero as success and turn
        /// other codes into exceptions that carry the code.
        /// </summary>
        [DllImport("amplib64.dll")]
        static extern int ampCreateGrayWorkImage(out IntPtr workImage, int maxWidth, int maxHeight);
        [DllImport("amplib64.dll")]
        static extern int ampFilterImage(IntPtr src, IntPtr dst, [MarshalAs(UnmanagedType.LPStr)] string lpszFilt, [MarshalAs(UnmanagedType.LPStr)] string lpszSubcode, int threshold);
        [DllImport("amplib64.dll")]
        static extern int ampFreeImage(IntPtr workImage);
        [DllImport("amplib64.dll")]
        static extern int ampGetGrayImageMetrics(IntPtr workImage, out int dx, out int dy, out int x, out int y, out int pitch, out int height, out int bpp);
        /// <summary>
        /// Bound by ordinal rather than by name; the 1-bit branch of Save copies raw rows through
        /// it.
        /// </summary>
        [DllImport("amplib64.dll", EntryPoint = "#121",CallingConvention = CallingConvention.StdCall)]
        static extern int ampGetImageBlock(IntPtr workImage, int dx, int dy, int x, int y, IntPtr buf);
        [DllImport("amplib64.dll")]
        static extern int ampGetImageResolution(IntPtr workImage, out int xDPI, out int yDPI);
        [DllImport("amplib64.dll")]
        static extern int ampSetImageResolution(IntPtr workImage, int xDPI, int yDPI);

        /// <summary>
        /// Also bound by ordinal; Save uses it for the 8-bit gray case.
        /// </summary>
        [DllImport("amplib64.dll", EntryPoint = "#139",CallingConvention = CallingConvention.StdCall)]
        static extern int ampGrayGetImageBlock(IntPtr workImage, int dx, int dy, int x, int y, IntPtr buf);
        [DllImport("amplib64.dll")]
        static extern int ampInvertImage(IntPtr workImage);
        [DllImport("amplib64.dll")]
        static extern int ampLoadImageBufferEx(IntPtr workImage, string options, string ftype, int imageNumber, IntPtr buffer, int size, IntPtr license);
        [DllImport("amplib64.dll")]
        static extern int ampPrepMicrEx(IntPtr src, IntPtr dst, ref ampPREPINFO pinfo, ref AMPQUAD virtualCoord);
        [DllImport("amplib64.dll")]
        static extern int ampRotateImage(IntPtr src, IntPtr dst, int angle);
        [DllImport("amplib64.dll")]
        static extern int ampScaleImage(IntPtr src, IntPtr dst, int threshold, int xInp, int xOut, int yInp, int yOut);
        [DllImport("amplib64.dll")]
        static extern int ampSaveImage(IntPtr src, [MarshalAs(UnmanagedType.LPStr)] string filename, [MarshalAs(UnmanagedType.LPStr)] string opts, [MarshalAs(UnmanagedType.LPStr)]string ftype, int kdy);
        [DllImport("amplib64.dll")]
        static extern int ampSaveImageEx(IntPtr src, [MarshalAs(UnmanagedType.LPStr)] string filename, [MarshalAs(UnmanagedType.LPStr)] string opts, [MarshalAs(UnmanagedType.LPStr)]string ftype, int kdy);
        [DllImport("amplib64.dll")]
        static extern int ampThresholdImage(IntPtr src, IntPtr dst, int resolution, double x, double y, int nType);
        #endregion 
        #region Standard Properties
        //Standard properties
        public int xDPI { get; set; }
        public int yDPI { get; set; }
        public int BitsPerPixel { get; set; }
        /// <summary>
        /// DX and DY serve as pixel width and height: scaling keeps their ratio, and Save crops its
        /// output to DX by DY.
        /// </summary>
        public int DX { get; set; }
        public int DY { get; set; }
        public int Height { get; set; }
        /// <summary>
        /// Save uses Pitch as the width of the intermediate bitmap it copies raw rows into, then
        /// draws only the DX-wide part of it.
        /// </summary>
        public int Pitch { get; set; }
        #endregion 

        //standard member variales
        IntPtr m_workImage = IntPtr.Zero;

        #region Constructor & Deconstructor
        //we recieve an existing workimage, just a C++ handle or pointer.
        //this object wraps the C++ workImage handle into a managed object.
        public WorkImage(IntPtr workImage)
        {
            // Takes ownership of the handle, so Dispose will free it. Refresh throws if the handle
            // is zero or its metrics cannot be read, so construction fails in those cases.
            m_workImage = workImage;
            Refresh();
        }
        public void Dispose()
        {
            Free(ref m_workImage);
        }
        #endregion 

        #region Derived Functions
        public class ImageResult
        {
            public int ReturnCode { get; set; }
            public string Message { get; set; }
        }

        public class ImageData
        {
            public byte[] Buffer { get;set;}
            public float Width { get; set; }
            public float Height { get; set; }
        }

        /// <summary>
        /// Runs GetModifiedImage on a pool task and blocks until it ends, so the caller still
        /// waits. Any failure surfaces from task.Wait wrapped in an AggregateException.
        /// </summary>
        public static ImageData GetModifiedImageOnBackgroundThread(string imagePath, ImageFormat imageFormat, IEnumerable<string> mods, int targetWidth, int targetHeight)
        {
                var task = new TaskFactory<ImageData>().StartNew(() =>
                {
                    float W=0, H=0;
                    byte[] X = GetModifiedImage(imagePath, imageFormat, mods, targetWidth, targetHeight, out W, out H);
                    ImageData id = new ImageData();
                    try
                    {
                        id.Width = W;
                        id.Height = H;
                        // Copies the result into a new array of the same length instead of keeping
                        // X.
                        id.Buffer = new byte[X.Length];
                        X.CopyTo(id.Buffer, 0);
                    } catch (Exception e)
                    {
                        throw new Exception("Error creating image data object", e);
                    }

                    return id;
                });
            task.Wait();
            return task.Result;
        }

        /// <summary>
        /// Static and shared across all instances, so concurrent callers of the two locking methods
        /// run their native calls one at a time.
        /// </summary>
        private static object lockAMPLIB = new object();

        public static byte[] GetModifiedImage(string imagePath, ImageFormat imageFormat, IEnumerable<string> mods, int targetWidth, int targetHeight, out float imageWidth, out float imageHeight)
        {
            if (string.IsNullOrWhiteSpace(imagePath))
            {
                throw new Exception("Image Path is null");
            }
            var bytes = default(byte[]);
            try
            {
                bytes = System.IO.File.ReadAllBytes(imagePath);
            } catch(Exception e)
            {
                throw new Exception("Error reading image from " + imagePath, e);
            }
            // The list is joined with ';' so the byte overload can split it again; for example,
            // ["lrot", "invert"] becomes "lrot;invert".
            return GetModifiedImage(bytes, imageFormat, string.Join(";", mods), targetWidth, targetHeight, out imageWidth, out imageHeight);
        }

        /// <summary>
        /// Loads the bytes into a work image, applies each named modification in order, scales when
        /// both targets are non-negative, and returns the image encoded in imageFormat. The out
        /// sizes are the pre-scale DX and DY, or 0 when no scaling happens.
        /// </summary>
        public static byte[] GetModifiedImage(byte[] imageBytes, ImageFormat imageFormat, string mods, int targetWidth, int targetHeight, out float imageWidth, out float imageHeight)
        {
            imageWidth = 0;
            imageHeight = 0;
            byte[] bytes = null;
             lock (lockAMPLIB)
                {
                // The using block frees the native handle even when a modification or the save
                // throws.
                using (var workImage = WorkImage.FromBuffer(imageBytes))
                {
                    if (workImage == null)
                    {
                        throw new Exception("Invalid image data found.");
                    }
                    // An empty mods string splits into one empty entry that matches no case, so
                    // nothing is applied. Unknown names are skipped without error.
                    var modifications = mods.Split(';');
                    foreach (var m in modifications)
                    {
                        if (m == "lrot")
                        {
                            // lrot and rrot pass fixed angles of 90 and 270 to Rotate.
                            workImage.Rotate(90);
                            continue;
                        }
                        if (m == "rrot")
                        {
                            workImage.Rotate(270);
                            continue;
                        }
                        if (m.StartsWith("rotation"))
                        {
                            // Takes the text after the first colon as degrees, so "rotation:180"
                            // rotates by 180. A value with no colon throws
                            // IndexOutOfRangeException, and a non-number throws FormatException;
                            // either one leaves the lock and the method.
                            var r = Convert.ToInt32(m.Split(':')[1]);
                            workImage.Rotate(r);
                        }
                        if (m == "invert")
                        {
                            workImage.Invert();
                            continue;
                        }
                        if (m == "deskew")
                        {
                            // Deskew, Clean, Rotate and the scaling methods catch their own
                            // failures and return, so a failed step leaves the image unchanged and
                            // the loop goes on.
                            workImage.Deskew();
                            continue;
                        }
                        if (m == "clean")
                        {
                            workImage.Clean();
                            continue;
                        }
                    }

                    // A target of zero passes this test. A negative width or height skips scaling,
                    // and imageWidth and imageHeight then stay 0.
                    if (targetWidth >= 0 && targetHeight >= 0)
                    {
                        workImage.ScaleToBestFit(targetWidth, targetHeight, out imageWidth, out imageHeight);
                    }
                    using (MemoryStream ms = new MemoryStream())
                    {
                        try
                        {
                            workImage.Save(ms, imageFormat);
                        }
                        catch (Exception e)
                        {
                            throw new Exception("Error saving amplib workimage to memory stream", e);
                        }
                        try
                        {
                            bytes = ms.ToArray();
                        }
                        catch (Exception e)
                        {
                            throw new Exception("Error saving image in memory steam to byte array", e);
                        }
                    }

                    return bytes;
                }
            }
        }

        /// <summary>
        /// Creates an empty native gray image, copies the bytes into unmanaged memory and loads
        /// them from there. It either returns a WorkImage that owns the handle or throws with the
        /// native code, and in both cases it frees the unmanaged buffer.
        /// </summary>
        public static WorkImage FromBuffer(byte[] b)
        {
            IntPtr workImage = IntPtr.Zero;
            IntPtr cp = IntPtr.Zero;
            try
            {
                int rc;
                // Created with zero size limits; the load call below fills it.
                if ((rc = ampCreateGrayWorkImage(out workImage, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }
                //add some padding to allocation incase something goes wrong
                //in the loadbuffer
                cp = Marshal.AllocHGlobal(b.Length + 500);
                // The unmanaged copy is only needed during the load call; the finally block frees
                // it whether or not loading succeeds.
                Marshal.Copy(b, 0, cp, b.Length);
                // A non-zero code aborts here, and the finally block frees the half-built handle.
                if ((rc = ampLoadImageBufferEx(workImage, "", "", 0, cp, b.Length, IntPtr.Zero)) != 0)
                {
                    throw new Exception("ampLoadImageBufferSub -> " + rc.ToString());
                }
                var wi = new WorkImage(workImage);
                // Zeroing the local hands ownership to the new WorkImage, so the Free in the
                // finally block skips it. If the WorkImage constructor throws first, the local is
                // still set and is freed.
                workImage = IntPtr.Zero;
                return wi;
            }
            finally
            {
                if (cp != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(cp);
                    cp = IntPtr.Zero;
                }
                Free(ref workImage);
            }
        }

        /// <summary>
        /// Runs ampPrepMicrEx from the current image into a new one and adopts the result.
        /// </summary>
        public void Deskew()
        {
            IntPtr ip = IntPtr.Zero;
            try
            {
                int rc;
                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }

                ampPREPINFO pinfo = new ampPREPINFO();
                pinfo.BlackEdges = true;
                pinfo.SkewDetected = 0;
                pinfo.Resolution = 0;
                pinfo.Rotate = 0;
                AMPQUAD virtualCoord = new AMPQUAD();

                if ((rc = ampPrepMicrEx(m_workImage, ip, ref pinfo, ref virtualCoord)) != 0)
                {
                    throw new Exception("ampPrepMicrEx -> " + rc.ToString());
                }

                // The order matters: free the old handle, adopt the new one, then zero ip before
                // Refresh, so the finally block does not free the adopted image.
                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();
            }
            catch (Exception)
            {
                // Any failure returns silently. If the native call failed, the image is left as it
                // was.
                return;
            }
            finally
            {
                Free(ref ip);
            }
        }

        /// <summary>
        /// Filters through ampFilterImage with fixed arguments, using the same allocate, convert,
        /// swap and Refresh steps as Deskew. It also returns silently on failure.
        /// </summary>
        public void Clean()
        {
            IntPtr ip = IntPtr.Zero;

            try
            {
                int rc;
                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }

                        const string defCleaning = "major";
                        const string defCleaning2 = "201";
                        const int defCleaningThresh = 8;

                if ((rc = ampFilterImage(m_workImage, ip, defCleaning, defCleaning2, defCleaningThresh)) != 0)
                {
                    throw new Exception("ampFilterImage -> " + rc.ToString());
                }

                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();
            }
            catch (Exception)
            {
                return;
            }
            finally
            {
                Free(ref ip);
            }
        }

        /// <summary>
        /// Works in place on the current handle, so no swap or Refresh follows, and its return code
        /// is not checked.
        /// </summary>
        public void Invert()
        {
            ampInvertImage(m_workImage);
        }

        /// <summary>
        /// Scales to a width rounded up to a multiple of 32 and a height that keeps the aspect
        /// ratio, then swaps in the result. Failures, including a DX of zero, are swallowed.
        /// </summary>
        public void ScaleToWidth(int width)
        {
            IntPtr ip = IntPtr.Zero;

            try
            {
                int rc;
                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }

                // Rounds up to a multiple of 32: 100 becomes 128, and 128 stays 128.
                width = (width + 31) & ~31;
                // Integer rounding to the nearest value: for DX 1000, DY 450 and width 128,
                // (450*128 + 500)/1000 = 58.
                int newHeight = (DY * width + (DX >> 1)) / DX;

                if ((rc = ampScaleImage(m_workImage, ip, 0, DX, width, DY, newHeight)) != 0) 
                {
                    throw new Exception("ampScaleImage -> " + rc.ToString());
                }

                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();

            }
            catch
            {
                return;
            }
            finally
            {
                Free(ref ip);
            }

        }

        /// <summary>
        /// Fits the image inside width by height while keeping its aspect ratio, then swaps in the
        /// scaled copy.
        /// </summary>
        public void ScaleToBestFit(int width, int height, out float imageX, out float imageY)
        {
            IntPtr ip = IntPtr.Zero;
            imageX = 0;
            imageY = 0;
            try
            {
                int rc;
                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }
                // imageX and imageY report the size before scaling, not after. They stay 0 only if
                // creating the destination fails.
                imageX = DX;
                imageY = DY;
                // Only the width is rounded up to a multiple of 32 before the ratios are taken.
                width = (width + 31) & ~31;
                double widthScale = (double)width / (double)DX;
                double heightScale = (double)height / (double)DY;
                // The smaller ratio wins. For DX 2000, DY 900 and a 600 by 400 target: width
                // becomes 608, the ratios are 0.304 and 0.444, so the image scales by 0.304 to 608
                // by 274 (900*0.304 + 0.5 = 274.1, truncated to 274).
                double scaleFactor = Math.Min(widthScale, heightScale);
                int adjustedHeight = (int)((double)DY * scaleFactor + 0.5);
                int adjustedWidth = (int)((double)DX * scaleFactor + 0.5);
                if ((rc = ampScaleImage(m_workImage, ip, 0, DX, adjustedWidth, DY, adjustedHeight)) != 0)
                {
                    throw new Exception("ampScaleImage -> " + rc.ToString());
                }



                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();
            }
            catch
            {
                return;
            }
            finally
            {
                Free(ref ip);
            }
        }

        /// <summary>
        /// Passes the angle straight to the native rotate call into a new image and swaps it in.
        /// GetModifiedImage calls this with 90 for lrot, 270 for rrot, or a parsed rotation value.
        /// </summary>
        public void Rotate(int angle)
        {
            IntPtr ip = IntPtr.Zero;

            try
            {
                int rc;
                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }
               
                Console.WriteLine("++++ 4 -> " + ip.ToString("X"));

                if ((rc = ampRotateImage(m_workImage, ip, angle)) != 0)
                {
                    throw new Exception("ampRoateImage -> " + rc.ToString());
                }

                if (m_workImage != IntPtr.Zero)
                {
                    Console.WriteLine("---- 8 -> " + m_workImage.ToString("X"));
                }

                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();
            }
            catch
            {
                return;
            }
            finally
            {
                if (ip != IntPtr.Zero)
                {
                    Console.WriteLine("---- 9 -> " + ip.ToString("X"));
                }
                Free(ref ip);
            }
        }

        /// <summary>
        /// Replaces the image with ampThresholdImage's output for the given resolution and type t,
        /// using the same swap-and-Refresh steps as the other conversions. Failures return
        /// silently.
        /// </summary>
        public void ThresholdImage(int resolution, double x, double y, int t)
        {
            IntPtr ip = IntPtr.Zero;
            x = 0;
            y = 0;

            try
            {
                int rc;

                if ((rc = ampCreateGrayWorkImage(out ip, 0, 0)) != 0)
                {
                    throw new Exception("ampCreateGrayWorkImage -> " + rc.ToString());
                }

                if ((rc = ampThresholdImage(m_workImage, ip, resolution, x, y, t)) != 0)
                {
                    throw new Exception("ampThresholdImage -> " + rc.ToString());
                }

                Free(ref m_workImage);
                m_workImage = ip;
                ip = IntPtr.Zero;

                Refresh();
            }
            catch
            {
                return;
            }
            finally
            {
                Free(ref ip);
            }
        }

        /// <summary>
        /// Changes the DPI on the current handle in place and reloads xDPI and yDPI through
        /// Refresh. A non-zero code is swallowed.
        /// </summary>
        public void SetImageResolution(int x, int y)
        {
            IntPtr ip = IntPtr.Zero;

            try
            {
                int rc;

                if ((rc = ampSetImageResolution(m_workImage, x, y)) != 0)
                {
                    throw new Exception("ampSetImageResolution -> " + rc.ToString());
                }

                Refresh();
            }
            catch
            {
                return;
            }
            finally
            {
                Free(ref ip);
            }
        }

        /// <summary>
        /// Writes the current image straight to a file through the native library. A non-zero code
        /// becomes an exception, which the catch rethrows unchanged.
        /// </summary>
        public void SaveImage(string filename, string opts, string ftype, int kdy)
        {
            try
            {
                int rc;

                if ((rc = ampSaveImage(m_workImage, filename, opts, ftype, kdy)) != 0)
                {
                    throw new Exception("ampSaveImage -> " + rc.ToString());
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Same as SaveImage but through ampSaveImageEx, with the same exception on a non-zero
        /// code.
        /// </summary>
        public void SaveImageEx(string filename, string opts, string ftype, int kdy)
        {
            try
            {
                int rc;

                if ((rc = ampSaveImageEx(m_workImage, filename, opts, ftype, kdy)) != 0)
                {
                    throw new Exception("ampSaveImage -> " + rc.ToString());
                }
            }
            catch
            {
                throw;
            }
        }
        //the destination is a stream here
        public void Save(Stream s, ImageFormat format)
        {
            // Copies the raw pixels into a GDI+ indexed bitmap that is Pitch wide and Height tall.
            // It then draws the DX by DY region into a new bitmap with the image's DPI and encodes
            // that bitmap to the stream. Only 1 and 8 bits per pixel are handled, and any other
            // depth throws.
            int rc;
            Image image = null;
            switch (BitsPerPixel)
            {
                case 1:
                    {
                        Bitmap bitmap = new Bitmap(Pitch, Height, PixelFormat.Format1bppIndexed);
                        ColorPalette palette = bitmap.Palette;
                        // Index 0 is white and index 1 is black, so a 0 bit renders as white.
                        palette.Entries[0] = Color.FromArgb(255, 255, 255);
                        palette.Entries[1] = Color.FromArgb(0, 0, 0);
                        bitmap.Palette = palette;
                        BitmapData bitmapData = bitmap.LockBits(new Rectangle(new Point(0, 0), bitmap.Size), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed);
                        // The native call writes straight into the locked bitmap memory at Scan0.
                        if ((rc = ampGetImageBlock(m_workImage, Pitch, Height, 0, 0, bitmapData.Scan0)) != 0)
                        {
                            throw new Exception("ampGetImageBlock -> " + rc.ToString());
                        }
                        bitmap.UnlockBits(bitmapData);
                        image = bitmap;
                    }
                    break;
                case 8:
                    {
                        Bitmap bitmap = new Bitmap(Pitch, Height, PixelFormat.Format8bppIndexed);
                        ColorPalette palette = bitmap.Palette;
                        for (int i = 0; i < 255; i++)
                        {
                            // Each index maps to the matching gray level; for example, index 128
                            // becomes RGB(128,128,128).
                            palette.Entries[i] = Color.FromArgb(i, i, i);
                        }
                        bitmap.Palette = palette;
                        BitmapData bitmapData = bitmap.LockBits(new Rectangle(new Point(0, 0), bitmap.Size), ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed);
                        if ((rc = ampGrayGetImageBlock(m_workImage, Pitch, Height, 0, 0, bitmapData.Scan0)) != 0)
                        {
                            throw new Exception("ampGrayGetImageBlock -> " + rc.ToString());
                        }
                        bitmap.UnlockBits(bitmapData);
                        image = bitmap;
                    }
                    break;
                default:
                    throw new Exception("The bits per pixel value is not supported.");
            }
            if (image != null)
            {
                // Bitmap(int, int) creates a 32-bit ARGB surface, so the encoder receives a color
                // bitmap whatever the source depth.
                Bitmap aDest = new Bitmap(DX, DY);
                // DPI is copied only when both values are positive; otherwise the bitmap keeps its
                // default resolution.
                if (xDPI > 0 && yDPI > 0)
                {
                    aDest.SetResolution(xDPI, yDPI);
                }
                System.Drawing.Graphics oGraphic = System.Drawing.Graphics.FromImage(aDest);
                oGraphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
                // The source and destination rectangles are both DX by DY, so columns beyond DX in
                // the Pitch-wide copy are dropped without any scaling.
                oGraphic.DrawImage(image, new Rectangle(0, 0, DX, DY), 0, 0, DX, DY, GraphicsUnit.Pixel);
                oGraphic.Dispose();
                aDest.Save(s, format);
            }

        }
        #endregion 

        #region Private Functions
        /// <summary>
        /// Reloads every mirrored property from the handle. It throws if the handle is zero or if
        /// either native query fails, and it discards the x and y values from the metrics call.
        /// </summary>
        private void Refresh()
        {
            int rc;

            if (m_workImage == IntPtr.Zero)
                throw new Exception("m_workImage == IntPtr.Zero");

            int dx, dy, x, y, pitch, height, bpp;
            if ((rc = ampGetGrayImageMetrics(m_workImage, out dx, out dy, out x, out y, out pitch, out height, out bpp)) != 0)
            {
                throw new Exception("ampGetImageMetrics -> " + rc.ToString());
            }

            BitsPerPixel = bpp;
            DX = dx;
            DY = dy;
            Height = height;
            Pitch = pitch;

            int xDPI, yDPI;
            if ((rc = ampGetImageResolution(m_workImage, out xDPI, out yDPI)) != 0)
            {
                throw new Exception("ampGetImageResolution -> " + rc.ToString());
            }

            this.xDPI = xDPI;
            this.yDPI = yDPI;
        }
        /// <summary>
        /// Frees and then zeroes the variable through the ref, so a second call on the same
        /// variable does nothing. The native return code is ignored.
        /// </summary>
        private static void Free(ref IntPtr img)
        {
            if (img != IntPtr.Zero)
            {
                ampFreeImage(img);
                img = IntPtr.Zero;
            }
        }
        #endregion

        #region Conforming Images
        /// <summary>
        /// Runs the byte-array WriteConformingTifImage on a pool task and waits for it. The code
        /// comes back in ImageResult, and Message is left null.
        /// </summary>
        public static ImageResult WriteConformingImageOnBackgroundThread(byte[] imageBytes, string filename, int resolution)
        {
            var task = new TaskFactory<ImageResult>().StartNew(() =>
            {
                int rc = WriteConformingTifImage(imageBytes, filename, resolution);
                return new ImageResult { ReturnCode = rc };
            });
            task.Wait();
            return task.Result;
        }

        /// <summary>
        /// Saves the image already loaded in ampLib as a TIF with options "B=1
        /// r=&lt;resolution&gt;". It turns grayImageEnable off for the save and restores the
        /// earlier value afterwards. fromImageFilename appears only in log text. It logs and
        /// returns false on an empty path, a null ampLib, a non-zero code or an exception.
        /// </summary>
        public static bool WriteConformingTifImage(string saveToImageFilename, string fromImageFilename, AmpLibNet ampLib, int resolution)
        {
            DBLogger logger = new DBLogger();
            int rc;
            bool saved = false;
            if (string.IsNullOrWhiteSpace(saveToImageFilename))
            {
                logger.LogErrorMessage("The image filename must be specified in order to save image.");
                return false;
            }
            // The object cast makes this a reference comparison, bypassing any overloaded == on
            // AmpLibNet.
            if ((object)ampLib == null)
            {
                logger.LogErrorMessage("AmpLibNet must be specified in order to load an image (cannot be null).");
                return false;
            }
            int grayImageEnable = ampLib.grayImageEnable;
            ampLib.grayImageEnable = 0;
            try
            {
                string ftype = "TIF";
                string opts = string.Format("B=1 r={0}", resolution);
                rc = ampLib.SaveImageEx(saveToImageFilename, opts, ftype, 1);
                if (rc == 0)
                {
                    saved = true;
                }
                else
                {
                    logger.LogErrorMessage(string.Format("Cannot save image {0}. AmpLib return code is {1}", fromImageFilename, rc));
                }
            }
            catch (Exception e)
            {
                logger.LogErrorMessage(e, string.Format("AmpLibNet cannot save the image from file {0} to file {1}. Error: {2}", fromImageFilename, saveToImageFilename, e.Message));
                saved = false;
            }
            // Placed after the try/catch, so the setting is restored whether or not the save
            // threw.
            ampLib.grayImageEnable = grayImageEnable;
            return saved;
        }

        /// <summary>
        /// Loads the bytes into a fresh AmpLibNet under lockAMPLIB and saves them to filename as a
        /// TIF. It returns the native save code, or 1 if anything throws; for example, resolution
        /// 200 gives the options "B=1 r=200".
        /// </summary>
        public static int WriteConformingTifImage(byte[] imageBytes, string filename, int resolution)
        {
            DBLogger logger = new DBLogger();
            int rc = 0;
            try
            {
                string opts = string.Format("B=1 r={0}", resolution);
                string ftype = "TIF";
                lock (lockAMPLIB)
                {
                    AmpLibNet ampLib = new AmpLibNet();
                    ampLib.LoadImageFromMemory(ref imageBytes, opts, ftype, 1);
                    ampLib.grayImageEnable = 0;
                    rc = ampLib.SaveImageEx(filename, opts, ftype, 1);
                    if (rc != 0)
                    {
                        logger.LogErrorMessage(string.Format("Error {0} saving conforming tif image with AMPLIB to file {1}", rc, filename));
                    }
                }
            }
            catch (Exception e)
            {
                rc = 1;
                logger.LogErrorMessage(e, string.Format("Error writing conforming tif image with amplib to file {0}", filename));
            }
            return rc;
        }

        /// <summary>
        /// Crops a region of an image file and saves it to croppedImagePhysicalPath. It then
        /// overwrites that same file with a TIF rescaled to 200 DPI. Any failure is logged and
        /// returns false.
        /// </summary>
        public static bool CropToConformingScaledImage(Rectangle selectionRect, string imagePhysicalPath, string croppedImagePhysicalPath)
        {
            bool success = true;
            DBLogger logger = new DBLogger();
            Bitmap original = null;
            try
            {
                original = Image.FromFile(imagePhysicalPath) as Bitmap;
                if (original == null)
                {
                    throw new InvalidOperationException(string.Format("Cannot convert source image {0} to a bitmap form.", imagePhysicalPath));
                }
                // A zero width or height means the full extent on that axis: a rectangle (10, 20,
                // 0, 50) on an 800-wide image becomes (0, 20, 800, 50).
                if (selectionRect.Width == 0)
                {
                    selectionRect.X = 0;
                    selectionRect.Width = original.Width;
                }
                if (selectionRect.Height == 0)
                {
                    selectionRect.Y = 0;
                    selectionRect.Height = original.Height;
                }
                // Right is X + Width, so a selection at X 700 with Width 200 on an 800-wide image
                // fails here.
                if (selectionRect.Right > original.Width || selectionRect.Width <= 0)
                {
                    throw new Exception("Crop width selection is invalid.  Width must be greater than zero, and less than or equal to the width of original image.");
                }
                if (selectionRect.Bottom > original.Height || selectionRect.Height <= 0)
                {
                    throw new Exception("Crop height selection is invalid.  Height must be greater than zero, and less than or equal to the height of original image.");
                }
                byte[] croppedBytes;
                using (Bitmap cropped = CropImage(original, selectionRect))
                {
                    // Saved with Bitmap.Save(string) and no explicit format, then read back as
                    // bytes for the native scaler.
                    cropped.Save(croppedImagePhysicalPath);
                }
                croppedBytes = File.ReadAllBytes(croppedImagePhysicalPath);
                // The source's horizontal DPI, rounded, sets the scale factor; vertical DPI is not
                // used.
                if (!ScaleToConformingImage((int)Math.Round((double)original.HorizontalResolution), croppedImagePhysicalPath, croppedBytes, selectionRect))
                {
                    success = false;
                    logger.LogErrorMessage("Problem scaling and saving cropped image to a conforming image.");
                }
                // Disposed here on the success path and in the catch on the failure path, so the
                // source file is released either way.
                original.Dispose();
                if (success)
                {
                    logger.LogTechyMessage("Successfully cropped and saved conforming image " + croppedImagePhysicalPath);
                }
            }
            catch (Exception e)
            {
                if (original != null)
                {
                    original.Dispose();
                }
                success = false;
                string message = string.Format("Unable to extract image and crop from selected region. (Image physical path {0}. Error {1}.)", imagePhysicalPath, e.Message);
                logger.LogErrorMessage(e, message);
            }
            return success;
        }

        /// <summary>
        /// Converts the rectangle to pixels at 200 DPI: for a 400 DPI source and a 600 by 300
        /// rectangle, the scaled size is 300 by 150. The load, copy, scale and paste steps run only
        /// while each returns 0, and the first non-zero code skips the rest and returns false.
        /// </summary>
        public static bool ScaleToConformingImage(int originalImageResolution, string scaledImagePhysicalPath, byte[] imageToScaleBytes, Rectangle imageRectangle)
        {
            bool success = false;
            AmpLibNet ampLib = new AmpLibNet();
            int scaledWidth = (int)(imageRectangle.Width * (200d / originalImageResolution));
            int scaledHeight = (int)(imageRectangle.Height * (200d / originalImageResolution));
            int rc = ampLib.LoadImageFromMemory(ref imageToScaleBytes, "", "", 1);
            if (rc == 0)
            {
                rc = ampLib.CopyImageToBuffer(0);
            }
            if (rc == 0)
            {
                rc = ampLib.ScaleImageToBuffer(scaledWidth, scaledHeight, 0);
            }
            if (rc == 0)
            {
                rc = ampLib.PasteImageFromBuffer(0);
            }
            if (rc == 0)
            {
                // The same path is passed as the destination and as the source name, which is used
                // only in log text.
                success = WriteConformingTifImage(scaledImagePhysicalPath, scaledImagePhysicalPath, ampLib, 200);
            }
            return success;
        }

        /// <summary>
        /// Draws the selected source pixels at 1:1 onto a new bitmap of the rectangle's size. The
        /// caller owns the result and must dispose it.
        /// </summary>
        private static Bitmap CropImage(Bitmap bitmapToCrop, Rectangle cropRectangle)
        {
            Bitmap cropped = new Bitmap(cropRectangle.Width, cropRectangle.Height);
            using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(cropped))
            {
                graphics.DrawImage(bitmapToCrop, new Rectangle(0, 0, cropped.Width, cropped.Height), cropRectangle, GraphicsUnit.Pixel);
            }
            return cropped;
        }
        #endregion
    }
}
