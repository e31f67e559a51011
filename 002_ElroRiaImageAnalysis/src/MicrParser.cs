/*
 * Parses, compares, corrects and edits the MICR fields of a check item, passing the actual parsing
 * and image matching to one X9Lib instance per parser. ParseMicrFields and UpdateMicrFields both
 * send the aux on-us and on-us strings through ParseAccountAndCheckNumberAndTranscode to derive
 * the check number, account and transcode. CorrectMicr reads the front image and builds per-field
 * confidences and current fields from the item. It asks X9Lib to match them against the image and
 * writes any corrected values back. Edits and corrections can end in a duplicate check on the
 * item, which a flag can turn off.
 */
using System;
using ElroRia.Data;
using ElroRia.Data.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Interfaces;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9Lib;

namespace ElroRia.ImageAnalysis
{
    public class MicrParser
    {
        private IElroRiaLogger _logger;
        /// <summary>
        /// Passed unchanged to X9Lib.MicrMatch as its character confidence threshold, alongside the
        /// separate per-field confidences from SetConfidences.
        /// </summary>
        private const int MinimumCharacterConfidence = 80;
        /// <summary>
        /// Shared by MicrMatch, MicrParse and ParseAccountAndCheckNumberAndTranscode; its working
        /// directory is the optional constructor path, which may be null.
        /// </summary>
        private X9Lib _x9Lib;

        public MicrParser(IElroRiaLogger logger = null, string x9LibWorkingPath = null)
        {
            _logger = Logger.Create(logger, AuditType.CaptureImages);
            _x9Lib = new X9Lib { WorkingDirectory = x9LibWorkingPath };
        }

        /// <summary>
        /// Copies the raw fields into a new MicrLineFields and adds the check number, account and
        /// transcode derived from aux on-us and on-us. When parsing fails or both inputs are blank,
        /// those three stay empty strings, so the result never carries null for them.
        /// </summary>
        public MicrLineFields ParseMicrFields(string auxOnUs, string epc, string routingNumber, string onUs,
            decimal amount, CurrencyType? currency = null)
        {
            var micrLine = new MicrLineFields()
            {
                AuxOnUs = auxOnUs,
                Epc = epc,
                RoutingNumber = routingNumber,
                OnUs = onUs,
                Amount = amount
            };

            var checkNumber = string.Empty;
            var account = string.Empty;
            var transcode = string.Empty;
            ParseAccountAndCheckNumberAndTranscode(auxOnUs, onUs, out checkNumber, out account, out transcode);

            micrLine.CheckNumber = checkNumber;
            micrLine.Account = account;
            micrLine.Transcode = transcode;
            micrLine.Currency = currency;

            return micrLine;
        }

