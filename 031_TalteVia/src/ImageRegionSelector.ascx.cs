/*
 * Lets a user pick a rectangle on an image and writes that region to a new TIFF under ~/TempDir.
 * DisplayImage runs first, storing the image's absolute virtual path and pixel size in ViewState
 * so they survive postbacks. On postback ExtractSelectionImage reads the selection as JSON from
 * hdnSelectedRegion, rejects selections under 50 pixels on a side, and runs the static crop on a
 * task while the request thread waits. The static crop decompresses the source, clamps and checks
 * the rectangle, clones the region and passes the bytes to WorkImage.WriteConformingImage,
 * reporting failure through ImageRegionResult instead of throwing.
 */
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Images;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.WebControls;
using GaltaVia;

public partial class ucImageRegionSelector : System.Web.UI.UserControl
{
    /// <summary>
    /// Image path in app-relative format with VirtualPathUtility
    /// </summary>
    protected string ImageWwwPath
    {
        get 
        {
            // Reads null until DisplayImage has stored a path.
            if (ViewState["ImageWwwPath"] == null)
                return null;
            return (string)ViewState["ImageWwwPath"]; 
        }
        set
        {
            ViewState["ImageWwwPath"] = value;
        }
    }
    protected int ImageWidth
    {
        get
        {
            // Reads 0 until DisplayImage stores the loaded image's width; ImageHeight below works
            // the same way.
            if (ViewState["ImageWidth"] == null)
                return 0;
            return (int)ViewState["ImageWidth"];
        }
        set
        {
            ViewState["ImageWidth"] = value;
        }
    }
    protected int ImageHeight
    {
        get
        {
            if (ViewState["ImageHeight"] == null)
                return 0;
            return (int)ViewState["ImageHeight"];
        }
        set
        {
            ViewState["ImageHeight"] = value;
        }
    }

    /// <summary>
    /// Takes an app-relative path such as ~/Scans/a.tif; it is mapped to disk to read the size,
    /// then stored as an absolute virtual path, e.g. /App/Scans/a.tif when the application runs
    /// under /App.
    /// </summary>
    public void DisplayImage(string imageWwwPath)
    {
        try
        {
            // The image is opened only to read its dimensions and is disposed at once, so the file
            // is not held for the rest of the request.
            using (var img = System.Drawing.Image.FromFile(Server.MapPath(imageWwwPath)))
            {
                // Because these assignments sit after FromFile, a load that throws leaves the
                // previous ViewState values unchanged.
                ImageWwwPath = VirtualPathUtility.ToAbsolute(imageWwwPath);
                ImageWidth = img.Size.Width;
                ImageHeight = img.Size.Height;
            } 
            
        }
        catch (Exception ex)
        {
            // GDI+ reports empty or unreadable image files as out of memory, so that message text
            // selects the more specific wording; both branches keep the original as the inner
            // exception.
            if (ex.Message.ToLower().Contains("out of memory"))
                throw new Exception("Out of memory error loading file into .net image. Error may indicate that the file is empty or has an invalid image format " + imageWwwPath, ex);
            else
                throw new Exception("Error loading file into .net image " + imageWwwPath, ex);
        }
    }

