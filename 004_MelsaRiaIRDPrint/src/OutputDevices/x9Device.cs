/*
 * Base for the PDF, TIF and direct-printer output devices, with helpers they share. Installed
 * builds a fresh list of those three device objects on every call, and the factory methods pick
 * one from it by Description. PrintIntermediateTIFs first renders a job as one-up TIF files
 * through the TIF device into a unique folder. It then leaves the job's layout and the sorted
 * front image files in instance fields, which IsFront and the side and index fields track. It also
 * draws the void front and back images into the shared work folder. CleanUp removes the
 * intermediate folder and purges old files when the job allows it. Errors pass through
 * HandleException, which logs them, records LastMessage and by default rethrows.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.x9Out;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Security.Principal;

namespace MelsaRia.IRDPrint.OutputDevices
{
    public abstract class x9Device
    {
        public const string OCRAFontName = "OCR A Extended";
        public const string MICRFontName = "MICR";
        public string LastMessage { get; internal set; }
        /// <summary>
        /// Both void paths are built from the static x9Folder work folder on each read, so they
        /// follow whatever WorkDirectory was set last on any x9BASE.
        /// </summary>
        internal string VoidFrontPath { get { return Path.Combine(MelsaRia.IRDPrint.x9Out.x9Folder.WorkDirectory, "voidird1.tif"); } }
        internal string VoidRearPath { get { return Path.Combine(x9Folder.WorkDirectory, "voidird2.tif"); } }
        /// <summary>
        /// Front image files from the last intermediate pass, sorted by bundle then item; null
        /// until PrintIntermediateTIFs succeeds.
        /// </summary>
        internal string[] m_images = null;
        internal int m_nUp = 1;
        /// <summary>
        /// Stays -1 until PrintIntermediateTIFs sets it to 0.
        /// </summary>
        internal int m_imageIndex = -1;
        internal bool m_reverseFrontAndBack = false;
        internal bool m_isPageSide1 = true;
        internal bool m_isPageSeparator = false;
        internal bool m_genSeparatorPages = false;
        internal string m_OutputToFileDestination = null;
        internal bool m_isRNL = false;
        internal bool m_isQualifiedReturn = false;
        internal PaperType m_PaperType = PaperType.NonQualified_3up_11inch;
        /// <summary>
        /// Static, so one lock object is shared by every device instance.
        /// </summary>
        internal static object s_deviceSyncLock = new Object();

        public static List<x9Device> Installed
        {
            get
            {
                // A new list with new instances on each call, so no two callers share a device
                // object.
                List<x9Device> l = new List<x9Device>();
                Trace.WriteLine("OutputDevices");
                // Mono gives no SID for the user (User throws NotImplementedException): its name stands in.
                string sid = Environment.OSVersion.Platform == PlatformID.Unix ? WindowsIdentity.GetCurrent().Name : WindowsIdentity.GetCurrent().User.ToString();
                Trace.WriteLine("  sid -> " + sid);

                l.Add(new x9PDF_File());
                l.Add(new x9TIF_File());

                l.Add(new x9Direct_Printer());

                return l;
            }
        }
        public abstract string Description { get; }
        public abstract string PrinterName { get; set; }
        public abstract string Extension { get; }
        public abstract List<x9Form> Forms { get; }
        public abstract x9Result Print(x9IRD ird);
        public abstract bool IsPrintToFolder { get; }

        public static x9Device PdfFile()
        {
            return Getx9Device(x9PDF_File.DeviceName);
        }
        public static x9Device TifFile()
        {
            return Getx9Device(x9TIF_File.DeviceName);
        }

        public static x9Device DirectPrinter(string printerName)
        {
            x9Device d = Getx9Device(x9Direct_Printer.DeviceName);
            d.PrinterName = printerName;
            return d;
        }

        /// <summary>
        /// Linear search by exact Description match; returns the first hit, or null when none
        /// matches.
        /// </summary>
        public static x9Device Getx9Device(string name)
        {
            List<x9Device> l = Installed;

            x9Device d = null;
            foreach (x9Device d1 in l)
            {
                if (d1.Description == name)
                {
                    d = d1;
                    break;
                }
            }
            return d;
        }

        protected x9Result HandleException(Exception ex, string msg, bool rethrow = true)
        {
            // A failure whose text mentions "mapped section open" is replaced by a plainer
            // exception before anything else uses it.
            Exception exN = ex;
            if (ex.Message.Contains("mapped section open"))
            {
                // Probably printer
                exN = new Exception("File is open by another process.");
            }
            // The message gets msg as a prefix unless the deep message already contains it. When
            // the inner exception's message already appears in msg, msg alone is used. Example:
            // msg "Error printing TIFs" with deep message "disk full" gives "Error printing TIFs
            // disk full".
            string eMsg = ExceptionEx.DeepMessage(exN);
            if (!eMsg.Contains(msg))
            {
                eMsg = msg + " " + eMsg;
            }
            if (ex.InnerException != null && msg.Contains(ex.InnerException.Message))
            {
                eMsg = msg;
            }


            x9Result r = new x9Result(x9Result.Code.ERRORPRINTING, eMsg); ;

            if (ex.InnerException != null)
            {
                x9Log.LogErrorMessage(ex, msg);
            }
            else
            {
                x9Log.LogErrorMessage(ex, msg);
            }
            // LastMessage holds the deep message without the msg prefix.
            LastMessage = ExceptionEx.DeepMessage(exN);
            // With rethrow true, the default, the result is never returned: the caller gets a new
            // exception wrapping the possibly replaced one.
            if (rethrow)
            {
                throw new Exception("Error Printing", exN);
            }
            return r;
        }

        /// <summary>
        /// Returns the x position where MICR column col starts, in the units of width (850 by
        /// default). Columns are counted leftwards from the right margin at 8 per hundred units.
        /// Example: col 43 gives 850 - (537.5 + 31.25) = 281.25.
        /// </summary>
        public static float XMicrPosInchesX100(int col, float width = 850, float rightMargin = 31.25f)
        {
            return width - (100 * col / 8f + rightMargin);
        }
        internal static void MoveFiles(string fromPath, string toPath, string extension = ".log")
        {
            // Copies rather than moves, so the source files stay. Nothing happens when both paths
            // are equal or toPath is null or empty. fromPath must exist, or GetFiles throws.
            if (fromPath == toPath)
            {
                return;
            }

            if (string.IsNullOrEmpty(toPath))
            {
                return;
            }

            string[] sourceFiles = Directory.GetFiles(fromPath);
            foreach (String sourceFile in sourceFiles)
            {
                // The extension test is an exact, case-sensitive comparison that includes the dot;
                // existing target files are overwritten.
                if (Path.GetExtension(sourceFile).Equals(extension))
                {
                    string fileToMove = Path.GetFileName(sourceFile);

                    System.IO.File.Copy(sourceFile, Path.Combine(toPath, fileToMove), true);
                }
            }
        }
        /// <summary>
        /// Deletes files created more than five days ago in purgefolder itself, leaving subfolders
        /// alone. The temp check compares the exact string from Path.GetTempPath, and refusals are
        /// logged. Any error is logged, not thrown, so files deleted before the failure stay
        /// deleted.
        /// </summary>
        internal void Purge(string purgefolder)
        {
            if (string.IsNullOrWhiteSpace(purgefolder))
            {
                x9Log.LogErrorMessage("The folder to delete old files from must be specified.");
                return;
            }
            // Don't let them delete system temp
            if (purgefolder == Path.GetTempPath())
            {
                x9Log.LogErrorMessage(string.Format("Cannot purge files from the temp folder {0}", purgefolder));
                return;
            }

            try
            {
                DirectoryInfo di = new DirectoryInfo(purgefolder);
                FileInfo[] files = di.GetFiles();
                foreach (FileInfo fi in files)
                {
                    DateTime dtCreated = fi.CreationTime;
                    // Example: run at noon, a file created at 11:59 five days earlier is deleted,
                    // while one created at 12:01 is kept.
                    DateTime oldTime = DateTime.Now - new TimeSpan(5, 0, 0, 0);
                    if (dtCreated < oldTime)
                    {
                        fi.Delete();
                    }
                }
            }
            catch (Exception ex)
            {
                x9Log.LogErrorMessage(ex, "Error purging old files in " + purgefolder);
            }
        }

        protected bool IsFront
        {
            get
            {
                // True when exactly one of side-1 and reverse holds. Side 1 is the front unless
                // front and back are reversed, and side 2 is then the front.
                return (m_isPageSide1 && !m_reverseFrontAndBack) || (!m_isPageSide1 && m_reverseFrontAndBack);
            }
        }

        protected x9Result PrintIntermediateTIFs(x9IRD ird)
        {
            x9Result result = new x9Result(0);
            try
            {
                ird.Validate();

                // Set before CreateVoidIrds, because the void image height depends on it: 429 for
                // qualified returns, 366 otherwise.
                m_isQualifiedReturn = ird.IsQualifiedReturn;
                CreateVoidIrds();

                // C r e a t e    TIF  (i n t e r m e d i a t e)
                // Of the requested kind: the TIF pass draws a CRD or images-only page by the type.
                x9IRD tempIRD = ird is x9CRD ? new x9CRD(ird.File) : ird is x9Images ? new x9Images(ird.File) : new x9IRD(ird.File);
                // A separate TIF device instance, so this pass leaves the fields of the device
                // running it alone.
                x9Device tif = new x9TIF_File();

                // A new GUID-named folder per call keeps the TIF output of repeated jobs apart.
                tempIRD.OutputToFileDestination = Path.Combine(ird.WorkDirectory, "IRDs_" + System.Guid.NewGuid().ToString());

                tempIRD.CreatorRoutingNumber = ird.CreatorRoutingNumber;
                tempIRD.CreationDate = ird.CreationDate;
                tempIRD.Void = ird.Void;
                tempIRD.DPI = ird.DPI;
                tempIRD.CashLetterRange = ird.CashLetterRange;
                tempIRD.BundleRange = ird.BundleRange;
                tempIRD.ItemRange = ird.ItemRange;
                // The TIF pass always runs unreversed and one-up; the job's own reversal and nUp
                // are kept in the fields set after the pass.
                tempIRD.ReverseFrontAndBack = false;
                tempIRD.GenerateSeparatorPages = ird.GenerateSeparatorPages;
                tempIRD.IsRNL = ird.IsRNL;
                tempIRD.nUp = 1;
                tempIRD.IsQualifiedReturn = ird.IsQualifiedReturn;
                // Setting PaperType also forces nUp to 1 and sets the TIF page height through the
                // setter, overriding the explicit nUp above.
                tempIRD.PaperType = ird.IsQualifiedReturn ? PaperType.Qualified_TIF : PaperType.NonQualified_TIF;
                // CleanUp acts only when AutoCleanUp is set, so it removes nothing for this
                // intermediate job, including its TIF folder.
                tempIRD.AutoCleanUp = false;
                // WorkDirectory must come before LogDirectory, because its setter overwrites
                // LogDirectory with the work folder.
                tempIRD.WorkDirectory = ird.WorkDirectory;
                tempIRD.LogDirectory = ird.LogDirectory;

                result = tif.Print(tempIRD);
                // Any positive error code aborts through the catch below.
                if (result.ErrorCode > 0)
                {
                    throw new Exception(string.Format("Error {0}. {1} with file {2}", result.ErrorCode, result.Message, tempIRD.File));
                }

                // The other fields are copied only after the TIF pass succeeds, so a failure leaves
                // their earlier state untouched.
                m_reverseFrontAndBack = ird.ReverseFrontAndBack;
                m_isRNL = ird.IsRNL;
                m_PaperType = ird.PaperType;
                m_isQualifiedReturn = ird.IsQualifiedReturn;
                m_nUp = ird.nUp;
                m_OutputToFileDestination = tempIRD.OutputToFileDestination;
                m_genSeparatorPages = ird.GenerateSeparatorPages;
                // An existing folder with no front files gives an empty m_images rather than an
                // error. Every *_F name must start with two integers separated by underscores, or
                // the sort's int.Parse throws FormatException.
                if (!Directory.Exists(tempIRD.OutputToFileDestination))
                {
                    throw new Exception("No TIF IRDs were created in " + tempIRD.OutputToFileDestination);
                }

                // Only front files, named *_F, are listed. The back image is presumably reached
                // from each front name. The pages follow the file's item order, the numbers
                // {bundle}_{item}_ that start each name (a folder is listed in no set order).
                m_images = Directory.GetFiles(tempIRD.OutputToFileDestination, "*_F.*")
                    .OrderBy(f => int.Parse(Path.GetFileName(f).Split('_')[0]))
                    .ThenBy(f => int.Parse(Path.GetFileName(f).Split('_')[1])).ToArray();

                // Paging restarts at side 1 of the first image.
                m_isPageSide1 = true;
                m_imageIndex = 0;

                // Copies the .log files of the work folder to the caller's log folder; skipped
                // when both are the same or no log folder is set.
                MoveFiles(tempIRD.WorkDirectory, ird.LogDirectory);
            }
            catch (Exception ex)
            {
                // rethrow defaults to true, so a failure leaves as an exception wrapping the
                // cause, and this assignment never completes.
                result = HandleException(ex, "Error printing TIFs");

            }
            return result;
        }
        private void CleanupTIFs()
        {
            if (m_OutputToFileDestination != null)
            {
                // Deletes the whole intermediate folder recursively. A folder that is already gone
                // makes Delete throw, and CleanUp catches that.
                System.IO.Directory.Delete(m_OutputToFileDestination, true);
            }
        }
        internal void CleanUp(x9IRD ird)
        {
            try
            {
                // When AutoCleanUp is false nothing is removed, including the intermediate TIF
                // folder.
                if (ird.AutoCleanUp)
                {
                    CleanupTIFs();
                    Purge(ird.WorkDirectory);
                    Purge(ird.LogDirectory);
                }
            }
            catch (Exception ex)
            {
                // With rethrow false, cleanup failures are logged and recorded in LastMessage but
                // never stop processing.
                HandleException(ex, "Error with deleting old files.  Processing will continue normally", rethrow: false);
            }
        }

        /// <summary>
        /// Front first, then back. A failure on the front throws out of HandleException, so the
        /// back is not drawn.
        /// </summary>
        internal void CreateVoidIrds()
        {
            CreateVoidIrd(true);
            CreateVoidIrd(false);
        }
        internal void CreateVoidIrd(bool isFront)
        {
            Image voidImg = null;
            WorkImage tempWorkImage = null;

            try
            {
                int width = 850;
                // Pixel canvas 850 wide, 429 high for qualified returns and 366 otherwise, so
                // m_isQualifiedReturn must be set before this runs.
                int height = m_isQualifiedReturn ? 429 : 366;

                using (Bitmap bmp = new Bitmap(width, height))
                {
                    using (Graphics g = Graphics.FromImage(bmp))
                    {
                        g.FillRectangle(Brushes.White, 0, 0, width, height);

                        if (isFront)
                        {
                            // void.tif is read from x9Folder.CurrentDirectory, and its absence
                            // throws; a null Image further down is only logged.
                            string voidTif = Path.Combine(x9Folder.CurrentDirectory, "void.tif");
                            if (!File.Exists(voidTif))
                            {
                                throw new Exception(string.Format("{0} does not exist.", voidTif));
                            }
                            tempWorkImage = new WorkImage(voidTif, 0);

                            // Scales the template so its width comes to 5.75 inches at its own
                            // DPI; a zero DPI or width leaves it unscaled. Example: DX 1200 at
                            // xDPI 200 is 6 inches, so the scale is 5.75 / 6, about 0.958.
                            tempWorkImage.DPI = tempWorkImage.xDPI;
                            if ((tempWorkImage != null) && (tempWorkImage.xDPI != 0) && (tempWorkImage.DX != 0))
                            {
                                float xInches = tempWorkImage.DX / tempWorkImage.xDPI;
                                float scale = 5.75F / xInches;
                                tempWorkImage.Scale(scale, scale);
                            }
                            voidImg = tempWorkImage.Image;
                            if (voidImg != null)
                            {
                                Font MICRFont = new Font(x9Device.MICRFontName, 12);
                                PointF micrPoint = new PointF(250f, 25f);
                                // The template is drawn at (250, 25), then a fixed MICR string
                                // goes in a 200 by 20 box at column 43's position, x 281.25, and y
                                // 316.
                                x9Direct_Printer.DrawAtSize(g, voidImg, micrPoint);


                                float posX = x9Device.XMicrPosInchesX100(43);   // Where to start positioning micr characters
                                PointF myPointF = new PointF(posX, 316);
                                string myString = "A979797979A";
                                Brush micrBrush = new SolidBrush(Color.Black);
                                RectangleF strF = new RectangleF(myPointF, new SizeF(200f, 20f));

                                g.DrawString(myString, MICRFont, micrBrush, strF);
                            }
                            else
                            {
                                x9Log.LogInformationMessage("void.tif not found");
                            }
                            g.Save();
                            // Written into the shared work folder, replacing any earlier void
                            // front image there.
                            bmp.Save(VoidFrontPath, ImageFormat.Tiff);
                        }
                        else
                        {
                            // Create the void back image
                            Font OCRAFont = new Font(x9Device.OCRAFontName, 10);
                            string voidText = "  VOID VOID  VOID\n\rVOID  VOID VOID";
                            StringFormat sFormat = new StringFormat();
                            SolidBrush voidBrush = new SolidBrush(Color.FromArgb(255, 0, 0, 255));
                            // Vertical direction runs the two lines of VOID down the narrow 30 by
                            // 275 box at (237, 58).
                            sFormat.FormatFlags = StringFormatFlags.DirectionVertical;
                            PointF voidBackPoint = new PointF(237f, 58f);
                            Brush voidBrush1 = new SolidBrush(Color.Black);
                            RectangleF voidRect = new RectangleF(voidBackPoint, new SizeF(30F, 275F));

                            g.DrawString(voidText, OCRAFont, voidBrush1, voidRect, sFormat);
                            g.Save();
                            bmp.Save(VoidRearPath, ImageFormat.Tiff);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.HandleException(ex, "Unable to create void image");
            }
            finally
            {
                // Disposed whether drawing succeeded or threw; both start null, so a failure
                // before loading skips them.
                if (voidImg != null)
                {
                    voidImg.Dispose();
                    voidImg = null;
                }
                if (tempWorkImage != null)
                {
                    tempWorkImage.Dispose();
                    tempWorkImage = null;
                }

            }

        }
    }
}
