/*
 * Saves a drawn page as a TIFF and updates the status file kept in the work folder. The bitmap is
 * written to a temporary JPEG, loaded into an AmpLib work image and saved as a TIFF named from
 * BundleCount, FrontCount, ECE and side. The status counters persist in IrdStatusFile between
 * calls.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using MelsaRia.Internal;
using AmpLibNetClasses;

namespace MelsaRia.IRDPrint.x9Out
{
    public class x9TIF: x9Image
    {
        public x9TIF(string folder, string workFolder): base(folder, workFolder)
        {
        }

        public override int EndIRD()
        {
            // With no Graphics there is nothing drawn, so this returns 0 without reading or saving
            // the status file.
            if (Graphics == null)
                return 0;

            x9Trace.WriteLine("x9TIF::EndIRD - " + DirtyPage.ToString());

            var statusFile = new IrdStatusFile(WorkFolder);
            var status = statusFile.Get();

            if (DirtyPage)
            {
                var jpgPath = Path.Combine(Folder, "temp.jpg");

                // ampLoadImage reads from a file path, so the bitmap goes through this temporary
                // JPEG, which is deleted afterward even if the AmpLib calls fail.
                Bitmap.Save(jpgPath, ImageFormat.Jpeg);

                IntPtr workImage = IntPtr.Zero;
                int tifSize = 0;
                int tifHandle = 0;

                var ret = AmpLibAPI.ampCreateWorkImage(ref workImage, ref tifSize, ref tifHandle);

                x9Trace.WriteLine("ampCreateWorkImage: " + ret);

                const int DecompLzw = 1;

                if (ret == 0)
                {
                    string tmp = "";
                    string key = "";
                    int nParam1 = DecompLzw;
                    int nParam2 = 0;

                    ret = AmpLibAPI.ampLoadImage(ref workImage, ref jpgPath, ref tmp, ref key, ref nParam1);

                    x9Trace.WriteLine("ampLoadImage: " + ret);

                    if (ret == 0)
                    {
                        // Only front sides advance FrontCount, so with BundleCount 2 and
                        // FrontCount 4 the front saves as 2_5_ECE_F.tif and a back that follows it
                        // as 2_5_ECE_B.tif.
                        if (Side == 0)
                            status.FrontCount++;

                        var tifPath = Path.Combine(Folder, $"{status.BundleCount}_{status.FrontCount}_{ECE}_{(Side == 0 ? "F" : "B")}.tif");

                        tmp = "R=300";
                        ret = AmpLibAPI.ampSaveImage(ref workImage, ref tifPath, ref tmp, ref key, ref nParam2);

                        // On return code 107 the GDI+ TIFF encoder writes the file instead.
                        if (ret == 107)
                            Bitmap.Save(tifPath, ImageFormat.Tiff);

                        if (!string.IsNullOrEmpty(RNLPath))
                        {
                            axFile.CopyFileAndRename(RNLPath, tifPath.Replace("_F", "_L"), 1000);
                            axFile.DeleteFile(RNLPath, true);
                            RNLPath = null;
                        }

                        x9Trace.WriteLine("ampSaveImage: " + ret);
                    }

                    // The work image is freed whenever ampCreateWorkImage succeeded, whatever the
                    // load or save returned.
                    AmpLibAPI.ampFreeImage(ref workImage);
                }

                if (System.IO.File.Exists(jpgPath))
                    System.IO.File.Delete(jpgPath);
                
                Graphics?.Dispose();
                // Clearing Graphics makes a later EndIRD call return at the first check.
                Graphics = null;

                Bitmap.Dispose();
                Bitmap = null;

                // Count rises once per dirty page, even when the AmpLib calls failed.
                status.Count++;
                statusFile.Save(status);
            }

            return 0;
        }
    }
}