    /// <summary>
    /// Returns the virtual path of the new cropped TIFF, or throws with the crop's error message;
    /// relies on ImageWwwPath set by an earlier DisplayImage.
    /// </summary>
    public string ExtractSelectionImage()
    {
        Rectangle selectionRect;

        string jsonSelRect = this.hdnSelectedRegion.Value;
        // An empty hidden field means no selection; the zero rectangle later makes the static crop
        // take the whole image.
        if (string.IsNullOrEmpty(jsonSelRect))
        {
            // no selection
            selectionRect = new Rectangle(0, 0, 0, 0);
        }
        else
        {
            // The JSON must use Rectangle's property names, e.g.
            // {"X":10,"Y":20,"Width":300,"Height":120}.
            selectionRect = new JavaScriptSerializer().Deserialize<Rectangle>(jsonSelRect);
        }

        // Only a selection with nonzero width is size-checked: 300 wide by 40 high throws, while 0
        // wide skips the check and later becomes the full width.
        if (selectionRect.Width!=0)
        {
            if (selectionRect.Height < 50 || selectionRect.Width < 50)
            {
                throw new Exception("Please select a larger rectangle around the check");
            }
        }
     
        string ImagePhysicalPath = Server.MapPath(ImageWwwPath);
        // A fresh GUID file name keeps concurrent requests from writing to the same temp file.
        var CroppedImageWwwPath = VirtualPathUtility.ToAbsolute(string.Format("~/TempDir/{0}{1}", Guid.NewGuid(), ".tif"));
        var CroppedImagePhysicalPath = Server.MapPath(CroppedImageWwwPath);
        // A failed crop is logged and raised as an exception instead of returning the path.
        var result = ExtractSelectionImageOnBackgroundThread(selectionRect, ImagePhysicalPath, CroppedImagePhysicalPath);
        if (!result.Saved)
            throw new Exception(result.Message);
        return CroppedImageWwwPath;
    }
   
    /// <summary>
    /// Carries the crop outcome so the static methods can report failure without throwing; Message
    /// stays empty on success.
    /// </summary>
    public class ImageRegionResult
    {
        public bool Saved { get; set; }
        public string Message { get; set; }
    }

    /// <summary>
    /// Starts the Task method on a background thread and waits blocking until the result is returned
    /// </summary>
    /// <param name="selectionRect"></param>
    /// <param name="imagePhysicalPath"></param>
    /// <param name="croppedImagePhysicalPath"></param>
    /// <returns></returns>
    public static ImageRegionResult ExtractSelectionImageOnBackgroundThread(Rectangle selectionRect, string imagePhysicalPath, string croppedImagePhysicalPath)
    {
        // The lambda captures only the rectangle and already-mapped physical paths, so the task
        // touches no request objects such as Server or ViewState.
        Task<ImageRegionResult> task = new Task<ImageRegionResult>(() =>
        {
            ImageRegionResult result = ExtractSelectionImage(selectionRect, imagePhysicalPath, croppedImagePhysicalPath);
            return result;
        });
        task.Start();
        // Wait blocks the request thread until the crop ends; since the crop's try turns its
        // errors into the result, Result normally returns a value rather than rethrowing.
        task.Wait();
        return task.Result;
    }

