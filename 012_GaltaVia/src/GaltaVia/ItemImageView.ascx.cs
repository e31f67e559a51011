namespace GaltaVia
{
    using System;
    using System.Collections.Generic;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using MelsaRia.X9SQL;
    using MelsaRia.X9SQL.Images;
    using MelsaRia.X9SQL.Query;
    using X9ImageClearingRef;
    using System.Diagnostics;
    using System.Drawing.Imaging;
    using System.IO;
using MelsaRia.Internal;

    /// <summary>
    /// Represents a single item from a details table.
    /// </summary>
    public partial class ucDocItem : System.Web.UI.UserControl
    {
        #region Events

        /// <summary>
        /// Occurs when an error is trapped by the control.
        /// </summary>
        public event Globals.ControlErrorEventHandler ControlErrorHandler;

        #endregion

        public double MaxImageWidthPercent
        {
            get
            {
                if (ViewState["MaxImageWidthPercent"] == null)
                {
                    return 0.6; // 60%
                }
                return (double)ViewState["MaxImageWidthPercent"];
            }
            set { ViewState["MaxImageWidthPercent"] = value; }
        }
        protected bool DisplayingDatabaseItem
        {
            get
            {
                if (ViewState["DisplayingDatabaseItem"] == null)
                {
                    return false;
                }
                return (bool)ViewState["DisplayingDatabaseItem"];
            }
            set
            {
                ViewState["DisplayingDatabaseItem"] = value;
            }
        }
        protected long ItemId
        {
            get
            {
                if (ViewState["ItemId"] == null)
                {
                    return -1;
                }
                return (long)ViewState["ItemId"];
            }
            set
            {
                ViewState["ItemId"] = value;
            }
        }
        protected long ReturnItemId
        {
            get
            {
                if (ViewState["ReturnItemId"] == null)
                {
                    return -1;
                }
                return (long)ViewState["ReturnItemId"];
            }
            set
            {
                ViewState["ReturnItemId"] = value;
            }
        }
        protected long CreditItemId
        {
            get
            {
                if (ViewState["CreditItemId"] == null)
                {
                    return -1;
                }
                return (long)ViewState["CreditItemId"];
            }
            set
            {
                ViewState["CreditItemId"] = value;
            }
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
                if (ViewState["Rotation"] == null)
                {
                    return 0;
                }
                return (int)ViewState["Rotation"];
            }
            set
            {
                ViewState["Rotation"] = value;
            }
        }
        protected bool InvertColors
        {
            get
            {
                if (ViewState["InvertColors"] == null)
                {
                    return false;
                }
                return (bool)ViewState["InvertColors"];
            }
            set
            {
                ViewState["InvertColors"] = value;
            }
        }
        protected float Zoom
        {
            get
            {
                if (ViewState["Zoom"] == null)
                {
                    return 1F;
                }
                return (float)ViewState["Zoom"];
            }
            set
            {
                ViewState["Zoom"] = value;
            }
        }

        /// <summary>
        /// Default document (ie check,itemddoc) image width in pixels
        /// </summary>
        private int DefaultDocImageWidth
        {
            get { return 1000; }
        }

        /// <summary>
        /// Default document (ie check,itemddoc) image height in pixels
        /// </summary>
        private int DefaultDocImageHeight
        {
            get { return 1300; }
        }

        protected int ZoomedImageWidth
        {
            get
            {
                // A quarter turn either way (Rotation 1, 3, -1 or -3) swaps the box, so the width
                // comes from the default height. At Zoom 1.5 and Rotation 1 this is 1300 * 1.5 =
                // 1950.
                int defaultLenth = (Math.Abs(this.Rotation) == 1) || (Math.Abs(this.Rotation) == 3)
                    ? this.DefaultDocImageHeight
                    : this.DefaultDocImageWidth;
                // The cast truncates toward zero, so 1000 * 1.15 gives 1150 and any fraction of a
                // pixel is dropped.
                return (int)(defaultLenth * this.Zoom);
            }
        }

        protected int ZoomedImageHeight
        {
            get
            {
                // Mirror of ZoomedImageWidth: a quarter turn makes the height come from the
                // default width, so at Zoom 1 and Rotation -1 this is 1000.
                int defaultLenth = (Math.Abs(this.Rotation) == 1) || (Math.Abs(this.Rotation) == 3)
                    ? this.DefaultDocImageWidth
                    : this.DefaultDocImageHeight;

                return (int)(defaultLenth * this.Zoom);
            }
        }

        /// <summary>
        /// Used to set the width of the containing page.
        /// </summary>
        public Unit Width
        {
            get { return pnlFrontImage.Width; }
        }

        /// <summary>
        /// Displays the front and the rear images.
        /// </summary>
        /// <param name="itemId">The unique identifier of the item to display images for.</param>
        /// <param name="returnItemId"></param>
        /// <param name="creditItemId"></param>
        public void DisplayImages(long itemId, long returnItemId, long creditItemId)
        {
            DBLogger dbLogger = new DBLogger();
            ImageDetail imageDetail;
            try
            {
                // Initialize the DBLogger with the item identifer
                dbLogger.Item = new ItemIdentifier
                    {
                        ForwardItemID = itemId,
                        ReturnItemID = returnItemId,
                        CreditItemID = creditItemId
                    };

                // Set before the fetch so RefreshImages takes the database overload again even if
                // loading fails below.
                DisplayingDatabaseItem = true;
                // Store the Id of the item we are showing - these values will be
                // used in Page_PreRender to display the images using the proper content
                if (itemId != this.ItemId || returnItemId != ReturnItemId || creditItemId != CreditItemId)
                {
                    // if this is a new image, then throw away cached image values
                    this.ItemId = itemId;
                    // Rotation, Zoom and InvertColors reset only when one of the three ids
                    // changes, so a refresh of the same item keeps the user's edits.
                    this.ReturnItemId = returnItemId;
                    this.CreditItemId = creditItemId;
                    this.FrontImageUrl = null;
                    this.RearImageUrl = null;
                    this.InvertColors = false;
                    this.Rotation = 0;
                    this.Zoom = 1.0f;
                }

                this.pnlFrontImage.Visible = true;
                // The front side is shown by default on every call, including a refresh after
                // rotate or invert.
                this.pnlRearImage.Visible = false; // default show front image

                this.imgFront.Visible = false;
                this.imgRear.Visible = false;

                X9Query query = Globals.NewX9Query();
                imageDetail = query.GetImageDetail(itemId, returnItemId, creditItemId);
            }
            catch (Exception ex)
            {
                dbLogger.LogErrorMessage(ex, "Unable to retrieve item images from the server");

                // Flag module level error (if not already flagged)
                Globals.FlagSystemError(ex);

                // Signal error to the caller
                if (this.ControlErrorHandler != null)
                {
                    this.ControlErrorHandler(
                        this,
                        new ControlErrorEventArgs(ex, "Unable to retrieve item images from the server."));
                }

                // With no image detail neither side can load, so both image controls stay hidden
                // as set above.
                return;
            }

            // Default display should be zoomed to show the entire image.
            // Default and minimum is 100% - no zoom needed, if aspect="contain"
            float zoomFactor;

            // Cache this error state, because if the front image retreival fails, 
            // we will automatically bug out of trying to get the rear image.
            bool errorGettingFrontImage = false;

            try
            {
                // Load the front image (if it exists)
                if (imageDetail.HasFrontImage)
                {
                    // These .Value reads throw if the index or length is null; the catch below
                    // turns that into a reported front-image error.
                    long frontByteOffset = imageDetail.FrontImageDataIndex.Value;
                    long frontByteLength = imageDetail.FrontImageDataLength.Value;
                    imgFront.ImageUrl = WriteImage(imageDetail, frontByteOffset, 
                        frontByteLength, true, out zoomFactor);
                    this.FrontImageUrl = imgFront.ImageUrl;
                    imgFront.Visible = true;
                    lblNoFrontImage.Visible = false;

                    // The fitted zoom only replaces the default 1; a zoom the user has changed is
                    // kept on refresh. A user who zooms back to exactly 1 gets the fitted zoom
                    // again.
                    if (Zoom == 1f)
                    {
                        Zoom = zoomFactor;
                    }
                }
                else
                {
                    imgFront.Visible = false;
                    lblNoFrontImage.Visible = true;
                }
            }
            catch (Exception ex)
            {
                dbLogger.LogErrorMessage(ex, "Unable to retrieve front image from the server");

                // Flag module level error (if not already flagged)
                Globals.FlagSystemError(ex);

                // Prevent any further attempt to display the rear image
                errorGettingFrontImage = true;

                // Signal error to the caller
                if (this.ControlErrorHandler != null)
                {
                    this.ControlErrorHandler(
                        this,
                        new ControlErrorEventArgs(ex, "Unable to retrieve front image from the server."));
                }
            }

            try
            {
                // Skip this part if we had a problem getting the front one.
                // (Front image/hidden fields populate the Rotation/Zoom variables)
                // Load the rear image (if it exists)
                if (imageDetail.HasRearImage && !errorGettingFrontImage)
                {
                    long rearByteOffset = imageDetail.RearImageDataIndex.Value;
                    long rearByteLength = imageDetail.RearImageDataLength.Value;
                    imgRear.ImageUrl = WriteImage(imageDetail, rearByteOffset, 
                        rearByteLength, false, out zoomFactor);
                    this.RearImageUrl = imgRear.ImageUrl;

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
                dbLogger.LogErrorMessage(ex, "Unable to retrieve rear image from the server");

                // Flag module level error (if not already flagged)
                Globals.FlagSystemError(ex);
                imgRear.Visible = false;
                lblNoRearImage.Visible = true;
                
                // Signal error to the caller
                if (this.ControlErrorHandler != null)
                {
                    this.ControlErrorHandler(
                        this,
                        new ControlErrorEventArgs(ex, "Unable to retrieve rear image from the server."));
                }
            }
        }

        /// <summary>
        /// This method supports 'Simple Display' mode and retrieves the image
        /// from a specified URL.
        /// </summary>
        public void DisplayImages(string frontImageUrl, string rearImageUrl, bool showFrontImage = true)
        {
            // Initialize the DBLogger with the item identifer
            DBLogger dbLogger = new DBLogger()
                {
                    ForceTechyInfo = true,
                    TechyInfo =
                        string.Format("frontImageUrl:{0} rearImageUrl:{1} showFrontImage:{2} zoom:{3}",
                            frontImageUrl, rearImageUrl, showFrontImage, this.Zoom)
                };
            
            // Cleared so RefreshImages calls the URL overload and SaveDisplayedImageRotation is
            // allowed.
            DisplayingDatabaseItem = false;
            // Store the Id of the item we are showing - these values will be
            // used in Page_PreRender to display the images using the proper content
            if (frontImageUrl != FrontImageUrl || rearImageUrl != RearImageUrl)
            {
                // if this is a new image, then throw away cached image values
                InvertColors = false;
                Rotation = 0;
                ItemId = -1;
                ReturnItemId = -1;
                CreditItemId = -1;
                Zoom = 1.0f;

                if (showFrontImage)
                {
                    ShowFrontImage();
                }
                else
                {
                    ShowRearImage();
                }
            }
            // Stored even when unchanged, so later refreshes and rotation saves read the original
            // URLs, not the temp files written below.
            this.FrontImageUrl = frontImageUrl;
            this.RearImageUrl = rearImageUrl;

            // Default display should be zoomed to show the entire image.
            // Default and minimum is 100% - no zoom needed, if aspect="contain"
            float zoomFactor;
            try
            {
                if (!string.IsNullOrWhiteSpace(this.FrontImageUrl))
                {
                    // The source stays FrontImageUrl, so each refresh filters the original image
                    // rather than stacking filters on an earlier output.
                    imgFront.ImageUrl = WriteImage(this.FrontImageUrl, out zoomFactor);
                    dbLogger.TechyInfo += string.Format("After WriteImage frontImageUrl2:{0}", imgFront.ImageUrl);
                    imgFront.Visible = true;
                    lblNoFrontImage.Visible = false;

                    // Same rule as the database path: the fitted zoom replaces only the default
                    // zoom of 1.
                    if (Zoom == 1f)
                    {
                        Zoom = zoomFactor;
                    }
                }
                else
                {
                    imgFront.Visible = false;
                    lblNoFrontImage.Visible = true;
                }
            }
            // Error retrieving the front image
            catch (Exception ex)
            {
                dbLogger.LogErrorMessage(ex, "Unable to load front image.");
                imgFront.Visible = false;
                lblNoFrontImage.Visible = true;

                // Notify the caller
                // Signal error to the caller
                if (this.ControlErrorHandler != null)
                {
                    this.ControlErrorHandler(
                        this,
                        new ControlErrorEventArgs(ex, dbLogger.LastMessage));
                }
            }

            // Load the rear image (if it are applicable)
            try
            {
                if (!string.IsNullOrWhiteSpace(this.RearImageUrl))
                {
                    imgRear.ImageUrl = WriteImage(this.RearImageUrl, out zoomFactor);
                    dbLogger.TechyInfo += string.Format("After WriteImage rearImageUrl2:{0}", imgRear.ImageUrl);
                    imgRear.Visible = true;
                    lblNoRearImage.Visible = false;
                }
                else
                {
                    imgRear.Visible = false;
                    lblNoRearImage.Visible = true;
                }
            }
            // Error retrieving the rear image
            catch (Exception ex)
            {
                dbLogger.LogErrorMessage(ex, "Unable to load rear image.");
                imgRear.Visible = false;
                lblNoRearImage.Visible = true;

                // Notify the caller
                // Signal error to the caller
                if (this.ControlErrorHandler != null)
                {
                    this.ControlErrorHandler(
                        this,
                        new ControlErrorEventArgs(ex, dbLogger.LastMessage));
                }
            }

        }

        /// <summary>
        /// Display the front image.
        /// </summary>
        public void ShowFrontImage()
        {
            this.pnlFrontImage.Visible = true;
            this.pnlRearImage.Visible = false;
        }

        /// <summary>
        /// Display the rear image (if it is existing).
        /// </summary>
        public void ShowRearImage()
        {
            this.pnlFrontImage.Visible = false;
            this.pnlRearImage.Visible = true;
        }

        /// <summary>
        /// Bakes the current rotation into the displayed file on disk, replacing it in place. Only
        /// URL-based images may be saved this way; database items throw.
        /// </summary>
        public void SaveDisplayedImageRotation()
        {
            if (DisplayingDatabaseItem)
            {
                throw new InvalidOperationException("Cannot save image rotation for database item images.");
            }
            
            // No rotation to save
            if (Rotation == 0)
            {
                return;
            }

            // Save off state, so we can set to default display settings 1st
            // then restore later.
            bool savedInvertColors = InvertColors;
            float savedZoom = Zoom;

            // Invert and zoom are reset so only the rotation is written into the file. Both are
            // put back afterwards.
            InvertColors = false;
            Zoom = 1;

            string currImageUrl;

            // Determine which image is showing
            if (pnlFrontImage.Visible && !string.IsNullOrWhiteSpace(FrontImageUrl))
            {
                currImageUrl = FrontImageUrl;
            }
            else
            if (pnlRearImage.Visible && !string.IsNullOrWhiteSpace(RearImageUrl))
            {
                currImageUrl = RearImageUrl;
            }
            else
            {
                // Invalid visible image states
                return;
            }

            // Can't rotate images that not written in the path
            string mappedImgUrl = VirtualPathUtility.ToAbsolute(currImageUrl).ToLower();
            string mappedTempDir = VirtualPathUtility.ToAbsolute(Globals.TempDirLogical).ToLower();
            if (!mappedImgUrl.Contains(mappedTempDir))
            {
                return;
            }

            // write the rotated image to a new temp image path
            float ignored;
            // WriteImage applies the current Rotation and writes the result to a new GUID-named
            // temp file.
            string newImgUrl = WriteImage(currImageUrl, out ignored); 

            // delete the image data at the current url
            string existingPath = Server.MapPath(newImgUrl);
            string newPath = Server.MapPath(currImageUrl);
            // The new file is moved over the old URL so the stored FrontImageUrl or RearImageUrl
            // stays valid. Rotation then goes to 0 because the file is already turned.
            File.Delete(newPath);

            // copy the image data from the new location - move it
            File.Move(existingPath, newPath);

            // reset basic image info, but don't change the already saved path
            Rotation = 0;
            InvertColors = savedInvertColors;
            Zoom = savedZoom;

        }
        #region PageEvents

        /// <summary>
        /// Adds the necessary client-side code to display images.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Register the JavaScript files required by this UserControl
            Page.ClientScript.RegisterClientScriptInclude(
                "ItemImageView.js", 
                VirtualPathUtility.ToAbsolute("~/js/ItemImageView.js"));

            // Register some JavaScript specific to this page
            string startupScript = @"<script type=""text/javascript"">" +
                "onDocumentLoaded(function() { itemImageView_init(); });" +
                "</script>";
            Page.ClientScript.RegisterStartupScript(GetType(), "ItemImageView_init", startupScript);

        }

        /// <summary>
        /// Performs last minute verification of image availabilty.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // Set the containing panel's width (display the whole shebang);
            this.pnlFrontImage.Width = this.DefaultDocImageWidth;
            this.pnlFrontImage.Height = this.DefaultDocImageHeight;
            this.imgFront.Width = this.ZoomedImageWidth;
            this.pnlRearImage.Width = this.DefaultDocImageWidth;
            this.pnlRearImage.Height = this.DefaultDocImageHeight;
            this.imgRear.Width = this.ZoomedImageWidth;
        }

        #endregion

        #region Edit Events
        protected void btnInvert_OnClick(object sender, ImageClickEventArgs e)
        {
            InvertColors = !InvertColors;
            RefreshImages();
        }

        protected void btnRotateClockwise_OnClick(object sender, ImageClickEventArgs e)
        {
            Rotation++;
            // Rotation stays within -3..3 in quarter turns: one more turn than a full circle wraps
            // to 0. Mixed clicks can leave values such as -1 and 3 that mean the same angle.
            if (Rotation == 4)
            {
                Rotation = 0;
            }
            RefreshImages();
        }

        protected void btnRotateCounterClockwise_OnClick(object sender, ImageClickEventArgs e)
        {
            Rotation--;
            if (Rotation == -4)
            {
                Rotation = 0;
            }
            RefreshImages();
        }

        protected void btnZoomIn_OnClick(object sender, ImageClickEventArgs e)
        {
            // Zoom changes only the displayed width in OnPreRender; no image is regenerated.
            // Zooming out stops before it would fall to zero or below.
            Zoom += .10F;
        }

        protected void btnZoomOut_OnClick(object sender, ImageClickEventArgs e)
        {
            if (Zoom - .10F > 0F)
                Zoom -= .10F;
        }

        protected void btnResetImage_OnClick(object sender, ImageClickEventArgs e)
        {
            Rotation = 0;
            Zoom = 1f;
            InvertColors = false;
            RefreshImages();
        }

        /// <summary>
        /// The front image has been clicked, swap to rear image.
        /// </summary>
        protected void imgFront_OnClick(object sender, ImageClickEventArgs e)
        {
            ShowRearImage();
        }

        protected void imgRear_OnClick(object sender, ImageClickEventArgs e)
        {
            ShowFrontImage();
        }

        private void RefreshImages()
        {
            if (DisplayingDatabaseItem)
            {
                // The stored ids are passed back unchanged, so DisplayImages keeps the user's
                // rotation and zoom while reapplying the filters.
                this.DisplayImages(this.ItemId, this.ReturnItemId, this.CreditItemId);
            }
            else
            {
                this.DisplayImages(this.FrontImageUrl, this.RearImageUrl);
            }
        }

        #endregion

        #region Helpers

        private string WriteImage(string imageUrl, out float zoomFactor)
        {
            // Default display should be zoomed to show the entire image.
            // Default and minimum is 100% - no zoom needed, if aspect="contain"
            zoomFactor = 1.0f;

            List<string> filters = new List<string>();
            if (InvertColors)
            {
                filters.Add("invert");
            }
            if (Rotation != 0)
            {
                if (Math.Abs(Rotation) == 2)
                {
                    filters.Add("rotation: 180");
                }
                // Positive Rotation is clockwise, so one clockwise quarter turn (1 or -3) is sent
                // as "rotation: 270", and one counterclockwise (-1 or 3) as "rotation: 90".
                if ((Rotation == 1) || (Rotation == -3))
                {
                    filters.Add("rotation: 270");
                }
                if ((Rotation == 3) || (Rotation == -1))
                {
                    filters.Add("rotation: 90");
                }
            }
            // Get the current image - warning: we now depend on this being a png!
            string filePath = Server.MapPath(imageUrl);
            // The image is requested at the zoomed box size, which already has width and height
            // swapped for quarter turns.
            WorkImage.ImageData imgData;
            try
            {
                imgData = WorkImage.GetModifiedImageOnBackgroundThread(
                    filePath, ImageFormat.Png, filters, this.ZoomedImageWidth, this.ZoomedImageHeight);
            }
            catch (Exception x)
            {
                throw new Exception("Unable to get image data", x);
            }

            // if the user has rotated the image, we may need to zoom on the image to make sure 
            // we do not stretch/distort the image if aspect = fill
            try
            {
                // ratio of height to width
                var imageAspectRatio = (float)this.ZoomedImageHeight / (float)this.ZoomedImageWidth;

                // ratio of height to width
                float actualAspectRatio = (imgData.Height / imgData.Width);

                // actual aspect ratio is taller and thinner
                if (actualAspectRatio > imageAspectRatio)
                {
                    // Shrinks the zoom so a taller image fits the box height. Example: box
                    // 1000x1300 (ratio 1.3) and an image ratio of 2.0 give 1300 / 2.0 / 1000 =
                    // 0.65.
                    zoomFactor = (this.ZoomedImageHeight / actualAspectRatio) / this.ZoomedImageWidth;
                }
            }
            catch
            {
                // Any failure here, such as a zero width, falls back to no zoom instead of failing
                // the whole image.
                zoomFactor = 1.0f;
            }

            // Create a new unique file name.
            string tempFileUrl = Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");
            try
            {
                // Copy the image to the new file
                File.WriteAllBytes(Server.MapPath(tempFileUrl), imgData.Buffer);
            }
            catch (Exception pass)
            {
                throw new Exception("Error writing image " + tempFileUrl, pass);
            }

            // Return the new image url.
            return tempFileUrl;
        }

        private string WriteImage(ImageDetail imageDetail, long offset, long length, 
            bool isFront, out float zoomFactor)
        {
            // Default display should be zoomed to show the entire image.
            // Default and minimum is 100% - no zoom needed, if aspect="contain"
            zoomFactor = 1.0f;

            IX9ImageClearing imageClearing = Globals.GetService();
            List<string> filters = new List<string>();
            if (InvertColors)
            {
                filters.Add("invert");
            }
            if (Rotation != 0)
            {
                if (Math.Abs(Rotation) == 2)
                {
                    filters.Add("rotation: 180");
                }
                if ((Rotation == 1) || (Rotation == -3))
                {
                    filters.Add("rotation: 270");
                }
                if ((Rotation == 3) || (Rotation == -1))
                {
                    filters.Add("rotation: 90");
                }
            }

            float imgWidth = 0;
            float imgHeight = 0;
            Benchmark imagePerf = new Benchmark();

            string fileName;

            // Make sure the caller is not sending us an object that has been 
            // overwritten with the wrong information
            if (imageDetail.IsPaperCapture == true && imageDetail.IsPaperCapture.HasValue)
            {
                fileName = isFront
                    ? imageDetail.FrontImageFileName
                    : imageDetail.RearImageFileName;
            }
            else
            {
                fileName = imageDetail.FullFileName;
            }

            // length is cast to int, so an image longer than int.MaxValue bytes would overflow.
            byte[] imageData = imageClearing.Get(
                fileName,
                "png",
                offset,
                (int)length,
                string.Join(";", filters),
                this.ZoomedImageWidth,
                this.ZoomedImageHeight,
                imageDetail.BusinessDate == null ? DateTime.Now : imageDetail.BusinessDate.Value,
                out imgWidth,
                out imgHeight);

            if (X9Settings.TraceSQL)
            {
                Debug.WriteLine("before were done");
                var dblogger = new DBLogger { Benchmark = imagePerf.Duration };
                dblogger.LogTechyMessage(string.Format(
                    "Finished retrieving image {0}x{1}",
                    imgWidth, imgHeight));

            }

            // if the user has rotated the image, we may need to zoom on the image to make sure 
            // we do not stretch/distort the image if aspect = fill
            try
            {
                var sourceAspectRatio = (float)this.ZoomedImageHeight / (float)this.ZoomedImageWidth;
                var targetAspectRatio = imgHeight / imgWidth;

                // Same fit rule as the URL overload, using the size returned by the service. A
                // zero imgWidth gives infinity and leaves the zoom at 1.
                if (targetAspectRatio > sourceAspectRatio)
                {
                    zoomFactor = (this.ZoomedImageHeight / targetAspectRatio) / this.ZoomedImageWidth;
                }
            }
            catch
            {
                zoomFactor = 1.0f;
            }

            // Copy the image to a new file
            string tempFileUrl = Path.Combine(Globals.TempDirLogical, Guid.NewGuid() + ".png");
            // Unlike the URL overload, a write failure here is not wrapped and reaches the
            // caller's catch as is.
            File.WriteAllBytes(Server.MapPath(tempFileUrl), imageData);

            // Return the new image url.
            return tempFileUrl;
        }

        #endregion

        #region Nested Types
        public delegate void ImageClickHandler();
        #endregion
    }
}
