/*
 * Runs image analysis on one check item: a MICR read through Analyzer and, optionally, an amount
 * read through the Verify service. The outcomes of the two reads then settle the item's focus
 * flags, status, amount and currency. AnalyzeItem builds an ImageAnalysisData for the item and
 * stores it in a field that AnalyzeImageInAmpLib and VerifyImage both use, so those helpers depend
 * on AnalyzeItem setting it first. Both helpers turn job errors and exceptions into a Result
 * instead of throwing. Settings written to the shared AnalyzeOptions during one call carry into
 * later calls on the same instance.
 */
using ElroRia.Data.Extensions;
using System;
using ElroRia.Data;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;

namespace ElroRia.ImageAnalysis
{
    public class SingleItemAnalysis
    {

        #region Private Variables

        /// <summary>
        /// Held by reference; AnalyzeItem sets CaptureAmounts to true on it when the verifier runs,
        /// and that stays set for later calls.
        /// </summary>
        private AnalyzeOptions _analyzeOptions;
        /// <summary>
        /// Replaced at the start of each AnalyzeItem call and passed to Analyzer and Verify, which
        /// report failures back through IsJobError and ErrorMessage.
        /// </summary>
        private ImageAnalysisData _imageAnalysisData;
        private IElroRiaLogger _logger;

        private string _verifyUrl;

        #endregion

        #region Constructor