        /// <summary>
        /// Returns true only when X9Lib reports success and corrected at least one character. A
        /// success with zero corrections, a library error or any exception returns false and leaves
        /// the item untouched. Exceptions, including the argument checks below, are logged and
        /// swallowed rather than rethrown.
        /// </summary>
        public bool CorrectMicr(Item item, bool performDuplicateDetection = true)
        {
            var success = false;

            try
            {
                // Validate we can perform the micr correction.
                if (item == null)
                {
                    throw new ArgumentNullException("item", "Item to micr correct must be specified (cannot be null).");
                }
                if (string.IsNullOrWhiteSpace(item.FrontImagePath))
                {
                    throw new ArgumentException("The front image must be specified in order to perform micr verify and correction.");
                }

                var imageReader = new ImageReaderWriter(null);
                var frontImageBytes = imageReader.ImageFileToBytes(item.FrontImagePath, System.IO.Path.GetPathRoot(item.FrontImagePath));

                var fieldsConfidence = SetConfidences(item);
                var micrFields = FromItem(item);

                // MicrMatch receives the item's current fields, their confidences, the character
                // threshold and the front image bytes together; the corrected fields come back in
                // result.CorrectedMicrFields.
                var result = _x9Lib.MicrMatch(micrFields, fieldsConfidence, MinimumCharacterConfidence, frontImageBytes);
                if (result.X9Result == MelsaRia.X9Lib.X9Result.Success)
                {
                    if (result.NumCorrected > 0)
                    {
                        // Only a success that changed something updates the item. Amount
                        // (converted with Convert.ToDecimal), aux on-us, EPC, on-us and routing
                        // are replaced. Check number, account and transcode are not re-derived
                        // here.
                        success = true;

                        // Log the corrected results.
                        LogResult(result, item);

                        // Update the item fields.
                        item.Amount = Convert.ToDecimal(result.CorrectedMicrFields.Amount);
                        item.AuxOnUs = result.CorrectedMicrFields.AuxOnUs;
                        item.Epc = result.CorrectedMicrFields.Epc;
                        item.OnUs = result.CorrectedMicrFields.OnUs;
                        item.RoutingNumber = result.CorrectedMicrFields.Routing;

                        // Duplicate detection runs after the fields are rewritten so it sees the
                        // corrected MICR.
                        if (performDuplicateDetection)
                        {
                            var duplicateChecker = new DuplicateItemChecker();
                            duplicateChecker.MarkDuplicates(item);
                        }
                    }
                }
                else
                {
                    _logger.LogErrorMessage(item.Id, AuditType.CaptureImages, $"Micr correction failed with error: {result.X9Result}");
                }

            }
            catch (Exception ex)
            {
                success = false;
                // item may be null here when the first check threw, so the id falls back to 0.
                _logger.LogErrorMessage(item?.Id ?? 0, AuditType.CaptureImages, $"Cannot perform micr correct on item.  Error details: {ex.Message}.");
            }

            return success;
        }

