using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Diagnostics;    // Debug.Print
using System.Text.RegularExpressions;    // Regex
using System.Drawing;
using GaltaVia;


public partial class ucItemImageView : UserControl
{
    public delegate void ImageClickHandler();
    public event Globals.ControlErrorEventHandler ControlErrorHandler;

    #region Properties

    public double MaxImageWidthPercent
    {
        get
        {
            if (ViewState["MaxImageWidthPercent"] == null)
                return 0.6;
            else
                return (double)ViewState["MaxImageWidthPercent"];
        }
        set { ViewState["MaxImageWidthPercent"] = value; }
    }

    protected bool DisplayingDatabaseItem
    {
        get
        {
            if (this.ViewState["DisplayingDatabaseItem"] == null)
                return false;
            else
                return (bool)ViewState["DisplayingDatabaseItem"];
        }
        set { ViewState["DisplayingDatabaseItem"] = value; }
    }

    protected long ItemId
    {
        get
        {
            if (this.ViewState["ItemId"] == null)
                return -1;
            else
                return (long)ViewState["ItemId"];
        }
        set { ViewState["ItemId"] = value; }
    }
    protected long ReturnItemId
    {
        get
        {
            if (this.ViewState["ReturnItemId"] == null)
                return -1;
            else
                return (long)ViewState["ReturnItemId"];
        }
        set { ViewState["ReturnItemId"] = value; }
    }
    protected long CreditItemId
    {
        get
        {
            if (this.ViewState["CreditItemId"] == null)
                return -1;
            else
                return (long)ViewState["CreditItemId"];
        }
        set { ViewState["CreditItemId"] = value; }
    }

    public string FrontImageUrl
    {
        get { return ViewState["FrontImageUrl"] as string; }
        set { ViewState["FrontImageUrl"] = value; }
    }

    public string RearImageUrl
    {
        get { return ViewState["RearImageUrl"] as string; }
        set { ViewState["RearImageUrl"] = value; }
    }

    protected int Rotation
    {
        get
        {
            if (this.ViewState["Rotation"] == null)
                return 0;
            else
                return (int)ViewState["Rotation"];
        }
        set { ViewState["Rotation"] = value; }
    }

    protected bool InvertColors
    {
        get
        {
            if (this.ViewState["InvertColors"] == null)
                return false;
            else
                return (bool)ViewState["InvertColors"];
        }
        set { ViewState["InvertColors"] = value; }
    }

    protected float Zoom
    {
        get
        {
            if (this.ViewState["Zoom"] == null)
                return 1.0f;
            else
                return (float)ViewState["Zoom"];
        }
        set { ViewState["Zoom"] = value; }
    }

    protected int ZoomedImageWidth
    {
        get
        {
            // Rotation takes values from -3 to 3. An odd value means a quarter turn, so the
            // default width and height swap places and the bounding box follows the rotated image.
            var width = (Math.Abs(Rotation) == 1 || Math.Abs(Rotation) == 3) ? Globals.DefaultCheckImageHeight : Globals.DefaultCheckImageWidth;
            return (int)(width * Zoom);
        }
    }

    protected int ZoomedImageHeight
    {
        get
        {
            var height = (Math.Abs(Rotation) == 1 || Math.Abs(Rotation) == 3) ? Globals.DefaultCheckImageWidth : Globals.DefaultCheckImageHeight;
            return (int)(height * Zoom);
        }
    }

    public Unit Width
    {
        get
        { return pnlFrontImage.Width; }

    }

    #endregion

    #region Display methods

