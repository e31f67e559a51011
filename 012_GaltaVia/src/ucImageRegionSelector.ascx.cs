/*
 * Shows an image and turns a region the user selected in the browser into a new cropped TIFF file.
 * DisplayImage opens the file once to record its app-absolute path and pixel size in ViewState.
 * The client script fills hdnSelectedRegion with the selection as JSON. On a later postback,
 * ExtractSelectionImage reads that selection, checks its size and has WorkImage crop the stored
 * image into a fresh file under ~/TempDir. The crop runs on a task that the request waits for, and
 * failures come back as an ImageRegionResult, which the instance method turns into an exception.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Threading.Tasks;
using MelsaRia.Internal;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Images;
using System.Web.Profile;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

public partial class ucImageRegionSelector : System.Web.UI.UserControl
{
    //
    // Image region extraction

    protected string ImageWwwPath
    {
        get
        {
            return ViewState["ImageWwwPath"] == null ? null : (string)ViewState["ImageWwwPath"];
        }
        set
        {
            ViewState["ImageWwwPath"] = value;
        }
    }

    /// <summary>
    /// The original (bitmap) image's width.
    /// </summary>
    protected int ImageWidth
    {
        get
        {
            return ViewState["ImageWidth"] == null ? 0 : (int)ViewState["ImageWidth"];
        }
        set
        {
            ViewState["ImageWidth"] = value;
        }
    }
    /// <summary>
    /// The original (bitmap) image's height.
    /// </summary>
    protected int ImageHeight
    {
        get
        {
            return ViewState["ImageHeight"] == null ? 0 : (int)ViewState["ImageHeight"];
        }
        set
        {
            ViewState["ImageHeight"] = value;
        }
    }

    public void DisplayImage(string imageWwwPath)
    {
        try
        {
            // The image is opened only to read its size, and it is disposed at once, which
            // releases the file.
            using (System.Drawing.Image sourceImage = System.Drawing.Image.FromFile(Server.MapPath(imageWwwPath)))
            {
                ImageWwwPath = VirtualPathUtility.ToAbsolute(imageWwwPath);

                ImageWidth = sourceImage.Size.Width;
                ImageHeight = sourceImage.Size.Height;
            }
        }
        catch (Exception ex)
        {
            // GDI+ reports unreadable or empty image files as out-of-memory errors, so that text
            // is mapped to a clearer message. In both branches the original exception stays as the
            // inner exception.
            if (ex.Message.ToLower().Contains("out of memory"))
            {
                throw new Exception("Out of memory error loading file into .net image. Error may indicate that the file is empty or has an invalid image format " + imageWwwPath, ex);
            }
            else
            {
                throw new Exception("Error loading file into .net image " + imageWwwPath, ex);
            }
        }
    }

    public string ExtractSelectionImage()
    {
        // Get thie selected region
        Rectangle selRectSource;

        string selectedRegionValue = this.hdnSelectedRegion.Value;
        if (string.IsNullOrEmpty(selectedRegionValue))
        {
            // With no selection the rectangle is all zeros, which skips the size check below and
            // is passed on to the crop as it is.
            selRectSource = new Rectangle(0, 0, 0, 0);
        }
        else
        {
            selRectSource = new JavaScriptSerializer().Deserialize<Rectangle>(selectedRegionValue);
        }

        if (selRectSource.Width != 0)
        {
            // A selection with a nonzero width must be at least 50 pixels each way, e.g. 40 by 200
            // throws. A width of 0 skips the check whatever the height.
            if (selRectSource.Height < 50 || selRectSource.Width < 50)
            {
                throw new Exception("Please select a larger rectangle around the check");
            }
        }

        string imagePhysicalPath = Server.MapPath(ImageWwwPath);

        // A new GUID for each call gives each crop its own file name, so separate requests never
        // write to the same output.
        string croppedImageWwwPath = VirtualPathUtility.ToAbsolute(string.Format("~/TempDir/{0}{1}", Guid.NewGuid(), ".tif"));
        string croppedImagePhysicalPath = Server.MapPath(croppedImageWwwPath);
        
        // Extract the selected region from the source image.
        ImageRegionResult extractResult = ExtractSelectionImageOnBackgroundThread(selRectSource, imagePhysicalPath, croppedImagePhysicalPath);
        // Both physical paths are resolved above on the request thread, so the static methods need
        // only plain file paths and no page or request.
        if (!extractResult.Saved)
        {
            throw new Exception(extractResult.Message);
        }

        return croppedImageWwwPath;
    }

    /// <summary>
    /// Runs the extraction on a background task and waits for its result.
    /// </summary>
    /// <param name="selectionRect">Selection region in pixels.</param>
    /// <param name="imagePhysicalPath">Source image file.</param>
    /// <param name="croppedImagePhysicalPath">Output file for the cropped image.</param>
    public static ImageRegionResult ExtractSelectionImageOnBackgroundThread(Rectangle selectionRect
        , string imagePhysicalPath
        , string croppedImagePhysicalPath)
    {
        Task<ImageRegionResult> task = new TaskFactory<ImageRegionResult>().StartNew(() =>
        {
            return ExtractSelectionImage(selectionRect
                , imagePhysicalPath
                , croppedImagePhysicalPath);
        });

        // Wait blocks the request thread until the crop finishes. The static ExtractSelectionImage
        // catches its own exceptions, so normally a result arrives rather than an
        // AggregateException.
        task.Wait();
        return task.Result;
    }


    public static ImageRegionResult ExtractSelectionImage(Rectangle selectionRect
        , string imagePhysicalPath
        , string croppedImagePhysicalPath)
    {
        DBLogger logger = new DBLogger();

        ImageRegionResult result = new ImageRegionResult();
        result.Saved = false;
        result.Message = "";

        try
        {
            Benchmark clock = new Benchmark();
            bool bCropped = WorkImage.CropToConformingScaledImage(selectionRect
                , imagePhysicalPath
                , croppedImagePhysicalPath);
            // The crop's duration is set on the logger before either message is written, so the
            // log entry carries the timing.
            logger.Benchmark = clock.Duration;

            // A false return means no conforming image was saved. The message names the source
            // image and is both logged and returned to the caller.
            if (!bCropped)
            {
                result.Message = string.Format("Cannot crop and save conforming image from {0}.", imagePhysicalPath);
                result.Saved = false; 
                logger.LogErrorMessage(result.Message);
            }
            else
            {
                result.Saved = true;
                logger.LogTechyMessage("Successfully cropped and saved conforming image " + croppedImagePhysicalPath);
            }
        }
        catch (Exception ex)
        {
            // Exceptions become a failed result that carries the source path and the error text,
            // so callers get a message instead of a throw.
            result.Saved = false;
            string message = string.Format("Unable to extract image and crop from selected region. (Image physical path {0}. Error {1}.)",
                imagePhysicalPath,
                ex.Message);

            result.Message = message;
            logger.LogErrorMessage(ex, message);
        }

        return result;
    }


    public class ImageRegionResult
    {
        public bool Saved {get;set;}
        public string Message {get;set;}
    }

    private void ClearSelectionArea()
    {
        this.hdnSelectedRegion.Value = string.Empty;
    }

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        // Register ImageRegionSelector.js
        Page.ClientScript.RegisterClientScriptInclude("ImageRegionSelector.js", VirtualPathUtility.ToAbsolute("~/js/ImageRegionSelector.js"));

        // The hidden field is cleared only on the first load, so a selection made on the page
        // survives the postback that extracts it.
        if (!IsPostBack)
        {
            ClearSelectionArea();
        }
    }
}