        /// <summary>
        /// Checks amount, routing, aux on-us, on-us and EPC in that order and stops at the first
        /// difference. A null amount on either side counts as 0, so null and 0 are equal. A string
        /// pair for which StringEx.BothNullOrEmpty is true is never a change. Aux on-us and on-us
        /// are compared after MicrSlashesAndDashes, while routing and EPC are compared exactly.
        /// </summary>
        public static bool IsMicrChanged(Item item, decimal? toAmount, string toRoutingNumber, string toAuxOnUs, string toOnUs, string toEpc)
        {
            if (item.Amount.GetValueOrDefault() != toAmount.GetValueOrDefault())
            {
                return true;
            }
            if (!StringEx.BothNullOrEmpty(item.RoutingNumber, toRoutingNumber) &&
                item.RoutingNumber != toRoutingNumber)
            {
                return true;
            }
            var originalAux = StringEx.MicrSlashesAndDashes(item.AuxOnUs);
            var editedAux = StringEx.MicrSlashesAndDashes(toAuxOnUs);
            if (!StringEx.BothNullOrEmpty(item.AuxOnUs, toAuxOnUs) && originalAux != editedAux)
            {
                return true;
            }
            var originalOnUs = StringEx.MicrSlashesAndDashes(item.OnUs);
            var editedOnUs = StringEx.MicrSlashesAndDashes(toOnUs);
            if (!StringEx.BothNullOrEmpty(item.OnUs, toOnUs) && originalOnUs != editedOnUs)
            {
                return true;
            }
            if (!StringEx.BothNullOrEmpty(item.Epc, toEpc) && item.Epc != toEpc)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Applies edited values field by field with the same comparison rules as IsMicrChanged. It
        /// also re-derives account and check number from the edited aux on-us and on-us and
        /// compares them with the stored ones. Any non-amount change resets the MICR focus, while
        /// an amount change resets only the amount focus. Duplicate detection runs once if anything
        /// changed and the flag allows it.
        /// </summary>
        public void UpdateMicrFields(Item item, decimal? toAmount, string toRoutingNumber, string toAuxOnUs, string toOnUs, string toEpc, bool performDuplicateDetection = true)
        {
            var anyChange = false;
            var amountChanged = false;

            var checkNumber = string.Empty;
            var account = string.Empty;
            var transcode = string.Empty;

            ParseAccountAndCheckNumberAndTranscode(toAuxOnUs, toOnUs, out checkNumber, out account, out transcode);

            if (!StringEx.BothNullOrEmpty(item.RoutingNumber, toRoutingNumber) && item.RoutingNumber != toRoutingNumber)
            {
                item.RoutingNumber = toRoutingNumber;
                anyChange = true;
            }
            if (!StringEx.BothNullOrEmpty(item.Account, account) && item.Account != account)
            {
                item.Account = account;
                anyChange = true;
            }
            if (!StringEx.BothNullOrEmpty(item.CheckNumber, checkNumber) && item.CheckNumber != checkNumber)
            {
                item.CheckNumber = checkNumber;
                anyChange = true;
            }
            var originalAux = StringEx.MicrSlashesAndDashes(item.AuxOnUs);
            var editedAux = StringEx.MicrSlashesAndDashes(toAuxOnUs);
            if (!StringEx.BothNullOrEmpty(item.AuxOnUs, toAuxOnUs) && originalAux != editedAux)
            {
                item.AuxOnUs = toAuxOnUs;
                anyChange = true;
            }
            // The stored and edited on-us values are both normalised before they are compared,
            // so a change in separators alone does not count as a change.
            if (!StringEx.BothNullOrEmpty(item.OnUs, toOnUs) &&
                StringEx.MicrSlashesAndDashes(item.OnUs) != StringEx.MicrSlashesAndDashes(toOnUs))
            {
                item.OnUs = toOnUs;
                anyChange = true;
            }
            // A null edited amount is stored as 0, not null. Example: stored 12.50 and toAmount
            // null gives 12.50 != 0, so Amount becomes 0 and amountChanged is set.
            if (item.Amount.GetValueOrDefault() != toAmount.GetValueOrDefault())
            {
                item.Amount = toAmount.GetValueOrDefault();
                amountChanged = true;
            }
            if (!StringEx.BothNullOrEmpty(item.Epc, toEpc) && item.Epc != toEpc)
            {
                item.Epc = toEpc;
                anyChange = true;
            }
            // Overwritten on every call without a change check, and never sets anyChange; when
            // parsing fails it becomes an empty string.
            item.Transcode = transcode;

            if (anyChange) 
            {
                item.ResetFocus(MicrFocus.No_Focus);
            }
            if (amountChanged)
            {
                item.ResetFocus(AmountFocus.No_Focus);
            }

            if ((anyChange || amountChanged) && performDuplicateDetection)
            {
                var duplicateChecker = new DuplicateItemChecker();
                duplicateChecker.MarkDuplicates(item);
            }
        }

        /// <summary>
        /// Two lines whose digits alone match are equal without parsing; for example "12/34" and
        /// "12-34" both reduce to "1234" and return true at once. Otherwise each line is parsed
        /// with its own translation. They are equal only if routing, on-us, aux on-us, EPC and
        /// amount strings all match.
        /// </summary>
        public bool AreMicrEqual(string micrLine1, string micrLine2, string translation1, string translation2)
        {
            if (micrLine1.RemoveNonNumeric() != micrLine2.RemoveNonNumeric())
            {
                var micr1 = ParseMicr(micrLine1, translation1);
                var micr2 = ParseMicr(micrLine2, translation2);

                if (micr1.Routing != micr2.Routing)
                {
                    return false;
                }
                if (micr1.OnUs != micr2.OnUs)
                {
                    return false;
                }
                if (micr1.AuxOnUs != micr2.AuxOnUs)
                {
                    return false;
                }
                if (micr1.Epc != micr2.Epc)
                {
                    return false;
                }
                if (micr1.Amount != micr2.Amount)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// The returned MicrFields is filled only when the line is not blank and X9Lib.MicrParse
        /// returns 0. Any other return code gives an unfilled object rather than an error, so
        /// callers cannot tell a failed parse from an empty line.
        /// </summary>
        public MicrFields ParseMicr(string micrLine, string translator = ConfigurationConstants.AmpLibMicrTranslation)
        {
            var micrFields = new MicrFields();
            string auxOnUs;
            string epc;
            string routing;
            string onUs;
            string amount;
            if (!string.IsNullOrWhiteSpace(micrLine) &&
                _x9Lib.MicrParse(micrLine, translator, out auxOnUs, out epc, out routing, out onUs, out amount) == 0)
            {
                micrFields.AuxOnUs = auxOnUs;
                micrFields.Epc = epc;
                micrFields.Routing = routing;
                micrFields.OnUs = onUs;
                micrFields.Amount = amount;
            }

            return micrFields;
        }

        /// <summary>
        /// Normalises both on-us fields with MicrSlashesAndDashes before handing them to X9Lib.
        /// Returns false with all three outputs empty when both inputs are blank; a single null
        /// input is treated as empty so the other can still be parsed. A nonzero library code
        /// clears check number and account but leaves transcode as the library set it. Exceptions
        /// are logged and give false.
        /// </summary>
        public bool ParseAccountAndCheckNumberAndTranscode(string auxOnUs, string onUs, out string checkNumber, out string account, out string transcode)
        {
            checkNumber = string.Empty;
            account = string.Empty;
            transcode = string.Empty;
            var success = false;
            if (string.IsNullOrWhiteSpace(auxOnUs) && string.IsNullOrWhiteSpace(onUs))
            {
                return success;
            }

            if (auxOnUs == null) auxOnUs = string.Empty;
            if (onUs == null) onUs = string.Empty;

            try
            {
                if (_x9Lib.ParseAccountCheckTrans(auxOnUs.MicrSlashesAndDashes(), onUs.MicrSlashesAndDashes(), out account, out checkNumber, out transcode) != 0)
                {
                    checkNumber = string.Empty;
                    account = string.Empty;
                }
                else
                {
                    // Only a successful parse trims check number and account; transcode is not
                    // trimmed.
                    checkNumber = checkNumber.Trim();
                    account = account.Trim();
                    success = true;
                }
            }
            catch (Exception ex)
            {
                ((ILogger)_logger).LogErrorMessage(ex, "X9 library parse account failed.");
            }

            return success;
        }

        /// <summary>
        /// Amount uses the nullable decimal's ToString, so a null amount becomes an empty string.
        /// </summary>
        private MicrFields FromItem(Item item)
        {
            return new MicrFields()
            {
                Amount = item.Amount.ToString(),
                AuxOnUs = item.AuxOnUs,
                Epc = item.Epc,
                OnUs = item.OnUs,
                Routing = item.RoutingNumber
            };
        }

        private void LogResult(MicrMatchResult result, Item item)
        {
            var logMessage = $"Micr Corrected Image: {item.FrontImagePath}  # asterisks: {result.NumAsterisks} # Corrected: {result.NumCorrected}.";
            _logger.LogInformationMessage(item, AuditType.CaptureImages, logMessage);
        }

        /// <summary>
        /// Each field gets a fixed nonzero confidence when the item has a value for it and 0
        /// otherwise. Amount counts only when greater than 0, and the strings only when not null or
        /// whitespace. EPC gets no confidence here.
        /// </summary>
        private MicrFieldsConfidence SetConfidences(Item item)
        {
            var amount = 0;
            var auxonus = 0;
            var onus = 0;
            var routing = 0;
            if (item.Amount.GetValueOrDefault() > 0)
            {
                amount = 90;
            }
            if (!string.IsNullOrWhiteSpace(item.AuxOnUs))
            {
                auxonus = 94;
            }
            if (!string.IsNullOrWhiteSpace(item.OnUs))
            {
                onus = 94;
            }
            if (!string.IsNullOrWhiteSpace(item.RoutingNumber))
            {
                routing = 94;
            }

            return new MicrFieldsConfidence()
            {
                Amount = amount,
                AuxOnUs = auxonus,
                OnUs = onus,
                Routing = routing
            };
        }
    }
}
