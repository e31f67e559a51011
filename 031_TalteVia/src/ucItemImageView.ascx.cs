/*
 * Displays the front and rear images of a check item and lets the user invert, rotate and zoom
 * them. The images are fetched either from the database by item IDs or from image files by URL.
 * View settings live in ViewState, so each button changes a setting, and all but the zoom buttons
 * then call RefreshImages, which reruns whichever DisplayImages overload DisplayingDatabaseItem
 * names. Each DisplayImages overload calls a matching WriteImage overload, which applies the
 * current modifications, writes a new PNG into the temp directory and returns its URL for the
 * image button. OnPreRender then sizes the panels and images from Zoom and Rotation. Failures are
 * logged and passed to ControlErrorHandler subscribers.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Images;
using Math = System.Math;

// WebUserControl
public partial class ucItemImageView : System.Web.UI.UserControl
{
  // events
  public event Globals.ControlErrorEventHandler ControlErrorHandler;

  // public properties
  public double MaxImageWidthPercent
  {
    get { return this.ViewState["MaxImageWidthPercent"] == null ? 0.6 : (Double)this.ViewState["MaxImageWidthPercent"]; }
    set { this.ViewState["MaxImageWidthPercent"] = value; }
  }

  public String FrontImageUrl
  {
    get { return this.ViewState["FrontImageUrl"] as string; }
    set { this.ViewState["FrontImageUrl"] = value; }
  }

  public String RearImageUrl
  {
    get { return this.ViewState["RearImageUrl"] as string; }
    set { this.ViewState["RearImageUrl"] = value; }
  }

  // protected properties
  protected bool DisplayingDatabaseItem
  {
    // Chooses which DisplayImages overload RefreshImages replays: the ID overload sets it true and
    // the URL overload sets it false. When true, SaveDisplayedImageRotation refuses to run.
    get { return this.ViewState["DisplayingDatabaseItem"] == null ? false 
      : (bool) this.ViewState["DisplayingDatabaseItem"]; }
    set { this.ViewState["DisplayingDatabaseItem"] = value; }
  }

  protected long ItemId
  {
    // -1 when unset, like the AsNeg1 values the caller passes; the URL overload resets all three
    // IDs to -1.
    get { return this.ViewState["ItemId"] == null ? -1 : (long) this.ViewState["ItemId"]; }
    set { this.ViewState["ItemId"] = value; }
  }

  protected long ReturnItemId
  {
    get { return this.ViewState["ReturnItemId"] == null ? -1 : (long) this.ViewState["ReturnItemId"]; }
    set { this.ViewState["ReturnItemId"] = value; }
  }

  protected long CreditItemId
  {
    get { return this.ViewState["CreditItemId"] == null ? -1 : (long) this.ViewState["CreditItemId"]; }
    set { this.ViewState["CreditItemId"] = value; }
  }

  /// <summary>
  /// Counts quarter turns from -3 to 3: clockwise clicks step up and wrap 4 to 0, counterclockwise
  /// clicks step down and wrap -4 to 0, so 1 and -3 give the same orientation, as do 3 and -1.
  /// </summary>
  protected int Rotation
  {
    get { return this.ViewState["Rotation"] == null ? 0 : (int) this.ViewState["Rotation"]; }
    set { this.ViewState["Rotation"] = value; }
  }

  protected bool InvertColors
  {
    get { return this.ViewState["InvertColors"] == null ? false : (bool) this.ViewState["InvertColors"]; }
    set { this.ViewState["InvertColors"] = value; }
  }

  protected float Zoom
  {
    // A multiplier on the default check size; 1 is both the default and the value DisplayImages
    // tests before taking the fit factor from WriteImage.
    get { return this.ViewState["Zoom"] == null ? 1 : (float) this.ViewState["Zoom"]; }
    set { this.ViewState["Zoom"] = value; }
  }

  protected int ZoomedImageWidth
  {
    // Odd rotations lay the image on its side, so width and height swap: with Rotation 1 and Zoom
    // 1.5 the width is the default height times 1.5, truncated to an int.
    get { return (int) ((Math.Abs(this.Rotation) == 1 || Math.Abs(this.Rotation) == 3
      ? Globals.DefaultCheckImageHeight : Globals.DefaultCheckImageWidth) * Zoom); } 
  }

  protected int ZoomedImageHeight
  {
    get { return (int) ((Math.Abs(this.Rotation) == 1 || Math.Abs(this.Rotation) == 3
      ? Globals.DefaultCheckImageWidth : Globals.DefaultCheckImageHeight) * Zoom); } 
  }

  /// <summary>
  /// Returns the panel width, which OnPreRender sets to the default check width.
  /// </summary>
  public Unit Width { get { return this.pnlFrontImage.Width; } }

  // public functions
  public void DisplayImages(long itemId, long returnItemId, long creditItemId)
  {
    // Set only when the front image fails; the rear image is then skipped and its no-image label
    // shown.
    var hasImageError = false;

    var logger = new DBLogger();

    ImageDetail imageDetail;

    try
    {
      // The logger carries the three IDs, so each error logged below names the item.
      logger.Item = new ItemIdentifier();
      logger.Item.ForwardItemID = itemId;
      logger.Item.ReturnItemID = returnItemId;
      logger.Item.CreditItemID = creditItemId;

      this.DisplayingDatabaseItem = true;

      // Only a different item resets the URLs, rotation, zoom and inversion; RefreshImages comes
      // back here with the same IDs, so the current settings survive and are applied.
      if (itemId != this.ItemId || returnItemId != this.ReturnItemId || creditItemId != this.CreditItemId)
      {
        this.ItemId = itemId;
        this.ReturnItemId = returnItemId;
        this.CreditItemId = creditItemId;
        this.FrontImageUrl = null;
        this.RearImageUrl = null;
        this.InvertColors = false;
        this.Rotation = 0;
        this.Zoom = 1;
      }

      // Each call goes back to the front panel, and both images stay hidden until their load
      // succeeds.
      this.pnlFrontImage.Visible = true;
      this.pnlRearImage.Visible = false;

      this.imgFront.Visible = this.imgRear.Visible = false;

      X9Query db = Globals.NewX9Query();
      imageDetail = db.GetImageDetail(itemId, returnItemId, creditItemId);
    }
    catch (Exception ex)
    {
      // Without image detail nothing can be drawn, so after logging and notifying subscribers the
      // method returns with both images hidden.
      logger.LogErrorMessage(ex, "Unable to retrieve item images from the server");
      Globals.FlagSystemError(ex);
      if (ControlErrorHandler != null)
        ControlErrorHandler(this, new ControlErrorEventArgs(ex, 
          "Unable to retrieve item images from the server."));
      return;
    }

    float zoomFactor;

    try
    {
      if (imageDetail.HasFrontImage)
      {
        // Value throws when the index or length is null; the catch below turns that into a front
        // image error.
        var frontOffset = imageDetail.FrontImageDataIndex.Value;
        var frontLength = imageDetail.FrontImageDataLength.Value;
        this.imgFront.ImageUrl = WriteImage(imageDetail, frontOffset, frontLength, true, out zoomFactor);
        this.FrontImageUrl = this.imgFront.ImageUrl;

        this.imgFront.Visible = true;
        this.lblNoFrontImage.Visible = false;

        // On first display Zoom is 1, so the fit factor from WriteImage replaces it; a zoom other
        // than 1 is kept on later refreshes.
        if (this.Zoom == 1)
          this.Zoom = zoomFactor;
      }
      else
      {
        this.imgFront.Visible = false;
        this.lblNoFrontImage.Visible = true;
      }
    }
    catch (Exception ex)
    {
      logger.LogErrorMessage(ex, "Unable to retrieve front image from the server");
      Globals.FlagSystemError(ex);
      hasImageError = true;
      if (ControlErrorHandler != null)
        ControlErrorHandler(this, new ControlErrorEventArgs(ex,
          "Unable to retrieve front image from the server."));
    }
    
    try
    {
      // The rear image is tried only if the front image did not fail; the zoom factor from the
      // rear image is not used.
      if (imageDetail.HasRearImage && !hasImageError)
      {
        var offset = imageDetail.RearImageDataIndex.Value;
        var length = imageDetail.RearImageDataLength.Value;
        this.imgRear.ImageUrl = WriteImage(imageDetail, offset, length, false, out zoomFactor);
        this.RearImageUrl = this.imgRear.ImageUrl;

        this.imgRear.Visible = true;
        this.lblNoRearImage.Visible = false;
      }
      else
      {
        this.imgRear.Visible = false;
        this.lblNoRearImage.Visible = true;
      }
    }
    catch (Exception ex)
    {
      logger.LogErrorMessage(ex, "Unable to retrieve rear image from the server");
      Globals.FlagSystemError(ex);
      this.imgRear.Visible = false;
      this.lblNoRearImage.Visible = true;
      if (ControlErrorHandler != null)
        ControlErrorHandler(this, new ControlErrorEventArgs(ex, 
          "Unable to retrieve rear image from the server."));
    }
  }

  /// <summary>
  /// showFrontImage matters only when the URLs change; RefreshImages passes the stored URLs, so the
  /// visible panel stays as it is.
  /// </summary>
  public void DisplayImages(string frontImageUrl, string rearImageUrl, bool showFrontImage = true)
  {
    var logger = new DBLogger();
    // The technical info records the inputs and each written URL, so a logged error shows which
    // file failed.
    logger.ForceTechyInfo = true;
    logger.TechyInfo = string.Format("frontImageUrl:{0} rearImageUrl:{1} showFrontImage:{2} zoom:{3}",
      frontImageUrl, rearImageUrl, showFrontImage, this.Zoom);

    this.DisplayingDatabaseItem = false;

    // New URLs mean a new image set: the settings reset, the IDs go to -1 and the panel is chosen
    // here, while unchanged URLs keep the current rotation, zoom and inversion.
    if (frontImageUrl != this.FrontImageUrl || rearImageUrl != this.RearImageUrl)
    {
      this.InvertColors = false;
      this.Rotation = 0;
      this.ItemId = -1;
      this.ReturnItemId = -1;
      this.CreditItemId = -1;
      this.Zoom = 1;

      if (showFrontImage)
        ShowFrontImage();
      else
        ShowRearImage();
    }

    // FrontImageUrl and RearImageUrl keep the source URLs and only the image buttons get the
    // written temp URLs, so each refresh modifies the source file again instead of an earlier
    // output.
    this.FrontImageUrl = frontImageUrl;
    this.RearImageUrl = rearImageUrl;

    float zoomFactor;

    // display front image
    try
    {
      // An empty or whitespace URL shows the no-image label without trying a load.
      if (!string.IsNullOrWhiteSpace(this.FrontImageUrl))
      {
        this.imgFront.ImageUrl = WriteImage(this.FrontImageUrl, out zoomFactor);
        logger.TechyInfo += string.Format("After WriteImage frontImageUrl2:{0}", imgFront.ImageUrl);
        this.imgFront.Visible = true;
        this.lblNoFrontImage.Visible = false;

        if (this.Zoom == 1)
          this.Zoom = zoomFactor;
      }
      else
      {
        this.imgFront.Visible = false;
        this.lblNoFrontImage.Visible = true;
      }
    }
    catch (Exception ex)
    {
      logger.LogErrorMessage(ex, "Unable to load front image.");
      this.imgFront.Visible = false;
      this.lblNoFrontImage.Visible = true;
      if (ControlErrorHandler != null)
        ControlErrorHandler(this, new ControlErrorEventArgs(ex, logger.LastMessage));
    }

    // Unlike the ID overload, a front image failure here does not stop the rear image from
    // loading.
    try
    {
      // display rear image
      if (!string.IsNullOrWhiteSpace(this.RearImageUrl))
      {
        this.imgRear.ImageUrl = WriteImage(this.RearImageUrl, out zoomFactor);
        logger.TechyInfo += string.Format("After WriteImage rearImageUrl2:{0}", imgRear.ImageUrl);
        this.imgRear.Visible = true;
        this.lblNoRearImage.Visible = false;
      }
      else
      {
        this.imgRear.Visible = false;
        this.lblNoRearImage.Visible = true;
      }
    }
    catch (Exception ex)
    {
      logger.LogErrorMessage(ex, "Unable to load rear image.");
      this.imgRear.Visible = false;
      this.lblNoRearImage.Visible = true;
      if (ControlErrorHandler != null)
        ControlErrorHandler(this, new ControlErrorEventArgs(ex, logger.LastMessage));
    }
  }
  
  /// <summary>
  /// Only one panel is visible at a time; clicking the shown image switches to the other side.
  /// </summary>
  public void ShowFrontImage()
  {
    this.pnlFrontImage.Visible = true;
    this.pnlRearImage.Visible = false;
  }

  public void ShowRearImage()
  {
    this.pnlFrontImage.Visible = false;
    this.pnlRearImage.Visible = true;
  }

  /// <summary>
  /// Works only for URL-based images: it writes the current rotation into the source file itself,
  /// so later views of that file need no rotation.
  /// </summary>
  public void SaveDisplayedImageRotation()
  {
    // do not save rotation for images from the database
    if (this.DisplayingDatabaseItem)
      throw new InvalidOperationException("Cannot save image rotation for database item images.");

    // do not save for images not rotated
    if (this.Rotation == 0)
      return;

    // save the rotation locally (unrotated)
    var saveInvertColors = this.InvertColors;
    // Inversion and zoom are cleared so the file is written with only the rotation, at zoom 1;
    // both are restored afterward.
    var saveZoom = this.Zoom;
    this.InvertColors = false;
    this.Zoom = 1;

    string okWebFilename;

    // determine the image file
    if (this.pnlFrontImage.Visible && !string.IsNullOrWhiteSpace(this.FrontImageUrl))
      okWebFilename = this.FrontImageUrl;
    else if (this.pnlRearImage.Visible && !string.IsNullOrWhiteSpace(this.RearImageUrl))
      okWebFilename = this.RearImageUrl;
    else
      return;

    // skip images not in the temp directory
    if (!VirtualPathUtility.ToAbsolute(okWebFilename).ToLower().Contains(
      VirtualPathUtility.ToAbsolute(Globals.TempDirLogical).ToLower()))
      return;

    // get the unrotated image and save it
    float zoomFactor;
    // Only files under the temp directory are replaced, compared case-insensitively on absolute
    // virtual paths. The rotated copy goes to a new temp file that is then moved over the source,
    // so the stored URL still points at the same path.
    var tempImage = WriteImage(okWebFilename, out zoomFactor);
    var tempFile = this.Server.MapPath(tempImage);
    var oldFile = this.Server.MapPath(okWebFilename);
    File.Delete(oldFile);
    File.Move(tempFile, oldFile);

    // restore unrotated view state
    this.Rotation = 0;
    // Rotation becomes 0 because the file now holds the rotated pixels; keeping it would turn the
    // image a second time.
    this.InvertColors = saveInvertColors;
    this.Zoom = saveZoom;
  }

  // event handlers
  protected override void OnLoad(EventArgs e)
  {
    base.OnLoad(e);

    // add the clientside control callback
    this.Page.ClientScript.RegisterClientScriptInclude("ItemImageView.js", 
      VirtualPathUtility.ToAbsolute("~/js/ItemImageView.js"));

    // add the clientside initializer
    const string startup = @"<script type=""text/javascript"">onDocumentLoaded(function() { itemImageView_init(); });</script>";
    // Both registrations use fixed keys, so several instances on one page add the script file and
    // the initializer only once.
    this.Page.ClientScript.RegisterStartupScript(this.GetType(), "ItemImageView_init", startup);
  }

  protected override void OnPreRender(EventArgs e)
  {
    base.OnPreRender(e);

    // scale the displayed images
    pnlFrontImage.Width = Globals.DefaultCheckImageWidth;
    pnlFrontImage.Height = Globals.DefaultCheckImageHeight;
    // The panels keep the default check size while the images take the zoomed width; the zoom
    // buttons depend on this step alone, because they do not rewrite the images.
    imgFront.Width = ZoomedImageWidth;

    pnlRearImage.Width = Globals.DefaultCheckImageWidth;
    pnlRearImage.Height = Globals.DefaultCheckImageHeight;
    imgRear.Width = ZoomedImageWidth;
  }

  protected void btnInvert_OnClick(Object sender, ImageClickEventArgs e)
  {
    this.InvertColors = !this.InvertColors;
    RefreshImages();
  }

  protected void btnRotateClockwise_OnClick(Object sender, ImageClickEventArgs e)
  {
    // Rotation is applied on the server when the file is written, so each turn rewrites the images
    // through RefreshImages.
    this.Rotation++;
    if (this.Rotation == 4)
      this.Rotation = 0;
    RefreshImages();
  }

  protected void btnRotateCounterClockwise_OnClick(Object sender, ImageClickEventArgs e)
  {
    this.Rotation--;
    if (this.Rotation == -4)
      this.Rotation = 0;
    RefreshImages();
  }

  protected void btnZoomIn_OnClick(Object sender, ImageClickEventArgs e)
  {
    // Zoom has no upper bound here and no refresh runs; only the widths set in OnPreRender change,
    // so the browser rescales the current file.
    this.Zoom += .1F;
  }

  protected void btnZoomOut_OnClick(Object sender, ImageClickEventArgs e)
  {
    // A step that would leave the zoomed image with no width or height is undone.
    var previousZoom = this.Zoom;
    this.Zoom -= .1F;
    if (ZoomedImageWidth <= 0 || ZoomedImageHeight <= 0)
      this.Zoom = previousZoom;
  }

  protected void btnResetImage_OnClick(Object sender, ImageClickEventArgs e)
  {
    // Going back to zoom 1 lets the next DisplayImages take the fit factor again.
    this.Rotation = 0;
    this.Zoom = 1;
    this.InvertColors = false;
    RefreshImages();
  }

  protected void imgFront_OnClick(Object sender, ImageClickEventArgs e)
  {
    ShowRearImage();
  }

  protected void imgRear_OnClick(Object sender, ImageClickEventArgs e)
  {
    ShowFrontImage();
  }

  // private functions
  // refresh the displayed images taking into account screen dimensions
  private void RefreshImages()
  {
    // refresh based on the database items
    if (this.DisplayingDatabaseItem)
    {
      // Both branches pass the stored identity back in, so neither overload sees a change and the
      // current view settings are applied to newly written files.
      this.DisplayImages(this.ItemId, this.ReturnItemId, this.CreditItemId);
      return;
    }

    // refresh based on the url of the images
    this.DisplayImages(this.FrontImageUrl, this.RearImageUrl);
  }

  /// <summary>
  /// Applies inversion and rotation to a local image file, sized to the zoomed box, and returns the
  /// URL of a new PNG in the temp directory; every call creates a new file.
  /// </summary>
  private string WriteImage(string imageUrl, out float zoomFactor)
  {
    zoomFactor = 1;

    // setup the image modifications parameters
    var modifications = new List<string>();

    if (this.InvertColors)
      modifications.Add("invert");
    
    if (this.Rotation != 0)
    {
      // Rotation 2 or -2 maps to 180, 1 or -3 to 270, and 3 or -1 to 90, so each orientation adds
      // at most one rotation entry.
      if (Math.Abs(this.Rotation) == 2)
        modifications.Add("rotation: 180");

      if (this.Rotation == 1 || this.Rotation == -3)
        modifications.Add("rotation: 270");

      if (this.Rotation == 3 || this.Rotation == -1)
        modifications.Add("rotation: 90");
    }

    // imageUrl is a virtual path; MapPath turns it into the physical file that the image library
    // reads.
    var filename = this.Server.MapPath(imageUrl);

    // get the localized image data
    WorkImage.ImageData imageData;
    try
    {
      // The requested size is the zoomed box, with width and height already swapped for odd
      // rotations.
      imageData = WorkImage.GetModifiedImageOnBackgroundThread(filename,
        ImageFormat.Png, modifications, ZoomedImageWidth, ZoomedImageHeight);
    }
    catch (Exception ex)
    {
      throw new Exception("Unable to get image data", ex);
    }

    // determine the zoom factor
    try
    {
      // When the returned image is taller for its width than the box, zoomFactor shrinks so its
      // height fits: a box ratio of 0.5 and an image ratio of 1 give 0.5 / 1 = 0.5. Any exception
      // leaves it at 1.
      var originalImageAspectRatio = ZoomedImageHeight / (float) ZoomedImageWidth;
      var scaledImageAspectRatio = imageData.Height / imageData.Width;
      if (scaledImageAspectRatio > originalImageAspectRatio)
        zoomFactor = ZoomedImageHeight / scaledImageAspectRatio / ZoomedImageWidth;
    }
    catch
    {
      zoomFactor = 1;
    }

    // write out the image
    var tempFilename = Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");
    try
    {
      File.WriteAllBytes(this.Server.MapPath(tempFilename), imageData.Buffer);
    }
    catch (Exception ex)
    {
      throw new Exception("Error writing image " + tempFilename, ex);
    }

    return tempFilename;
  }
  
  /// <summary>
  /// Fetches the image bytes through the service using the same modification list and box size,
  /// writes them to a temp PNG and returns its URL.
  /// </summary>
  private string WriteImage(ImageDetail imageDetail, long offset, long length,
    bool isFront, out float zoomFactor)
  {
    zoomFactor = 1;

    var service = Globals.GetService();

    // retrieve the image and write it out
    var modifications = new List<string>();

    if (this.InvertColors)
      modifications.Add("invert");
    
    if (this.Rotation != 0)
    {
      if (Math.Abs(this.Rotation) == 2)
        modifications.Add("rotation: 180");

      if (this.Rotation == 1 || this.Rotation == -3)
        modifications.Add("rotation: 270");

      if (this.Rotation == 3 || this.Rotation == -1)
        modifications.Add("rotation: 90");
    }

    float originalImageWidth = 0;
    float originalImageHeight = 0;
    var benchmark = new MelsaRia.Tools.Benchmark();
    // get the image from the x9 file
    var x9FileFieldName = imageDetail.IsPaperCapture == true
      ? (isFront ? imageDetail.FrontImageFileName : imageDetail.RearImageFileName)
      : imageDetail.FullFileName;

    // Paper capture items keep each side in its own file, while other items read from one file at
    // the given offset and length; the modifications are joined with semicolons.
    var clrImageResult = service.Get(x9FileFieldName, "png",
      offset, (int) length, string.Join(";", modifications),
      ZoomedImageWidth, ZoomedImageHeight, DateTime.Now);

    // Timing is logged only when SQL tracing is on.
    if (X9Settings.TraceSQL)
    {
      var dbLogger = new DBLogger();
      dbLogger.Benchmark = benchmark.Duration;
      dbLogger.LogTechyMessage(string.Format("Finished retrieving image {0}x{1}",
        originalImageWidth, originalImageHeight));
    }

    // determine the zoom factor
    try
    {
      var originalImageAspectRatio = ZoomedImageHeight / (float) ZoomedImageWidth;
      var scaledImageAspectRatio = originalImageHeight / originalImageWidth;
      if (scaledImageAspectRatio > originalImageAspectRatio)
        zoomFactor = ZoomedImageHeight / scaledImageAspectRatio / ZoomedImageWidth;
    }
    catch
    {
      zoomFactor = 1;
    }

    // write out the image
    var tempFilename = Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");
    // Unlike the URL overload, a write failure here is not wrapped; the calling DisplayImages
    // catch handles it.
    File.WriteAllBytes(this.Server.MapPath(tempFilename), clrImageResult.ImageBytes);
    return tempFilename;
  }
}
