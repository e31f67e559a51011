/*
 * Runs check-image recognition for one item at a time through a single AmpLibNet instance, whose
 * numbered buffers carry the loaded front and rear images from one step to the next. AnalyzeImage
 * loads both sides and picks a recognition option string. It then tries coupon detection, or
 * otherwise reads the MICR line, fields and image-quality flags into the item. After that it
 * decides whether the item is a check, writes the output images, points the item at them and
 * applies the review rules. IsImageFrontCheck reuses the load and read steps only to test whether
 * a MICR line is found, and MarkMissingRearCheckExceptions flags checks that have no rear image.
 * Each public call resets grayImageEnable and loads the images before any read, because every
 * later step works on whatever the library instance currently holds.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using ElroRia.Data;
using AmpLibNetClasses;
using System.Configuration;
using ElroRia.Data.Types;
using ElroRia.Data.Models;
using MelsaRia.Tools;
using System.IO;
using System.Drawing;

namespace ElroRia.ImageAnalysis
{
    /// <summary>
    /// Image Analysis task analyzes the front and rear images of check items.
    /// </summary>
    public class Analyzer
    {
        #region Private Members
        /// <summary>
        /// Built in the constructor by Logger.Create with AuditType.Server; AnalyzeImage sets its
        /// BatchId for each item and fills TechyInfo before logging a read warning.
        /// </summary>
        IElroRiaLogger _logger;
        /// <summary>
        /// Read by nearly every method: the recognition mode and option string, the black-and-white
        /// and gray output switches, the MICR confidence threshold, and the coupon, envelope and
        /// simplex detection switches.
        /// </summary>
        AnalyzeOptions _analyzeOptions;
        /// <summary>
        /// The one recognition library instance. Images are loaded into it, copied into numbered
        /// buffers (front, rear, 2 to 5 and 9) and pasted back later, so every step depends on what
        /// the earlier steps left in it.
        /// </summary>
        AmpLibNet _ampLibNet;
        MicrParser _micrParser;
        /// <summary>
        /// Computed once by GetResolution from RecognitionOptionString and passed to ScaleImage for
        /// non-check images; a value of zero or below makes ScaleImage derive the resolution from
        /// the image width instead.
        /// </summary>
        int _resolutionToUse;
        /// <summary>
        /// Set only in the constructor, from the TraceAmpLib application setting.
        /// </summary>
        bool _traceOn;
        /// <summary>
        /// Loads images into _ampLibNet, saves or copies output files, and writes error images;
        /// every method that touches files uses this same instance.
        /// </summary>
        ImageReaderWriter _imageReaderWriter;
        #endregion

        #region Public Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="Analyzer"/> class.
        /// </summary>
        public Analyzer(AnalyzeOptions analyzeOptions, ImageReaderWriter imageReaderWriter, IElroRiaLogger logger = null)
        {
            // Both checks run before anything is created, so missing options or missing
            // SystemSettings fail at once, before any logger or library instance exists.
            if (analyzeOptions == null)
            {
                throw new ArgumentNullException("The analyze options settings must be provided.");
            }
            if (analyzeOptions.SystemSettings == null)
            {
                throw new Exception("System Settings are not set in AnalyzeOptions for Analyzer");
            }

            // The optional logger argument goes through Logger.Create rather than being stored
            // directly, and all later logging uses the returned logger.
            _logger = Logger.Create(logger, AuditType.Server);
            _logger.Subject = "Item Analysis";

            _analyzeOptions = analyzeOptions;

            // The parser shares this logger and the X9Lib working path; AnalyzeImage and its
            // helpers use it for MICR comparison, MICR correction and transcode parsing.
            _micrParser = new MicrParser(_logger, analyzeOptions.X9LibWorkingPath);

            // GetResolution reads _analyzeOptions, so it has to run after the assignment above.
            _resolutionToUse = GetResolution();

            _traceOn = false;

            _imageReaderWriter = imageReaderWriter;


            // If the library object cannot be created, the failure is logged and the exception is
            // rethrown, so the caller never receives a half-built Analyzer.
            try
            {
                _ampLibNet = new AmpLibNet();

                bool traceOnOk;
                // Tracing is turned on only when TraceAmpLib parses as a boolean and is true; a
                // missing or malformed setting leaves _traceOn false and the library's trace
                // properties untouched.
                if (Boolean.TryParse(ConfigurationManager.AppSettings["TraceAmpLib"], out traceOnOk))
                {
                    _traceOn = traceOnOk;
                    if (_traceOn)
                    {
                        // Both trace logs are written to the application base directory, as
                        // amplibdebug.log and amlibtrace.log.
                        string traceFolder = System.AppDomain.CurrentDomain.BaseDirectory;
                        
                        _ampLibNet.debugTraceFile = Path.Combine(traceFolder, "amplibdebug.log");
                        _ampLibNet.debugTraceEnable = 1;

                        _ampLibNet.traceFile = Path.Combine(traceFolder, "amlibtrace.log");
                        _ampLibNet.traceEnable = 1;
                    }
                }

            }
            catch (Exception x)
            {
                _logger.LogErrorMessage(x, "Cannot load MelsaRia amplibnet dll.");
                // A bare throw keeps the original exception and its stack trace for the caller.
                throw;
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Builds a .jpg path under c:\work from the input file name without its extension plus an
        /// underscore and the suffix; for example "d:\in\item7.tif" with text "bw" gives
        /// "c:\work\item7_bw.jpg".
        /// </summary>
        private string AppendToFilename(string filename, string text)
        {
            string pathname = _analyzeOptions.ImageWorkPath;
            pathname = @"c:\work";
            return pathname + @"\" + Path.GetFileNameWithoutExtension(filename) + "_" + text + ".jpg";
        }

        /// <summary>
        /// Analyzes the front and rear image of a check item
        /// </summary>
        /// <returns></returns>
        public void AnalyzeImage(ImageAnalysisData imageAnalysisData)
        {
            // This check sits outside the try block below, so a null argument propagates to the
            // caller as an exception; failures after this point are turned into job errors
            // instead.
            if (imageAnalysisData == null)
            {
                throw new Exception("imageAnalysisData is not set");
            }

            // arrange
            int amplibtaskresult = 0;
            // Tags every log entry made while this item is analysed with the item's batch.
            _logger.BatchId = imageAnalysisData.Item.BatchId;
            bool writeFrontImageOk = false;
            bool writeRearImageOk = false;

            // Cleared so that a reused data object does not carry an old message into this run.
            imageAnalysisData.ErrorMessage = string.Empty;

            bool performRecognition;
            // Recognition is skipped when the item already has a MICR line and no black-and-white
            // output is wanted. The item is then preset as having good images and MICR, with
            // confidence 100, and these preset values decide the check-image test further down
            // whenever MicrConfidenceThreshold is below 100.
            if (!string.IsNullOrWhiteSpace(imageAnalysisData.Item.MicrLine) && !_analyzeOptions.GenerateBlackWhiteImages)
            {
                performRecognition = false;
                imageAnalysisData.Item.AmpLibImagesOk = true;
                imageAnalysisData.Item.AmpLibMicrOk = true;
                imageAnalysisData.Item.AmpLibMicrLineConf = 100;
            }
            else
            {
                performRecognition = true;
            }

            try
            {

                // Reset on every call, because GetMixedModeRecoOptions may have set it to 0 for a
                // bilevel image in an earlier call on the same shared library instance.
                _ampLibNet.grayImageEnable = 1;
                // On failure LoadFrontRearImages sets a missing-image flag and an error message;
                // the exception thrown here sends control to the catch block, which replaces that
                // message with its own.
                bool loadImageOk = LoadFrontRearImages(imageAnalysisData, _imageReaderWriter);
                if (loadImageOk == false)
                {
                    throw new Exception("Cannot load images. Image Recognition cannot be performed.");
                }

                // Both rear buffer numbers stay -1 when there is no rear image, which is the value
                // ReadCameraEx and DetectCoupon receive for an absent rear side. Buffer 5 is the
                // rear gray output, which is pasted again when gray images are saved.
                int rearwriteBuffer = -1;
                int rearWriteGrayBuffer = -1;
                if (!string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
                {
                    rearwriteBuffer = (int)AmpLibBuffer.Rear;
                    rearWriteGrayBuffer = 5;
                }

                // In mixed mode the option string is chosen for each image from its resolution; in
                // every other mode the configured string is used as it is.
                string recognitionOptionsString = _analyzeOptions.RecognitionOptionString;
                // Determine transit (mixed) mode option
                if (_analyzeOptions.RecognitionMode == RecognitionModes.MixedMode)
                {
                    recognitionOptionsString = GetMixedModeRecoOptions(imageAnalysisData.Item.FrontImagePath);
                }

                // Detecting Coupons
                bool isCouponFound = DetectCoupon(imageAnalysisData, (int)AmpLibBuffer.Front, rearwriteBuffer, recognitionOptionsString);
                // A detected coupon skips all MICR reading, so amplibtaskresult stays 0 and the
                // item keeps whatever MICR confidence it had before this call.
                if (!isCouponFound)
                {
                    // GetReadCameraResults also stores the MICR line it reads, through SetMicr. A
                    // nonzero code is only logged as a warning, but it skips every later read
                    // step, because each of them runs only while the result is 0.
                    amplibtaskresult = GetReadCameraResults(imageAnalysisData, rearwriteBuffer, rearWriteGrayBuffer, recognitionOptionsString, performRecognition);
                    if(amplibtaskresult != 0)
                    {
                        string msg = string.Format("Error {0} reading image results for {1}", amplibtaskresult,
                            imageAnalysisData.Item != null ? imageAnalysisData.Item.FrontImagePath : "unknown");
                        _logger.TechyInfo = string.Format("GetReadCameraResults returned an error {0}. Item image {1} (page {2}), Id {3}", amplibtaskresult,
                            imageAnalysisData.Item != null ? imageAnalysisData.Item.FrontImagePath : "unknown",
                            imageAnalysisData.Item != null ? imageAnalysisData.Item.FrontImageIndex.GetValueOrDefault().ToString() : "unknown",
                            imageAnalysisData.Item != null ? imageAnalysisData.Item.Id.ToString() : "unknown");
                        _logger.LogWarningMessage(msg);
                    }        

                    // The MICR results and the additional camera results are fetched only when
                    // recognition ran in this call. GetMicrFields runs either way, as long as the
                    // earlier steps returned 0.
                    if (amplibtaskresult == 0 && performRecognition)
                    {
                        amplibtaskresult = GetMicrReadResults(imageAnalysisData);
                    }

                    if (amplibtaskresult == 0 && performRecognition)
                    {
                        amplibtaskresult = GetAdditionalCameraResults();
                    }

                    if (amplibtaskresult == 0)
                    {
                        amplibtaskresult = GetMicrFields(imageAnalysisData);
                    }
                }

                // An item counts as a check only when both sides loaded, the MICR confidence is
                // strictly above MicrConfidenceThreshold and every step so far returned 0. With a
                // threshold of 80, a confidence of 80 fails and the item takes the non-check path
                // below.
                bool isCheckImage = false;
                if (imageAnalysisData.Item.AmpLibImageFrontMissing != true)
                {
                    if (imageAnalysisData.Item.AmpLibImageRearMissing != true)
                    {
                        if (imageAnalysisData.Item.AmpLibMicrLineConf > _analyzeOptions.MicrConfidenceThreshold && amplibtaskresult == 0)
                        {
                            isCheckImage = true;

                            imageAnalysisData.IsCheckImageDetected = true;
                            // Buffers 2 and 3 are the black-and-white outputs that
                            // GetReadCameraResults gave ReadCameraEx; here they are pasted and
                            // saved as TIFs at the output paths. Without black-and-white output,
                            // the original files are copied to the output paths unchanged.
                            if (_analyzeOptions.GenerateBlackWhiteImages)
                            {
                              
                                // B&W Image.
                                amplibtaskresult = _ampLibNet.PasteImageFromBuffer(2);
                                if (amplibtaskresult == 0)
                                {
                                    writeFrontImageOk = _imageReaderWriter.SaveImage(imageAnalysisData.FrontImageOutPath, "B=1", "TIF", imageAnalysisData.Item.FrontImagePath, _ampLibNet);
                                    // ReduceImageSize runs on the front output right after it is
                                    // saved, with the same format arguments, and its result is not
                                    // checked.
                                    _imageReaderWriter.ReduceImageSize(imageAnalysisData.FrontImageOutPath, "B=1", "TIF", imageAnalysisData.Item.FrontImagePath, _ampLibNet);
                                }
                                // The rear side is written only when a rear buffer was assigned
                                // above, that is, only when the item has a rear image path.
                                if (rearwriteBuffer != -1)
                                {
                                    amplibtaskresult = _ampLibNet.PasteImageFromBuffer(3);
                                    if (amplibtaskresult == 0)
                                    {
                                        writeRearImageOk = _imageReaderWriter.SaveImage(imageAnalysisData.RearImageOutPath, "B=1", "TIF", imageAnalysisData.Item.RearImagePath, _ampLibNet);
                                    }
                                }
                            }
                            else
                            {
                                writeFrontImageOk = _imageReaderWriter.CopyImage(imageAnalysisData.Item.FrontImagePath, imageAnalysisData.FrontImageOutPath);
                                if (rearwriteBuffer != -1)
                                {
                                    writeRearImageOk = _imageReaderWriter.CopyImage(imageAnalysisData.Item.RearImagePath, imageAnalysisData.RearImageOutPath);
                                }
                            }

                            // Gray JPGs are written only when both output switches are on, from
                            // buffers 4 and 5 that ReadCameraEx filled in that mode. Each JPG path
                            // keeps the output folder and name but changes the extension, so
                            // "d:\out\a.tif" gives "d:\out\a.jpg".
                            if (_analyzeOptions.GenerateBlackWhiteImages == true && _analyzeOptions.GenerateGrayImages == true)
                            {
                                string frontimageoutpath = string.Format("{0}\\{1}{2}", Path.GetDirectoryName(imageAnalysisData.FrontImageOutPath)
                                                                                                    , Path.GetFileNameWithoutExtension(imageAnalysisData.FrontImageOutPath), ".jpg");
                                string rearimageoutpath = string.Format("{0}\\{1}{2}", Path.GetDirectoryName(imageAnalysisData.RearImageOutPath)
                                                                                                    , Path.GetFileNameWithoutExtension(imageAnalysisData.RearImageOutPath), ".jpg");

                                // A successful paste here replaces the write flag with the JPG
                                // save result, and the code from the last gray paste becomes the
                                // value that IsJobError is based on.
                                amplibtaskresult = _ampLibNet.PasteImageFromBuffer(4);
                                if (amplibtaskresult == 0)
                                {
                                    writeFrontImageOk = _imageReaderWriter.SaveImage(frontimageoutpath, string.Empty, string.Empty, imageAnalysisData.Item.FrontImagePath, _ampLibNet);
                                }

                                //Write rear gray level image if rear exists
                                if (rearWriteGrayBuffer == 5)
                                {
                                    amplibtaskresult = _ampLibNet.PasteImageFromBuffer(5);

                                    if (amplibtaskresult == 0)
                                    { 
                                        writeRearImageOk = _imageReaderWriter.SaveImage(rearimageoutpath, string.Empty, string.Empty, imageAnalysisData.Item.RearImagePath, _ampLibNet);
                                    }

                                }

                            }

                        } 
                    }
                }

                // Non-check path, taken after a coupon, a failed read, a missing side or a
                // confidence that is too low. Each side is pasted from its buffer, rescaled to a
                // conforming resolution, thresholded and saved as a TIF.
                if (!isCheckImage)
                {
                    // Pasting makes the stored front image the current one before ScaleImage runs;
                    // whether it is then saved depends on ScaleImage's return code and on the
                    // front output path being non-empty.
                    amplibtaskresult = _ampLibNet.PasteImageFromBuffer((int)AmpLibBuffer.Front);
                    amplibtaskresult = ScaleImage((int)AmpLibBuffer.Front, _resolutionToUse, imageAnalysisData.Item.FrontImagePath);
                    if (amplibtaskresult == 0 && imageAnalysisData.FrontImageOutPath.Length > 0)
                    {
                        // ThresholdGrayImage is applied to the current image first, so the TIF
                        // written comes from the thresholded image.
                        _ampLibNet.ThresholdGrayImage(3, 1, 0);
                        writeFrontImageOk = _imageReaderWriter.SaveImage(imageAnalysisData.FrontImageOutPath, string.Empty, "TIF", imageAnalysisData.Item.FrontImagePath, _ampLibNet);
                    }

                    if (amplibtaskresult == 0 && !string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
                    {
                        amplibtaskresult = _ampLibNet.PasteImageFromBuffer((int)AmpLibBuffer.Rear);
                        amplibtaskresult = ScaleImage((int)AmpLibBuffer.Rear, _resolutionToUse, imageAnalysisData.Item.RearImagePath);
                    }

                    if (amplibtaskresult == 0 && !string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
                    {
                        _ampLibNet.ThresholdGrayImage(3, 1, 0);
                        writeRearImageOk = _imageReaderWriter.SaveImage(imageAnalysisData.RearImageOutPath, string.Empty, "TIF", imageAnalysisData.Item.RearImagePath, _ampLibNet);
                    }

                    // With no rear image the rear output path is cleared, so UpdateImagePath
                    // neither assigns nor copies a rear file.
                    if (string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
                    {
                        imageAnalysisData.RearImageOutPath = string.Empty;
                    }

                    // Envelope detection is attempted only for items that did not pass as checks,
                    // and only when DetectEnvelopes is on.
                    imageAnalysisData.IsEnvelopeDetected = CheckForEnvelope(imageAnalysisData);

                    //Force amplibtaskresult to zero to prevent flagging image as a job error
                    amplibtaskresult = 0;
                }

                // Because the non-check branch forces the code to 0, a job error here can only
                // come from a check image whose last black-and-white or gray paste failed.
                imageAnalysisData.IsJobError = (amplibtaskresult != 0);

                if (imageAnalysisData.IsJobError)
                {
                    imageAnalysisData.ErrorMessage =
                        string.Format("MelsaRia recognition task returned an error. AmpLib error code {0}.",
                        amplibtaskresult);

                    // A job error sends the item to review with the Image focus, which is the same
                    // treatment the catch block gives.
                    imageAnalysisData.Item.AddFocus(ImageFocus.Image);
                    imageAnalysisData.Item.ItemStatus = (int)ItemStatus.WaitingForReview;
                }
                else
                {
                    // The same-page comparison runs only when there is no job error, and it uses
                    // the front and rear buffers loaded earlier in this call.
                    imageAnalysisData.IsDifferentPage = IsDifferentPage(imageAnalysisData);
                }

                // This has to follow the image writes: the two flags decide whether the item is
                // pointed at the written outputs or whether the originals are copied to the output
                // paths.
                UpdateImagePath(writeFrontImageOk, writeRearImageOk, imageAnalysisData, _imageReaderWriter);

                // MICR correction runs on every pass that reaches this point, including items that
                // skipped recognition.
                if (_analyzeOptions.PerformMicrCorrection)
                {
                    imageAnalysisData.IsMicrCorrected = _micrParser.CorrectMicr(imageAnalysisData.Item, true);
                }
                // Status rules run only when recognition ran, so an item that arrived with a MICR
                // line, and needed no black-and-white output, keeps its existing status.
                if (performRecognition)
                {
                    SetItemStatus(imageAnalysisData);
                }

                // JobStatus becomes Complete whether or not IsJobError is set; callers read
                // IsJobError and ErrorMessage to learn the outcome.
                imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;

            }
            catch (Exception x)
            {
                // Any exception from the steps above ends here, the image-load failure included.
                // The item is logged, marked as a job error and sent to review with Image focus,
                // and its JobStatus is still set to Complete.
                string errorMsg = string.Format("MelsaRia Recognition task failed: {0}", x.Message);
                _logger.LogErrorMessage(x, imageAnalysisData.Item.Id, AuditType.Server, errorMsg);
                imageAnalysisData.ErrorMessage = errorMsg;
                imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;
                imageAnalysisData.IsJobError = true;
                imageAnalysisData.Item.AddFocus(ImageFocus.Image);
                imageAnalysisData.Item.ItemStatus = (int)ItemStatus.WaitingForReview;
            }
        }

        /// <summary>
        /// Builds a throwaway data object whose input path equals its front path, so that
        /// LoadFrontRearImages loads the given page; page 3 loads page 3. No rear path is set, so
        /// only the front side is loaded and read.
        /// </summary>
        public bool IsImageFrontCheck(string frontImagePath, int page)
        {
            ImageAnalysisData imageAnalysisData = new ImageAnalysisData();
            imageAnalysisData.Item = new Item();
            imageAnalysisData.Item.InputFrontImagePath = frontImagePath;
            imageAnalysisData.Item.FrontImagePath = frontImagePath;
            imageAnalysisData.Item.FrontImageIndex = page;

            return IsImageFrontCheck(imageAnalysisData);
        }

        /// <summary>
        /// Determines whether [is image front check] [the specified image analysis data].
        /// </summary>
        /// <param name="imageAnalysisData">The image analysis data.</param>
        /// <returns></returns>
        public bool IsImageFrontCheck(ImageAnalysisData imageAnalysisData)
        {
            // Runs only the image load and ReadCameraEx, with recognition forced on; there is no
            // coupon detection, field parsing, image writing or status rule. It returns true when
            // the read returned 0 and the item has a MICR line afterwards, which includes a line
            // the item already held before the call.
            bool isFrontCheck = false;
            try
            {
                _ampLibNet.grayImageEnable = 1;
                bool loadImageOk = LoadFrontRearImages(imageAnalysisData, _imageReaderWriter);
                if (loadImageOk == false)
                {
                    throw new Exception("Cannot load images. Image Recognition cannot be performed.");
                }

                int rearwriteBuffer = -1;
                int rearWriteGrayBuffer = -1;
                if (!string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
                {
                    rearwriteBuffer = (int)AmpLibBuffer.Rear;
                    rearWriteGrayBuffer = 5;
                }

                string recognitionOptionsString = _analyzeOptions.RecognitionOptionString;
                // Determine transit (mixed) mode option
                if (_analyzeOptions.RecognitionMode == RecognitionModes.MixedMode)
                {
                    recognitionOptionsString = GetMixedModeRecoOptions(imageAnalysisData.Item.FrontImagePath);
                }

                int result = GetReadCameraResults(imageAnalysisData, rearwriteBuffer, rearWriteGrayBuffer, recognitionOptionsString, true);
                if (result == 0)
                {
                    if (string.IsNullOrWhiteSpace(imageAnalysisData.Item.MicrLine) == false)
                    {
                        isFrontCheck = true;
                    }
                }
                imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;
            }
            catch (Exception x)
            {
                // A failure returns false and marks the data as a job error and Complete, but
                // unlike AnalyzeImage it leaves the item's status and focus unchanged.
                string errorMsg = string.Format("MelsaRia cannot perform ampLib recognition on image {0}. Error: {1}", imageAnalysisData.Item.FrontImagePath, x.Message);
                _logger.LogErrorMessage(x, imageAnalysisData.Item.Id, AuditType.Server, errorMsg);
                imageAnalysisData.ErrorMessage = errorMsg;
                imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;
                imageAnalysisData.IsJobError = true;
            }

            return isFrontCheck;
        }
        #endregion

        #region Item assessment
        /// <summary>
        /// A null list is ignored, and a null ItemType counts as not a check. A null RearImageIndex
        /// makes the lifted &lt;= comparison false, so only check items with an index of 0 or below
        /// and a blank rear path are sent to review with the rear-missing focus.
        /// </summary>
        public static void MarkMissingRearCheckExceptions(List<Item> items)
        {
            if (items != null)
            {
                foreach (var item in items)
                {
                    if ((item.ItemType ?? -1) == (int)ItemType.Check)
                    {
                        if (item.RearImageIndex <= 0 && string.IsNullOrWhiteSpace(item.RearImagePath))
                        {
                            item.AddFocus(ImageFocus.AmpLibImageRearMissing);
                            item.ItemStatus = (int)ItemStatus.WaitingForReview;
                        }
                    }
                }
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Loads the front and then the rear into the library and copies each one into its fixed
        /// buffer, which every later step reads. Both missing flags are reset first, so a previous
        /// run's flags cannot carry over.
        /// </summary>
        private bool LoadFrontRearImages(ImageAnalysisData imageAnalysisData, ImageReaderWriter imageReaderWriter)
        {
            //arrange
            int amplibtaskresult = 0;

            imageAnalysisData.Item.AmpLibImageFrontMissing = false;
            imageAnalysisData.Item.AmpLibImageRearMissing = false;

            //act
            string imageFile = imageAnalysisData.Item.FrontImagePath;
            // The stored page index is used only while the front path is still the input path.
            // Once the path points somewhere else, for example at an output file set by
            // UpdateImagePath, page 1 is loaded.
            int frontPage = 1;

            if (imageFile == imageAnalysisData.Item.InputFrontImagePath)
            {
                frontPage = imageAnalysisData.Item.FrontImageIndex.GetValueOrDefault(1);
            }

            // The copy into the buffer is tried only after a successful load. Either failure sets
            // the front-missing flag and a job error, and the method returns false before the rear
            // is touched.
            bool isImageLoaded = imageReaderWriter.LoadImage(imageFile, frontPage, _ampLibNet);
            if(isImageLoaded)
            {
                amplibtaskresult = _ampLibNet.CopyImageToBuffer((int)AmpLibBuffer.Front);
            }

            if(!isImageLoaded || amplibtaskresult != 0)
            {
                string errormsg = string.Format("Image file (front): {0} (page {1}) cannot be loaded. Micr analysis cannot not be performed.", imageFile, frontPage);
                _logger.LogErrorMessage(imageAnalysisData.Item.Id, AuditType.Server, errormsg);
                imageAnalysisData.ErrorMessage = errormsg;
                imageAnalysisData.Item.AmpLibImageFrontMissing = true;
                imageAnalysisData.IsJobError = true;
                return false;
            }

            //If there is a rear image 
            if (!string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
            {
                int rearPage = 1;
                // The same page rule applies to the rear: the stored index is used only while the
                // rear path still equals the input rear path.
                if (imageAnalysisData.Item.RearImagePath == imageAnalysisData.Item.InputRearImagePath)
                {
                    rearPage = imageAnalysisData.Item.RearImageIndex.GetValueOrDefault(1);
                }

                isImageLoaded = imageReaderWriter.LoadImage(imageAnalysisData.Item.RearImagePath, rearPage, _ampLibNet);
                if (isImageLoaded)
                {
                    amplibtaskresult = _ampLibNet.CopyImageToBuffer((int)AmpLibBuffer.Rear);
                }
                // A rear failure sets the rear-missing flag and returns false, although the front
                // has already been loaded into its buffer.
                if (!isImageLoaded || amplibtaskresult != 0)
                {
                    string errormsg = string.Format("Image file (rear): {0} cannot be loaded (page {1}). Amplib analysis cannot not be performed.", imageAnalysisData.Item.RearImagePath, rearPage);
                    _logger.LogErrorMessage(imageAnalysisData.Item.Id, AuditType.Server, errormsg);
                    imageAnalysisData.ErrorMessage = errormsg;
                    imageAnalysisData.IsJobError = true;
                    imageAnalysisData.Item.AmpLibImageRearMissing = true;
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Gets the micr read results.
        /// </summary>
        /// <returns></returns>
        private int GetMicrReadResults(ImageAnalysisData imageAnalysisData)
        {
            //arrange
            string auxOnUs = string.Empty;
            string route = string.Empty;
            string onUs = string.Empty;
            int MicrOk = 0;
            int MicrFieldConf = 0;
            int ImageOk = 0;
            int ImageTooDark = 0;
            int ImageTooLight = 0;
            int ImageNotSize = 0;
            int ImageDefect = 0;
            int ImageDirty = 0;
            int amplibtaskresult;

            // Reads the results of the last ReadCameraEx. Each text field overwrites the item only
            // when it is not blank, while the flags and the confidence below are always
            // overwritten.
            amplibtaskresult = _ampLibNet.GetReadCameraResults(ref auxOnUs, ref route, ref onUs, ref MicrOk,
                ref MicrFieldConf, ref ImageOk, ref ImageTooDark, ref ImageTooLight, ref ImageNotSize,
                ref ImageDefect, ref ImageDirty);

            if (string.IsNullOrWhiteSpace(auxOnUs) == false)
            {
                imageAnalysisData.Item.AuxOnUs = auxOnUs.Trim();
            }

            if (string.IsNullOrWhiteSpace(route) == false)
            {
                // The routing number is normalised through Item.ReplaceRoutingNumberCharacters
                // rather than only trimmed like the other fields.
                imageAnalysisData.Item.RoutingNumber = Item.ReplaceRoutingNumberCharacters(route);
            }

            if (string.IsNullOrWhiteSpace(onUs) == false)
            {
                imageAnalysisData.Item.OnUs = onUs.Trim();
            }

            // The library reports flags as integers; only 1 becomes true, and every other value
            // becomes false.
            imageAnalysisData.Item.AmpLibMicrOk = MicrOk == 1;
            imageAnalysisData.Item.AmpLibMicrLineConf = MicrFieldConf;
            imageAnalysisData.Item.AmpLibImagesOk = ImageOk == 1;
            imageAnalysisData.Item.AmpLibImagesTooDark = ImageTooDark == 1;
            imageAnalysisData.Item.AmpLibImagesTooLight = ImageTooLight == 1;
            imageAnalysisData.Item.AmpLibImagesNotSize = ImageNotSize == 1;

            return amplibtaskresult;
        }

        /// <summary>
        /// AnalyzeImage uses only the return code: a nonzero value skips GetMicrFields and keeps
        /// the item off the check-image path.
        /// </summary>
        private int GetAdditionalCameraResults()
        {
            int ImageDefect = 0;
            int ImageDirty = 0;
            int ImageShift = 0;
            int ImageParam1 = 0;
            int ImageParam2 = 0;
            int PixelBitDepth = 0;
            int PixelImageType = 0;
            int CropWidth = 0;
            int CropHeight = 0;
            int CropSizeTooLarge = 0;
            int CropWidthTooLarge = 0;
            int CropHeightTooLarge = 0;
            return _ampLibNet.GetMoreReadCameraResults(ref ImageDefect, ref ImageDirty, ref ImageShift, ref ImageParam1
                                            , ref ImageParam2, ref PixelBitDepth, ref PixelImageType,  ref CropWidth
                                            , ref CropHeight, ref CropSizeTooLarge, ref CropWidthTooLarge, ref CropHeightTooLarge);
        }

        private int GetMicrFields(ImageAnalysisData imageAnalysisData)
        {
            string amount = string.Empty;
            string account = string.Empty;
            string epc = string.Empty;
            string auxOnUs = string.Empty;
            string external = string.Empty;
            string transit = string.Empty;

            // The field values come from the library instance's current recognition state, so the
            // function depends on ReadCameraEx having already run in this call.
            int amplibtaskresult = _ampLibNet.getMICRFields(ref transit, ref account, ref epc, ref auxOnUs, ref external, ref amount);

            // Transit is used as the MICR line only when the item has none yet; an existing line
            // is not compared against it here.
            if (string.IsNullOrWhiteSpace(imageAnalysisData.Item.MicrLine))
            {
                SetMicr(imageAnalysisData.Item, transit);
            }

            if (string.IsNullOrWhiteSpace(account) == false)
            {
                imageAnalysisData.Item.Account = account.Trim();
            }

            if (string.IsNullOrWhiteSpace(external) == false)
            {
                imageAnalysisData.Item.CheckNumber = external.Trim();
            }

            if (string.IsNullOrWhiteSpace(epc) == false)
            {
                imageAnalysisData.Item.Epc = epc.Trim();
            }

            SetAmount(imageAnalysisData.Item, amount);

            string parsedAccount;
            string transcode;
            string parsedCheckNumber;
            // The transcode is parsed from the AuxOnUs and OnUs values already on the item, which
            // were set by GetMicrReadResults or held from before, and it is assigned only when
            // parsing succeeds.
            if (_micrParser.ParseAccountAndCheckNumberAndTranscode(imageAnalysisData.Item.AuxOnUs,
                imageAnalysisData.Item.OnUs,
                out parsedCheckNumber,
                out parsedAccount,
                out transcode))
                {
                    imageAnalysisData.Item.Transcode = transcode;
                }

                // The returned code is the getMICRFields result; the parser's outcome does not
                // affect it.
                return amplibtaskresult;
        }
        /// <summary>
        /// Gets the read camera results.
        /// </summary>
        /// <returns></returns>
        private int GetReadCameraResults(ImageAnalysisData imageAnalysisData, int rearbuf, int rearGraybuf, string recoOptionString, bool performRecognition)
        {
            // With neither black-and-white output nor recognition, ReadCameraEx is not called,
            // resultMicr stays empty, SetMicr leaves the item unchanged and 0 is returned.
            int amplibtaskresult = 0;
            string resultMicr = string.Empty;
            int finalCode = 0;

            if (_analyzeOptions.GenerateBlackWhiteImages)
            {
                if (_analyzeOptions.GenerateGrayImages)
                {
                    // Black-and-white plus gray: outputs go to buffers 2 and 3, and gray outputs
                    // go to buffer 4 and rearGraybuf, all of which AnalyzeImage pastes back later.
                    amplibtaskresult = _ampLibNet.ReadCameraEx((int)AmpLibBuffer.Front, rearbuf, 2, 3, recoOptionString, ref resultMicr, ref finalCode, 4, rearGraybuf);
                }
                else
                {
                    amplibtaskresult = _ampLibNet.ReadCameraEx((int)AmpLibBuffer.Front, rearbuf, 2, 3, recoOptionString, ref resultMicr, ref finalCode, -1, -1);
                }
            }
            else
            {
                if (performRecognition == true)
                {
                    // Recognition only: every output buffer is -1, so no output images are
                    // requested.
                    amplibtaskresult = _ampLibNet.ReadCameraEx((int)AmpLibBuffer.Front, rearbuf, -1, -1, recoOptionString, ref resultMicr, ref finalCode, -1, -1);
                }
            }

            // The MICR line read here goes through SetMicr, which compares it with any line the
            // item already holds rather than overwriting that line.
            SetMicr(imageAnalysisData.Item, resultMicr);

            return amplibtaskresult;
        }

        /// <summary>
        /// Gets the gray type.
        /// </summary>
        /// <returns></returns>
        private bool GetGrayType()
        {
            // More than one bit per pixel counts as gray, so a bilevel image returns false.
            if (_ampLibNet.pixelBitDepth > 1)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Gets the recognition options for the given image resolution (handles mixed mode for 200 and 300dpi images)
        /// </summary>
        /// <param name="xResolution">The x resolution.</param>
        /// <returns></returns>
        private string GetOptionString(int xResolution)
        {
            string strOption = string.Empty;
            // For example, an xResolution of 300 gives "RQ=-1", while 250 gives "CAQ=0R" when
            // UseSobel is on and "CTQ=0R" when it is off.
            switch (xResolution)
            {
                case 200:
                case 300:
                case 240:
                case 600:
                    strOption = "RQ=-1";
                    break;
                default:
                    if (_analyzeOptions.UseSobel)
                    {
                        strOption = "CAQ=0R";
                    }
                    else
                    {
                        strOption = "CTQ=0R";
                    }

                    break;
            }

            return strOption;
        }

        /// <summary>
        /// Detects coupon.
        /// </summary>
        /// <param name="imageAnalysisData">The image analysis data.</param>
        /// <param name="frontImageBuffer">The front image buffer.</param>
        /// <param name="rearImageBuffer">The rear image buffer.</param>
        /// <param name="recoOptions">The reco options.</param>
        /// <returns></returns>
        private bool DetectCoupon(ImageAnalysisData imageAnalysisData, int frontImageBuffer, int rearImageBuffer, string recoOptions)
        {
            // With CouponsMode off this returns false at once, and AnalyzeImage goes on to read
            // the MICR line.
            string couponAccount = string.Empty;
            double couponAmount = 0.0;

            if (_analyzeOptions.CouponsMode == false)
            {
                return false;
            }
            //Special coupon mode for temporary purpose
            int Quality = -1;
            // Quality is the signed integer right after the first case-sensitive "Q=" in the
            // options: "RQ=-1" gives -1 and "CTQ=0R" gives 0, while no "Q=" or no digits gives 0.
            int indexOfQ = -1;
            if (recoOptions.Length > 0)
            {
                indexOfQ = recoOptions.IndexOf("Q=");
            }
            int iq;
            if (indexOfQ >= 0 && Int32.TryParse(Regex.Match(recoOptions.Substring(indexOfQ + 2), @"^-?\d+").Value, out iq))
            {
                Quality = iq;
            }
            else
            {
                Quality = 0;
            }
            // Inputs for the first pass; the second pass changes only CouponMethod, LhsEntropy and
            // SrcBlackNearMax.
            int CouponMethod = 1, CheckWasFound = 0, CheckType = 0, Custom1 = 0, Custom2 = 1, Custom3 = 1;
            int LhsEntropy = 262144;
            int SrvMask = 1, AdjLoweMaxInput = 0, AdjLowerSrcBlackEnd = 0;
            int SrcBlackNearMax = 20, SrcBlackNearPercent = 60, LhMaxLumDiff = 8, LhMaxLumPercent = 19, WhiteBackGndPercent = 0, WhiteBackGndCount = 0;
            byte[] Results = new byte[200], CheckID = new byte[200];
            int MajorGray = 0, MajorCount = 0, CheckLocX = 0, CheckLocY = 0, CheckWidth = 0, CheckHeight = 0, MicrOK = 0, MicrFieldConf = 0;

            // The first pass works on a copy: the front is pasted, limited to the window (0, 0,
            // 800, 400) when the paste succeeds, and copied into buffer 9, which the first
            // DetectCoupon call reads instead of the front buffer.
            if (_ampLibNet.PasteImageFromBuffer(frontImageBuffer) == 0)
            {
                _ampLibNet.SetWindow(0, 0, 800, 400);
            }

            int buffer = 9;
            int amplibtaskresult = _ampLibNet.CopyImageToBuffer(buffer);
            // returnCode stays -1 when the copy into buffer 9 fails, which sends control to the
            // second pass.
            int returnCode = -1;
            if (amplibtaskresult == 0)
            {
                returnCode = _ampLibNet.DetectCoupon(buffer,
                    rearImageBuffer,
                    Quality,
                    CouponMethod,
                    ref CheckWasFound,
                    ref CheckType,
                    ref Custom1,
                    Custom2,
                    LhsEntropy,
                    AdjLoweMaxInput,
                    SrcBlackNearMax,
                    SrcBlackNearPercent,
                    Custom3,
                    SrvMask,
                    AdjLowerSrcBlackEnd,
                    LhMaxLumDiff,
                    LhMaxLumPercent,
                    ref WhiteBackGndPercent,
                    ref WhiteBackGndCount,
                    ref Results,
                    ref CheckID,
                    ref MajorGray,
                    ref MajorCount,
                    ref CheckLocX,
                    ref CheckLocY,
                    ref CheckWidth,
                    ref CheckHeight,
                    ref MicrOK,
                    ref MicrFieldConf);
            }
            string amount = string.Empty;

            //Checked returnCode == 0 to analyze and so cashier's check can be treated properly (since coupon detect code returns -1 of coupon does not found, but for cashier's check it was returning 0
            if (CheckWasFound == 1 && returnCode == 0)
            {
                // First-pass Results are ASCII text split on '|': element 0 is the account and
                // element 1 the amount with "$" removed. So "12345|$25.00" gives account "12345"
                // and amount 25.0, and an amount that does not parse becomes 0.
                var results = System.Text.Encoding.ASCII.GetString(Results).Split('|');

                if (results[1].Length > 0)
                {
                    amount = results[1].Replace("$", "");
                }

                double amountToUse;
                if (double.TryParse(amount, out amountToUse))
                {
                    couponAmount = amountToUse;
                }
                else
                {
                    couponAmount = 0;
                }
                couponAccount = results[0];
            }
            else
            {
                // The second pass runs method 2 on the full front buffer. Its Results text is read
                // as an amount in hundredths, so "2500" becomes 25.0, and the account is the
                // CheckID text cut at the first NUL byte.
                CouponMethod = 2;
                LhsEntropy = 1;
                SrcBlackNearMax = 6;
                returnCode = _ampLibNet.DetectCoupon(frontImageBuffer,
                    rearImageBuffer,
                    Quality,
                    CouponMethod,
                    ref CheckWasFound,
                    ref CheckType,
                    ref Custom1,
                    Custom2,
                    LhsEntropy,
                    AdjLoweMaxInput,
                    SrcBlackNearMax,
                    SrcBlackNearPercent,
                    Custom3,
                    SrvMask,
                    AdjLowerSrcBlackEnd,
                    LhMaxLumDiff,
                    LhMaxLumPercent,
                    ref WhiteBackGndPercent,
                    ref WhiteBackGndCount,
                    ref Results,
                    ref CheckID,
                    ref MajorGray,
                    ref MajorCount,
                    ref CheckLocX,
                    ref CheckLocY,
                    ref CheckWidth,
                    ref CheckHeight,
                    ref MicrOK,
                    ref MicrFieldConf);

                if (CheckWasFound == 1 && returnCode == 0)
                {
                    amount = System.Text.Encoding.ASCII.GetString(Results);
                    double amountToUse;
                    if (double.TryParse(amount, out amountToUse))
                    {
                        couponAmount = amountToUse / 100;
                    }
                    else
                    {
                        couponAmount = 0;
                    }
                    couponAccount = System.Text.Encoding.ASCII.GetString(CheckID);
                    int pos = couponAccount.IndexOf((char)0);
                    couponAccount = couponAccount.Substring(0, pos);
                }
            }

            // Success is decided by whichever pass ran last. On success the data records the
            // detected flag, amount and account, which SetItemStatus checks later.
            if(CheckWasFound == 1 && returnCode == 0)
            {
                imageAnalysisData.IsCouponDetected = true;
                imageAnalysisData.CouponAmount = couponAmount;
                imageAnalysisData.CouponAccount = couponAccount;
                return true;
            }

            return false;

        }

        /// <summary>
        /// Updates the image path.
        /// </summary>
        /// <param name="frontImageCopied">if set to <c>true</c> [front image copied].</param>
        /// <param name="rearImageCopied">if set to <c>true</c> [rear image copied].</param>
        private void UpdateImagePath(bool frontImageCopied, bool rearImageCopied, ImageAnalysisData imageAnalysisData, ImageReaderWriter imageReaderWriter)
        {
            try
            {
                // Each output path that was actually written becomes the item's image path for
                // that side.
                if (!string.IsNullOrWhiteSpace(imageAnalysisData.FrontImageOutPath) & frontImageCopied)
                {
                    imageAnalysisData.Item.FrontImagePath = imageAnalysisData.FrontImageOutPath;
                }

                if (!string.IsNullOrWhiteSpace(imageAnalysisData.RearImageOutPath) & rearImageCopied)
                {
                    imageAnalysisData.Item.RearImagePath = imageAnalysisData.RearImageOutPath;
                }

                // When a front output path is set but nothing was written, the item is pointed at
                // the output path first, and the original is copied there only if no file exists
                // yet. If that throws, the error is logged and WriteErrorImage writes to the
                // output path.
                if(!string.IsNullOrWhiteSpace(imageAnalysisData.FrontImageOutPath) && frontImageCopied == false)
                {
                    try
                    {
                        string originalFrontImagePath = imageAnalysisData.Item.FrontImagePath;
                        imageAnalysisData.Item.FrontImagePath = imageAnalysisData.FrontImageOutPath;
                        if (!File.Exists(imageAnalysisData.FrontImageOutPath))
                        {
                            axFile.SafeFileCopy(originalFrontImagePath, imageAnalysisData.FrontImageOutPath, Path.GetPathRoot(imageAnalysisData.FrontImageOutPath));
                        }
                    }
                    catch(Exception x)
                    {
                        _logger.LogErrorMessage(x, imageAnalysisData.Item.Id, AuditType.Server, string.Format("Analyzer cannot load and save front image {0}.  Trying to copy original image to {1} also failed."
                                            , imageAnalysisData.Item.FrontImagePath, imageAnalysisData.FrontImageOutPath));
                        imageReaderWriter.WriteErrorImage(imageAnalysisData.FrontImageOutPath);
                    }
                    
                }

                // The rear fallback copies the original to the output path in the same way but
                // leaves the item's RearImagePath unchanged.
                if (!string.IsNullOrWhiteSpace(imageAnalysisData.RearImageOutPath) && rearImageCopied == false)
                {
                    try
                    {
                        if (!string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath) && !File.Exists(imageAnalysisData.RearImageOutPath))
                        {
                            axFile.SafeFileCopy(imageAnalysisData.Item.RearImagePath, imageAnalysisData.RearImageOutPath, Path.GetPathRoot(imageAnalysisData.RearImageOutPath));
                        }
                    }
                    catch(Exception x)
                    {
                        _logger.LogErrorMessage(x, imageAnalysisData.Item.Id, AuditType.Server, string.Format("Analyzer cannot load and save rear image {0}.  Trying to copy original image to {1} also failed."
                                            , imageAnalysisData.Item.RearImagePath, imageAnalysisData.RearImageOutPath));
                        imageReaderWriter.WriteErrorImage(imageAnalysisData.RearImageOutPath);
                    }
                    
                }
            }
            catch (Exception x)
            {
                // Any other exception is logged and not rethrown, so AnalyzeImage still goes on to
                // MICR correction and the status rules.
                _logger.LogErrorMessage(x, "Error occurred in update image path in amplib image analyzer.");
            }
        }

        /// <summary>
        /// Sets the amount.
        /// </summary>
        /// <param name="item">The item.</param>
        /// <param name="micrAmount">The micr amount.</param>
        private void SetAmount(Item item, string micrAmount)
        {
            // The amount string is in hundredths: "00012550" parses to 12550 and becomes 125.50m.
            // A different positive amount already on the item is kept, and the item goes to review
            // with Amount and Duplicate focus; an equal, zero or null amount is replaced. Input
            // that does not parse only sets a null amount to 0.
            double amtResult = 0.0;
            if (double.TryParse(micrAmount, out amtResult))
            {
                decimal amountToUse = Convert.ToDecimal((amtResult / 100));

                if (item.Amount != null && item.Amount > 0.00m && item.Amount != amountToUse)
                {
                    item.AddFocus(MicrFocus.Amount);
                    item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    item.AddFocus(AmountFocus.Duplicate);
                }
                else
                {
                    item.Amount = amountToUse;
                }
            }
            else if (item.Amount == null)
            {
                item.Amount = 0.00M;
            }
        }

        /// <summary>
        /// Sets the micr.
        /// </summary>
        /// <param name="item">The item.</param>
        /// <param name="micrResult">The micr result.</param>
        private void SetMicr(Item item, string micrResult)
        {
            // A blank result changes nothing. A line already on the item is kept and compared with
            // AreMicrEqual using the configured translation characters, and a mismatch sends the
            // item to review with DuplicateMicrLineFields focus; only an empty item line is
            // replaced by the trimmed read.
            if (string.IsNullOrWhiteSpace(micrResult) == false)
            {
                if (!string.IsNullOrWhiteSpace(item.MicrLine))
                {
                    if (!_micrParser.AreMicrEqual(micrResult, item.MicrLine, ConfigurationConstants.AmpLibMicrTranslation,
                        _analyzeOptions.MicrTranslationCharacters))
                    {
                        item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        item.AddFocus(MicrFocus.DuplicateMicrLineFields);
                    }
                }
                else
                {
                    item.MicrLine = micrResult.Trim();
                }
            }
        }

        /// <summary>
        /// Sets the item status.
        /// </summary>
        /// <param name="imageAnalysisData">The image analysis data.</param>
        private void SetItemStatus(ImageAnalysisData imageAnalysisData)
        {
            // Image Analysis doesn't yet determine if transit document, or any other document type.
            // the Item Analysis portion will figure out the Item Type, and thus there will be more analysis around 
            // the field checks performed below (i.e amount, microline, etc.). Currently, conservatively setting to 
            // ManualHandling when it's not a coupon.
            if (imageAnalysisData.IsCouponDetected)
            {
                // For coupons, an empty account adds CouponErrors focus and a zero amount adds
                // Amount focus.
                bool detectionError = false;
                if (string.IsNullOrWhiteSpace(imageAnalysisData.CouponAccount))
                {
                    imageAnalysisData.Item.AddFocus(ErrorFocus.CouponErrors);
                    detectionError = true;
                }
                if (imageAnalysisData.CouponAmount == 0.00)
                {
                    imageAnalysisData.Item.AddFocus(AmountFocus.Amount);
                    detectionError = true;
                }

                if (detectionError)
                {
                    imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                }
                else
                {
                    imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                }

            }
            else
            {
                // Business rules for AmpLib Analysis

                if (string.IsNullOrWhiteSpace(imageAnalysisData.Item.MicrLine) ||
                    imageAnalysisData.Item.AmpLibMicrLineConf <= _analyzeOptions.MicrConfidenceThreshold)
                {
                    // This rule and each rule below set WaitingForReview and add their own focus,
                    // so several foci can build up on one item, and none of them sets any other
                    // status. A read line at or under the confidence threshold still gets the
                    // MicrLine focus.
                    imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    imageAnalysisData.Item.AddFocus(MicrFocus.MicrLine);
                }

                // The amount rule is skipped when the front image is missing, and a null amount
                // counts as 0.
                if (imageAnalysisData.Item.AmpLibImageFrontMissing != true)
                {
                    if ((imageAnalysisData.Item.Amount ?? 0.00m) <= 0.00m)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(AmountFocus.Amount);
                    }
                }

                if (imageAnalysisData.Item.AmpLibMicrOk != true)
                {
                    imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    imageAnalysisData.Item.AddFocus(MicrFocus.MicrRead);
                }

                // B&W image processing issues
                if (_analyzeOptions.GenerateBlackWhiteImages == true)
                {
                    // The image-quality and missing-side flags are enforced only when
                    // black-and-white images are generated.
                    if (imageAnalysisData.Item.AmpLibImagesOk != true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.Image);
                    }

                    if (imageAnalysisData.Item.AmpLibImagesTooDark == true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.AmpLibImageTooDark);
                    }

                    if (imageAnalysisData.Item.AmpLibImagesTooLight == true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.AmpLibImageTooLight);
                    }

                    if (imageAnalysisData.Item.AmpLibImagesNotSize == true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.AmpLibImageNotSize);
                    }

                    if (imageAnalysisData.Item.AmpLibImageRearMissing == true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.AmpLibImageRearMissing);
                    }

                    // Non check image (e.g. letter type document with no recognizable check image.
                    if (imageAnalysisData.Item.AmpLibImageFrontMissing == true)
                    {
                        imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                        imageAnalysisData.Item.AddFocus(ImageFocus.AmpLibImageFrontMissing);
                    }
                }

                // Any error focus on the item forces review, including one added before this
                // method ran.
                if ((imageAnalysisData.Item.ErrorFocus ?? 0) != 0)
                {
                    imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                }
            }

        }

        /// <summary>
        /// Gets the resolution.
        /// </summary>
        /// <returns></returns>
        private int GetResolution()
        {
            // Only a value starting with "-" right after the first "Q=" (any case) is parsed.
            // "RQ=-1" is too short for three characters, so "-1" gives -1; "Q=-150R" gives -15
            // from the three characters "-15"; "Q=200", or no "Q=" at all, gives 0.
            int resolution = 0;
            bool firstClause = true;
            var indexOfQ = -1;
            if (!string.IsNullOrWhiteSpace(_analyzeOptions.RecognitionOptionString))
            {
                indexOfQ = _analyzeOptions.RecognitionOptionString.IndexOf("Q=", StringComparison.OrdinalIgnoreCase);
            }
            if (indexOfQ >= 0)
            {
                if (_analyzeOptions.RecognitionOptionString.Substring(indexOfQ + 2, 1) == "-")
                {
                    firstClause = false;
                }

                if (!firstClause)
                {
                    int resolutionResult;
                    if (_analyzeOptions.RecognitionOptionString.Length >= indexOfQ + 5 &&
                        int.TryParse(_analyzeOptions.RecognitionOptionString.Substring(indexOfQ + 2, 3), out resolutionResult))
                    {
                        resolution = resolutionResult;
                    }
                    else if (int.TryParse(_analyzeOptions.RecognitionOptionString.Substring(indexOfQ + 2, 2),
                        out resolutionResult))
                    {
                        resolution = resolutionResult;
                    }
                }
            }
            return resolution;
        }

        /// <summary>
        /// Gets the mixed mode reco options.
        /// </summary>
        /// <param name="imagePath">The image path.</param>
        /// <returns></returns>
        private string GetMixedModeRecoOptions(string imagePath)
        {
            // This is called after the images are loaded, so it reads the library's current bit
            // depth and x resolution. A bilevel image turns grayImageEnable off for the rest of
            // the call, and if reading the resolution throws, the configured string is used and
            // the error is logged.
            string recognitionOptionsString = string.Empty;
            if (GetGrayType() == false)
            {
                _ampLibNet.grayImageEnable = 0;
            }

            try
            {
                recognitionOptionsString = GetOptionString(_ampLibNet.xResolution);
            }
            catch (Exception x)
            {
                recognitionOptionsString = _analyzeOptions.RecognitionOptionString;
                _logger.LogErrorMessage(x, string.Format("Cannot determine recognition option string using amplib image resolution for image {0}. Using configured option {1}", imagePath, recognitionOptionsString));
            }

            return recognitionOptionsString;
        }
        /// <summary>
        /// Determines whether the specified image path is an envelope
        /// </summary>
        /// <param name="imageAnalysisData">The image analysis data.</param>
        /// <returns></returns>
        private bool CheckForEnvelope(ImageAnalysisData imageAnalysisData)
        {
            // Runs only when DetectEnvelopes is on; an exception is logged as a warning, and the
            // item is then treated as not an envelope.
            bool isEnvelope = false;
            if (_analyzeOptions.DetectEnvelopes)
            {
                try
                {
                    isEnvelope = _ampLibNet.DetectEnvelope((int)AmpLibBuffer.Front, (int)AmpLibBuffer.Rear);
                }
                catch (Exception x)
                {
                    _logger.LogWarningMessage(string.Format("Error attempting to detect if (non-check) image is an envelope. {0}, page {1}. Default to non-check type. Error: {2}",
                        imageAnalysisData.Item.FrontImagePath, imageAnalysisData.Item.FrontImageIndex, x));
                }
            }
            return isEnvelope;
        }

        /// <summary>
        /// Determines whether the specified image analysis data is a 
        /// different page.
        /// </summary>
        /// <param name="imageAnalysisData">The image analysis data.</param>
        /// <returns>
        ///   <c>true</c> if the specified image analysis data is different page; otherwise, <c>false</c>.
        /// </returns>
        private bool IsDifferentPage(ImageAnalysisData imageAnalysisData)
        {
            // Needs DetectSimplexPages and a rear path. The result is the inverse of isSamePage,
            // and an exception leaves it false, meaning the same page.
            bool isDiffPage = false;
            if (_analyzeOptions.DetectSimplexPages && !string.IsNullOrWhiteSpace(imageAnalysisData.Item.RearImagePath))
            {
                try
                {
                    isDiffPage = !_ampLibNet.isSamePage((int)AmpLibBuffer.Front, (int)AmpLibBuffer.Rear);
                }
                catch (Exception x)
                {
                    _logger.LogWarningMessage(string.Format("Error attempting to detect if images are same page or different page. page {0}, page {1}. Default to same page. Error: {2}",
                        imageAnalysisData.Item.FrontImagePath, imageAnalysisData.Item.FrontImageIndex, x));
                }
            }
            return isDiffPage;
        }

        /// <summary>
        /// Scales the image.
        /// </summary>
        /// <param name="bufferIndex">Index of the buffer.</param>
        /// <param name="resolutionToUse">The resolution to use.</param>
        /// <param name="imagePath">The image path.</param>
        /// <returns></returns>
        private int ScaleImage(int bufferIndex, int resolutionToUse, string imagePath)
        {
            int amplibtaskresult = 0;
            try
            {
                // A positive resolution is only assigned to both axes; the pixels are not
                // rescaled.
                if (resolutionToUse > 0)
                {
                    _ampLibNet.xResolution = resolutionToUse;
                    _ampLibNet.yResolution = resolutionToUse;
                }
                else
                {
                    // document is not standard resolution
                    double dpi = _ampLibNet.imgWidth / 8;
                    // The estimated dpi is the image width divided by 8. Inside the tolerance band
                    // only the resolution properties change; outside it, the image is rescaled
                    // below.
                    if (dpi < ConfigurationConstants.DpiHighTolerance && dpi > ConfigurationConstants.DpiLowTolerance)
                    {
                        // use 200 for the resolution (within 10%)
                        _ampLibNet.xResolution = ConfigurationConstants.ConformingDpi;
                        _ampLibNet.yResolution = ConfigurationConstants.ConformingDpi;
                    }
                    else
                    {
                        // Both dimensions are multiplied by ConformingDpi / dpi into the same
                        // buffer, which keeps the aspect ratio. For example, a width of 2400 gives
                        // a dpi of 300 and a new width of about 8 × ConformingDpi.
                        int newWidth = (int)(_ampLibNet.imgWidth * (ConfigurationConstants.ConformingDpi / dpi));
                        int newHeight = (int)(_ampLibNet.imgHeight * (ConfigurationConstants.ConformingDpi / dpi));
                        amplibtaskresult = _ampLibNet.ScaleImageToBuffer(newWidth, newHeight, bufferIndex);
                        _ampLibNet.xResolution = ConfigurationConstants.ConformingDpi;
                        _ampLibNet.yResolution = ConfigurationConstants.ConformingDpi;
                    }
                }
            }
            catch (Exception x)
            { 
                // The exception is logged under CaptureImages and not rethrown; the returned code
                // is whatever amplibtaskresult held, which is 0 unless ScaleImageToBuffer had
                // already returned a code.
                _logger.LogErrorMessage(x, AuditType.CaptureImages, string.Format("Cannot scale image {0} to a conforming image.", imagePath));
            }

            return amplibtaskresult;
        }
        #endregion
    }
}