        /// <summary>
        /// Requires analyzeOptions with SystemSettings set, since AnalyzeItem reads currency
        /// settings from it. A null logger is replaced by a Logger for the capture-images audit
        /// type. verifyUrl is checked only when the verifier runs.
        /// </summary>
        public SingleItemAnalysis(AnalyzeOptions analyzeOptions, string verifyUrl, IElroRiaLogger logger = null)
        {
            _analyzeOptions = analyzeOptions;

            if (_analyzeOptions.SystemSettings == null)
            {
                throw new Exception("System Settings are not set in AnalyzeOptions for SingleItemAnalysis");
            }

            if (logger == null)
            {
                _logger = new Logger(AuditType.CaptureImages);
            }
            else
            {
                _logger = logger;
            }
            _verifyUrl = verifyUrl;
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// This function calls both: Micr Analysis and Verifier Analysis
        /// Verifier is only performed if useVerifierIfLicensed is true
        /// </summary>
        public ImageAnalyzeResult AnalyzeItem(Item item, bool useVerifierIfLicensed = true)
        {
            var imageAnalyzeResult = new ImageAnalyzeResult();

            _imageAnalysisData = new ImageAnalysisData();
            _imageAnalysisData.Item = item;
            _imageAnalysisData.FrontImageOutPath = item.FrontImagePath.ChangeToExtension("TIF");
            _imageAnalysisData.RearImageOutPath = item.RearImagePath.ChangeToExtension("TIF");

            // The original focus values, status and amount are kept so they can be restored if the
            // matching read fails below.
            int? origImageStatus = item.ImageFocus;
            int? origErrStatus = item.ErrorFocus;
            int? origMicrStatus = item.MicrFocus;
            int? origAmountStatus = item.AmountFocus;
            int? origItemStatus = item.ItemStatus;
            item.ResetFocus(ImageFocus.No_Focus);
            item.ResetFocus(ErrorFocus.No_Focus);
            item.ResetFocus(MicrFocus.No_Focus);
            item.ItemStatus = Convert.ToInt32(ItemStatus.Captured);
            decimal? origAmount = item.Amount;
            // The amount is zeroed before the reads and is restored only in the verifier error
            // branch, not in the MICR error branch.
            item.Amount = 0m;
            var micrResult = AnalyzeImageInAmpLib();
            var verResult = new Result();

            // don't use Verifier in MICR Repair, so check first
            if (useVerifierIfLicensed)
            {
                // Amount focus is cleared only when the verifier runs; otherwise it keeps its
                // value.
                item.ResetFocus(AmountFocus.No_Focus);
                _analyzeOptions.CaptureAmounts = true;
                verResult = VerifyImage(_verifyUrl);
                imageAnalyzeResult.VerifierResult = verResult;
            }

            // A MICR failure restores image, error and MICR focus and the item status, but not the
            // amount or amount focus; the result gets its error code and a prefixed message.
            if (micrResult.IsError)
            {
                micrResult.IsError = true;
                micrResult.Code = AmcResultCode.CheckMicrReadError;
                micrResult.ErrorMessage = $"Error reading check micr. {micrResult.ErrorMessage}";
                item.ResetFocus((ImageFocus)origImageStatus.GetValueOrDefault());
                item.ResetFocus((ErrorFocus)origErrStatus.GetValueOrDefault());
                item.ResetFocus((MicrFocus)origMicrStatus.GetValueOrDefault());
                item.ItemStatus = origItemStatus;
            }

            // A verifier failure restores amount focus, item status and the original amount.
            if (verResult.IsError)
            {
                verResult.IsError = true;
                verResult.Code = AmcResultCode.VerifierError;
                verResult.ErrorMessage =
                    $"Verifier failed to read check amount. {verResult.ErrorMessage}";
                item.ResetFocus((AmountFocus)origAmountStatus.GetValueOrDefault());
                item.ItemStatus = origItemStatus;
                item.Amount = origAmount;
            }

            // These are here in case mult-currency is ON but nothing was read for currency.
            // The default is set to the print at the top of the item.
            if (!micrResult.IsError || !verResult.IsError)
            {
                // Currency is set when at least one read succeeded and starts as Currency1. It
                // switches to USD only when multi-currency is on, Currency1 is CAD, Currency2 is
                // USD, and the transcode is "45" or Micr.IsRoutingNumberValid accepts the routing
                // number. Example: with CAD/USD settings, transcode "45" gives USD regardless of
                // routing.
                item.Currency = _analyzeOptions.SystemSettings.Currency1;
                if (_analyzeOptions.SystemSettings.MultiCurrency &&
                    _analyzeOptions.SystemSettings.Currency1 == CurrencyType.CAD)
                {
                    if (_analyzeOptions.SystemSettings.Currency2 == CurrencyType.USD)
                    {
                        if (item.Transcode == "45" || Micr.IsRoutingNumberValid(item.RoutingNumber))
                        {
                            item.Currency = CurrencyType.USD;
                        }
                    }
                }
            }

            // Status is derived only after a successful MICR read.
            if (!micrResult.IsError)
            {
                SetItemStatus(item);
            }
            imageAnalyzeResult.MicrReadResult = micrResult;
            imageAnalyzeResult.VerifierResult = verResult;
            return imageAnalyzeResult;
        }

        #endregion

        #region Private Functions
        /// <summary>
        /// The result is an error when the URL is blank, when Verify flags a job error, or when any
        /// exception is thrown. The blank-URL case goes through the catch, so its message wraps the
        /// argument exception's message.
        /// </summary>
        private Result VerifyImage(string verifyUrl)
        {
            var result = new Result();
            result.IsError = false;

            try
            {
                if (string.IsNullOrWhiteSpace(verifyUrl))
                {
                    throw new ArgumentNullException("verifyUrl",  "The verify url must be provided.");
                }

                var verify = new Verify(_analyzeOptions, verifyUrl, _logger);
                verify.VerifyItem(_imageAnalysisData);
                if(_imageAnalysisData.IsJobError)
                {
                    result.ErrorMessage =
                        $"Image could not be analyzed via MelsaRia Verifier CAR service (error {_imageAnalysisData.ErrorMessage}).";
                    result.IsError = true;
                }
            }
            catch (Exception ex)
            {
                result.ErrorMessage =
                    $"Image could not be analyzed via MelsaRia Verifier CAR service (error {ex.Message}).";
                result.IsError = true;
            }
            return result;
        }

        private Result AnalyzeImageInAmpLib()
        {
            var result = new Result();
            result.IsError = false;

            try
            {
                var analyzer = new Analyzer(_analyzeOptions, new ImageReaderWriter(_logger), _logger);
                // MicrLine is cleared first so that an empty line after AnalyzeImage means this
                // run read nothing, not that an older value was kept. A non-empty line with no job
                // error is the only success.
                _imageAnalysisData.Item.MicrLine = string.Empty;
                analyzer.AnalyzeImage(_imageAnalysisData);
                if(_imageAnalysisData.IsJobError)
                {
                    result.ErrorMessage =
                        $"Image could not be analyzed via MelsaRia micr analysis engine (error {_imageAnalysisData.ErrorMessage})";
                    result.IsError = true;
                }
                else if(string.IsNullOrEmpty(_imageAnalysisData.Item.MicrLine))
                {
                    result.ErrorMessage =
                        "Image could not be analyzed via MelsaRia micr analysis engine (no micr was read)";
                    result.IsError = true;
                }
            }
            catch (Exception ex)
            {
                result.ErrorMessage =
                    $"Image could not be analyzed via MelsaRia micr analysis engine (error {ex.Message})";
                result.IsError = true;
            }
            return result;
        }

        /// <summary>
        /// Fills ItemStatus only when it has no value: Captured when image, error, MICR and amount
        /// focus are all 0 or null, otherwise ReadyForExport. An existing status is never changed
        /// here.
        /// </summary>
        private void SetItemStatus(Item item)
        {
            if (!item.ItemStatus.HasValue)
            {
                if (item.ImageFocus.GetValueOrDefault() == 0 && item.ErrorFocus.GetValueOrDefault() == 0 &&
                    item.MicrFocus.GetValueOrDefault() == 0 && item.AmountFocus.GetValueOrDefault() == 0)
                {
                    item.ItemStatus = Convert.ToInt32(ItemStatus.Captured);
                }
                else
                {
                    item.ItemStatus = Convert.ToInt32(ItemStatus.ReadyForExport);
                }
            }
        }
        #endregion
    }
}