    // display the images of a database item
    public void DisplayImages(long itemId, long returnItemId, long creditItemId)
    {
        var log = new MelsaRia.X9SQL.DBLogger();

        // Query database
        MelsaRia.X9SQL.Query.ImageDetail imageDetail;
        try
        {
            log.Item = new MelsaRia.X9SQL.ItemIdentifier { ForwardItemID = itemId, ReturnItemID = returnItemId, CreditItemID = creditItemId };

            DisplayingDatabaseItem = true;

            // Reset the display settings when a different item is shown
            if (itemId != ItemId || returnItemId != ReturnItemId || creditItemId != CreditItemId)
            {
                ItemId = itemId;
                ReturnItemId = returnItemId;
                CreditItemId = creditItemId;
                FrontImageUrl = null;
                RearImageUrl = null;
                InvertColors = false;
                Rotation = 0;
                Zoom = 1f;
            }

            // Write the initial empty containers
            pnlFrontImage.Visible = true;
            pnlRearImage.Visible = false;
            imgFront.Visible = false;
            imgRear.Visible = false;

            var x9Query = Globals.NewX9Query();
            imageDetail = x9Query.GetImageDetail(itemId, returnItemId, creditItemId);
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, "Unable to retrieve item images from the server");
            Globals.FlagSystemError(ex);

            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, new ControlErrorEventArgs(ex, "Unable to retrieve item images from the server."));
            }

            return;
        }

        float zoom;
        bool frontImageFailed = false;

        // FRONT
        try
        {
            if (imageDetail.HasFrontImage)
            {
                var frontOffset = imageDetail.FrontImageDataIndex.Value;
                var frontLength = imageDetail.FrontImageDataLength.Value;
                imgFront.ImageUrl = WriteImage(imageDetail, frontOffset, frontLength, true, out zoom);
                FrontImageUrl = imgFront.ImageUrl;
                imgFront.Visible = true;
                lblNoFrontImage.Visible = false;

                // The fitted zoom is only taken while Zoom still has its default of 1. A user zoom
                // therefore survives refreshes, but a user zoom that lands exactly on 1 gets
                // replaced by the fit again.
                if (Zoom == 1f)
                    Zoom = zoom;
            }
            else
            {
                imgFront.Visible = false;
                lblNoFrontImage.Visible = true;
            }
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, "Unable to retrieve front image from the server");
            Globals.FlagSystemError(ex);

            frontImageFailed = true;

            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, new ControlErrorEventArgs(ex, "Unable to retrieve front image from the server."));
            }
        }

        // REAR
        try
        {
            // The rear image is not attempted once the front has failed. It shows the "no image"
            // label instead, and only one error is raised for the whole item.
            if (imageDetail.HasRearImage && !frontImageFailed)
            {
                var rearOffset = imageDetail.RearImageDataIndex.Value;
                var rearLength = imageDetail.RearImageDataLength.Value;
                imgRear.ImageUrl = WriteImage(imageDetail, rearOffset, rearLength, false, out zoom);
                RearImageUrl = imgRear.ImageUrl;
                imgRear.Visible = true;
                lblNoRearImage.Visible = false;
            }
            else
            {
                imgRear.Visible = false;
                lblNoRearImage.Visible = true;
            }
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, "Unable to retrieve rear image from the server");
            Globals.FlagSystemError(ex);

            imgRear.Visible = false;
            lblNoRearImage.Visible = true;

            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, new ControlErrorEventArgs(ex, "Unable to retrieve rear image from the server."));
            }
        }
    }

    // display the images of image files
    public void DisplayImages(string frontImageUrl, string rearImageUrl, bool showFrontImage = true)
    {
        var log = new MelsaRia.X9SQL.DBLogger();

        log.ForceTechyInfo = true;
        log.TechyInfo = string.Format("frontImageUrl:{0} rearImageUrl:{1} showFrontImage:{2} zoom:{3}", frontImageUrl, rearImageUrl, showFrontImage, Zoom);

        DisplayingDatabaseItem = false;

        // Reset the display settings when different images are shown
        if (frontImageUrl != FrontImageUrl || rearImageUrl != RearImageUrl)
        {
            InvertColors = false;
            Rotation = 0;
            ItemId = -1;
            ReturnItemId = -1;
            CreditItemId = -1;
            Zoom = 1f;

            // if the user simply hit refresh, don't flip back and
            // forth between the images.
            if (showFrontImage)
                ShowFrontImage();
            else
                ShowRearImage();
        }

        // These are stored after the comparison above, so that it compares against the previous
        // URLs.
        FrontImageUrl = frontImageUrl;
        RearImageUrl = rearImageUrl;

        float zoom;

        // Front Image
        try
        {
            if (!string.IsNullOrWhiteSpace(FrontImageUrl))
            {
                imgFront.ImageUrl = WriteImage(FrontImageUrl, out zoom);
                log.TechyInfo += string.Format("After WriteImage frontImageUrl2:{0}", imgFront.ImageUrl);

                imgFront.Visible = true;
                lblNoFrontImage.Visible = false;

                if (Zoom == 1f)
                    Zoom = zoom;
            }
            else
            {
                imgFront.Visible = false;
                lblNoFrontImage.Visible = true;
            }
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, "Unable to load front image.");
            imgFront.Visible = false;
            lblNoFrontImage.Visible = true;

            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, new ControlErrorEventArgs(ex, log.LastMessage));
            }
        }

        // Rear Image
        try
        {
            if (!string.IsNullOrWhiteSpace(RearImageUrl))
            {
                imgRear.ImageUrl = WriteImage(RearImageUrl, out zoom);
                log.TechyInfo += string.Format("After WriteImage rearImageUrl2:{0}", imgRear.ImageUrl);

                imgRear.Visible = true;
                lblNoRearImage.Visible = false;
            }
            else
            {
                imgRear.Visible = false;
                lblNoRearImage.Visible = true;
            }
        }
        catch (Exception ex)
        {
            log.LogErrorMessage(ex, "Unable to load rear image.");
            imgRear.Visible = false;
            lblNoRearImage.Visible = true;

            if (ControlErrorHandler != null)
            {
                ControlErrorHandler(this, new ControlErrorEventArgs(ex, log.LastMessage));
            }
        }
    }

    public void ShowFrontImage()
    {
        pnlFrontImage.Visible = true;
        pnlRearImage.Visible = false;
    }

    public void ShowRearImage()
    {
        pnlFrontImage.Visible = false;
        pnlRearImage.Visible = true;
    }

    #endregion

    #region Save display-time modifications

    public void SaveDisplayedImageRotation()
    {
        // Database images have no file to rewrite, so this throws rather than returning silently.
        if (DisplayingDatabaseItem)
            throw new InvalidOperationException("Cannot save image rotation for database item images.");

        if (Rotation == 0)
            return;

        // Save rotation, but without other settings
        var saveInvert = InvertColors;
        var saveZoom = Zoom;
        InvertColors = false;
        Zoom = 1f;

        string displayedImageUrl;
        if (pnlFrontImage.Visible && !string.IsNullOrWhiteSpace(FrontImageUrl))
        {
            displayedImageUrl = FrontImageUrl;
        }
        else if (pnlRearImage.Visible && !string.IsNullOrWhiteSpace(RearImageUrl))
        {
            displayedImageUrl = RearImageUrl;
        }
        else
        {
            return;
        }

        // Only temp files can be saved.
        if (!VirtualPathUtility.ToAbsolute(displayedImageUrl).ToLower().Contains(VirtualPathUtility.ToAbsolute(Globals.TempDirLogical).ToLower()))
            return;

        // Save full-size image to temp file
        float zoom;
        // This runs after InvertColors is cleared and Zoom is set to 1, so the rewritten file
        // carries the rotation only, at the unzoomed box size.
        var newImageUrl = WriteImage(displayedImageUrl, out zoom);

        // Replace original file
        var newImagePath = Server.MapPath(newImageUrl);
        var origImagePath = Server.MapPath(displayedImageUrl);
        // The original file is deleted before the move so that File.Move does not fail on an
        // existing target. The same name and URL then hold the rotated image.
        System.IO.File.Delete(origImagePath);
        System.IO.File.Move(newImagePath, origImagePath);

        // Reset image settings
        Rotation = 0;
        InvertColors = saveInvert;
        Zoom = saveZoom;
    }

    #endregion

    #region Event handlers
    
    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);
        
        // The include and the startup script are registered on every load, so each UpdatePanel
        // postback re-runs the initialisation.
        Page.ClientScript.RegisterClientScriptInclude("ItemImageView.js", VirtualPathUtility.ToAbsolute("~/js/ItemImageView.js"));

        // Must use this workaround for UpdatePanels (RegisterStartupScript only runs when page is first loaded, which isn't each time UpdatePanel refreshes)
        var startup = 
            "<script type=\"text/javascript\">" +
            "onDocumentLoaded(function() { itemImageView_init(); });" +
            "</script>";
        Page.ClientScript.RegisterStartupScript(GetType(), "ItemImageView_init", startup);
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // Adjust size to fit a horizontally zoomed image
        pnlFrontImage.Width = Globals.DefaultCheckImageWidth;
        pnlFrontImage.Height = Globals.DefaultCheckImageHeight;
        imgFront.Width = ZoomedImageWidth;

        pnlRearImage.Width = Globals.DefaultCheckImageWidth;
        pnlRearImage.Height = Globals.DefaultCheckImageHeight;
        imgRear.Width = ZoomedImageWidth;
    }

    protected void btnInvert_OnClick(object sender, ImageClickEventArgs e)
    {
        this.InvertColors = !InvertColors;
        RefreshImages();
    }

    protected void btnRotateClockwise_OnClick(object sender, ImageClickEventArgs e)
    {
        // Rotation counts quarter turns and wraps at 4 back to 0. The counter-clockwise button
        // goes the other way down to -3, so equal turns can be stored with either sign.
        this.Rotation = Rotation + 1;
        if (this.Rotation == 4)
            this.Rotation = 0;

        RefreshImages();
    }

    protected void btnRotateCounterClockwise_OnClick(object sender, ImageClickEventArgs e)
    {
        this.Rotation = Rotation - 1;
        if (this.Rotation == -4)
            this.Rotation = 0;

        RefreshImages();
    }

    protected void btnZoomIn_OnClick(object sender, ImageClickEventArgs e)
    {
        // The zoom changes without a refresh. It only reaches the image through ZoomedImageWidth
        // in OnPreRender, and zooming out stops before it would fall to zero or below.
        this.Zoom = this.Zoom + 0.1f;
    }

    protected void btnZoomOut_OnClick(object sender, ImageClickEventArgs e)
    {
        if (this.Zoom - 0.1f > 0f)
            this.Zoom = this.Zoom - 0.1f;
    }

    protected void btnResetImage_OnClick(object sender, ImageClickEventArgs e)
    {
        Rotation = 0;
        Zoom = 1f;
        InvertColors = false;

        RefreshImages();
    }

    /// <summary>
    /// Clicking an image flips to the other side.
    /// </summary>
    protected void imgFront_OnClick(object sender, ImageClickEventArgs e)
    {
        ShowRearImage();
    }

    protected void imgRear_OnClick(object sender, ImageClickEventArgs e)
    {
        ShowFrontImage();
    }

    #endregion

    #region Write Image

    // reload the images after a user event
    private void RefreshImages()
    {
        if (DisplayingDatabaseItem)
        {
            // A refresh goes through the full display path again. It writes a new temp file for
            // each side shown, built with the current settings.
            DisplayImages(ItemId, ReturnItemId, CreditItemId);
        }
        else
        {
            DisplayImages(FrontImageUrl, RearImageUrl);
        }
    }

    // apply the display modifications to an image file and write the
    // result to a temp file.  The zoom factor is set to fit the image
    // into the bounding box.
    private string WriteImage(string imageUrl, out float zoomFactor)
    {
        zoomFactor = 1.0f;

        var modifications = new System.Collections.Generic.List<string>();

        if (InvertColors)
            modifications.Add("invert");

        if (Rotation != 0)
        {
            // A negative Rotation is counter-clockwise, so 1 and -3 both map to 270, and 3 and -1
            // both map to 90.
            if (Math.Abs(Rotation) == 2)
                modifications.Add("rotation: 180");
            if (Rotation == 1 || Rotation == -3)
                modifications.Add("rotation: 270");
            if (Rotation == 3 || Rotation == -1)
                modifications.Add("rotation: 90");
        }

        // Resize while modifying
        var originalPath = Server.MapPath(imageUrl);
        MelsaRia.X9SQL.Images.WorkImage.ImageData data;
        try
        {
            // The image is resized to the current zoomed box while the modifications are applied,
            // so the pixels already match the display size.
            data = MelsaRia.X9SQL.Images.WorkImage.GetModifiedImageOnBackgroundThread(originalPath, System.Drawing.Imaging.ImageFormat.Png, modifications, ZoomedImageWidth, ZoomedImageHeight);
        }
        catch(Exception ex)
        {
            throw new Exception("Unable to get image data", ex);
        }

        // figure the FIT of this image and determine the zoom factor
        // from this original image.   If the image is:
        //
        // 350 x 150 and the bounding box is 700 x 300:
        //
        // scale factor = 2 and there's no further zooming.
        //
        // if the input image is 175 x 150 and the bounding box is 700 x 300:
        //
        // we want to scale the image to 600(w) x 300(h) to match the bounding box.
        // which means we want to scale after resize at less than the current
        // 200% (which implies a 400x300 image)
        float boundsAR, imageAR;
        try
        {
            // W is longer. we want that to be scaled up to ZoomedImageWidth
            boundsAR = (float)ZoomedImageHeight / (float)ZoomedImageWidth;
            // Both sides are read as numbers from the library's image data, so an integer Height
            // and Width would divide with truncation (for example 150 / 350 gives 0) and the fit
            // check would not trigger. A zero width throws here and falls back to a zoom of 1.
            imageAR = data.Height / data.Width;

            // only scale this requested image downwards.
            if (imageAR > boundsAR)
                zoomFactor = (ZoomedImageHeight / imageAR) / ZoomedImageWidth;
        }
        catch
        {
            zoomFactor = 1.0f;
        }

        // Write to temp file (writing image streams through ashx may result in HttpExceptions by AJAX)
        var tempImageUrl = System.IO.Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");

        try
        {
            System.IO.File.WriteAllBytes(Server.MapPath(tempImageUrl), data.Buffer);
        }
        catch (Exception ex)
        {
            throw new Exception("Error writing image " + tempImageUrl, ex);
        }

        return tempImageUrl;
    }

    // convert an X9 byte buffer to an image with any edits that are
    // needed.   return the URL that will be saved in the image control
    // to use to redisplay as appropriate.  Store the image to the
    // temp directory.   Use GUIDs for the name.  Always a PNG.
    private string WriteImage(MelsaRia.X9SQL.Query.ImageDetail imageDetail, long offset, long length, bool isFront, out float zoomFactor)
    {
        zoomFactor = 1.0f;

        var imageService = Globals.GetService();
        var modifications = new System.Collections.Generic.List<string>();

        if (InvertColors)
            modifications.Add("invert");

        if (Rotation != 0)
        {
            if (Math.Abs(Rotation) == 2)
                modifications.Add("rotation: 180");
            if (Rotation == 1 || Rotation == -3)
                modifications.Add("rotation: 270");
            if (Rotation == 3 || Rotation == -1)
                modifications.Add("rotation: 90");
        }

        // Resize while in X9Image
        float width = 0;
        float height = 0;

        var bm = new MelsaRia.Internal.Benchmark();
        string filename;
        // Paper captures keep a separate file for each side. Other items read both sides from one
        // file at the given offset and length.
        if (imageDetail.IsPaperCapture == true && imageDetail.IsPaperCapture != null)
        {
            filename = isFront ? imageDetail.FrontImageFileName : imageDetail.RearImageFileName;
           
        }
        else
        {
            filename = imageDetail.FullFileName;
        }
        // The business date falls back to the current time when it is missing.
        byte[] buffer = imageService.Get(out width, out height, filename, "png", offset, (int)length, String.Join(";", modifications), ZoomedImageWidth, ZoomedImageHeight, imageDetail.BusinessDate ?? DateTime.Now);

        if (MelsaRia.X9SQL.X9Settings.TraceSQL)
        {
            new MelsaRia.X9SQL.DBLogger { Benchmark = bm.Duration }
                .LogTechyMessage(string.Format("Finished retrieving image {0}x{1}", width, height));
        }

        // figure the FIT of this image and determine the zoom factor
        // from this original image.   If the image is:
        //
        // 350 x 150 and the bounding box is 700 x 300:
        //
        // scale factor = 2 and there's no further zooming.
        //
        // if the input image is 175 x 150 and the bounding box is 700 x 300:
        //
        // we want to scale the image to 600(w) x 300(h) to match the bounding box.
        // which means we want to scale after resize at less than the current
        // 200% (which implies a 400x300 image)
        try
        {
            // W is longer. we want that to be scaled up to ZoomedImageWidth
            var boundsAR = (float)ZoomedImageHeight / (float)ZoomedImageWidth;
            // With float operands a zero width gives Infinity or NaN rather than an exception. The
            // catch below therefore does not cover the case where the service returned no size.
            var imageAR = height / width;

            // only scale this requested image downwards.
            if (imageAR > boundsAR)
                zoomFactor = (ZoomedImageHeight / imageAR) / ZoomedImageWidth;
        }
        catch
        {
            zoomFactor = 1.0f;
        }

        // Write to temp file (writing image streams through ashx may result in HttpExceptions by AJAX)
        var tempImageUrl = System.IO.Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");
        System.IO.File.WriteAllBytes(Server.MapPath(tempImageUrl), buffer);

        return tempImageUrl;
    }

    #endregion
}