    /// <summary>
    /// Extracts the seleciton rectangle synchronously, does not return until complete.
    /// </summary>
    /// <param name="selectionRect"></param>
    /// <param name="imagePhysicalPath"></param>
    /// <param name="croppedImagePhysicalPath"></param>
    /// <returns></returns>
    public static ImageRegionResult ExtractSelectionImage(Rectangle selectionRect, string imagePhysicalPath, string croppedImagePhysicalPath)
    {
        // Starts as not saved, so any exception caught below still reports failure.
        ImageRegionResult result = new ImageRegionResult();
        result.Saved = false;
        result.Message = "";
    
        DBLogger l = new DBLogger();
        try
        {
            var stop = new MelsaRia.Tools.Benchmark();
         
            // load both images into memory
           int w;
            int h;
            // First load the decompressed image data into a memory stream. Cropping a bitmap directly from a tiff has much much worse performance and sometimes causes the image to be completely empty.
            byte[] decompressedtiff = null;
            // The source file is open only during this first step and is disposed before the crop
            // begins.
            using (var fullImage = System.Drawing.Image.FromFile(imagePhysicalPath))
            using (var msFull = new MemoryStream())
            {
                fullImage.Save(msFull, ImageFormat.Tiff);
                decompressedtiff = msFull.ToArray();
            }
            using (var msFull = new MemoryStream(decompressedtiff))
            using (var fullImage = new System.Drawing.Bitmap(msFull))
            {
                // make sure image region is within bounds
                if (selectionRect.Width == 0 || selectionRect.Width > fullImage.Width)
                {
                    selectionRect.X = 0;
                    selectionRect.Width = fullImage.Width;
                }
                // Same rule for height: 0 or too tall becomes Y 0 with the full image height.
                if (selectionRect.Height == 0 || selectionRect.Height > fullImage.Height)
                {
                    selectionRect.Y = 0;
                    selectionRect.Height = fullImage.Height;
                }
                // Anything still outside the image throws, e.g. X 2000 with Width 600 on a
                // 2400-wide image gives Right 2600; the catch turns this into a failed result.
                if (selectionRect.X < 0 || selectionRect.Y < 0 || selectionRect.Right > fullImage.Width || selectionRect.Bottom > fullImage.Height)
                {
                    throw new InvalidOperationException("Invalid image selection.");
                }

                // crop the image
                byte[] cropped = null;
                // Clone keeps the source pixel format, and the copy is written as TIFF bytes to
                // memory, not straight to disk.
                using (var image = fullImage.Clone(selectionRect, fullImage.PixelFormat))
                {
                    w = image.Width;
                    h = image.Height;
                    using (var msCropped = new MemoryStream())
                    {
                        image.Save(msCropped, ImageFormat.Tiff);
                        cropped = msCropped.ToArray();
                    }
                }

                // save the image to phsyical file name. 
                WorkImage.WriteConformingImage(cropped, croppedImagePhysicalPath, 200, Globals.PaperCaptureCheckWidth);

                // The elapsed time is put on the logger before the success message is written.
                l.Benchmark = stop.Duration;
                l.LogTechyMessage("Successfully created cropped image " + croppedImagePhysicalPath);
                // Saved becomes true only after the write and the log call have returned without
                // throwing.
                result.Saved = true;

            }
        }
        catch (Exception ex)
        {
            // The exception's message becomes result.Message, which the instance method rethrows;
            // the full exception goes to the log.
            result.Saved = false;
            result.Message = ex.Message;
            l.LogErrorMessage(ex, "Unable to select region");
        }

        return result;
    }

    /// <summary>
    /// Crops straight from the loaded file without the in-memory TIFF step, writes the clone to
    /// croppedImagePhysicalPath, then calls the path-based WriteConformingImage on that file. Zero
    /// or oversized widths and heights are not adjusted here; the rectangle is only bounds-checked.
    /// </summary>
    public static ImageRegionResult ExtractSelectionImage2Saves(Rectangle selectionRect, string imagePhysicalPath, string croppedImagePhysicalPath)
    {
        ImageRegionResult result = new ImageRegionResult();
        result.Saved = false;
        result.Message = "";

        DBLogger l = new DBLogger();
        try
        {
            int w;
            int h;
            using (var fullImage = (Bitmap)System.Drawing.Image.FromFile(imagePhysicalPath))
            {
                if (selectionRect.X < 0 || selectionRect.Y < 0 || selectionRect.Right > fullImage.Width || selectionRect.Bottom > fullImage.Height)
                {
                    throw new InvalidOperationException("Invalid image selection.");
                }

                using (var image = fullImage.Clone(selectionRect, fullImage.PixelFormat))
                {
                    image.Save(croppedImagePhysicalPath);
                    w = image.Width;
                    h = image.Height;
                }
                 // run the image to 200 dpi and make it the right comformatility with check and front images because the size of the selected area varies
                WorkImage.WriteConformingImage(croppedImagePhysicalPath, 200, Globals.PaperCaptureCheckWidth);

            }
            
        }
        catch (Exception ex)
        {
            result.Saved = false;
            result.Message = ex.Message;
            l.LogErrorMessage(ex, "Unable to select region");
        }

        return result;
    }

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);
        // The script is registered on every load so it stays on the page after postbacks; the key
        // stops it from being added twice.
        this.Page.ClientScript.RegisterClientScriptInclude("ImageRegionSelector.js", VirtualPathUtility.ToAbsolute("~/js/ImageRegionSelector.js"));
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);
        // Clearing the field before render means a postback carries only a selection made since
        // the last page view, not the previous rectangle resent.
        this.hdnSelectedRegion.Value = string.Empty;
    }


  
}
