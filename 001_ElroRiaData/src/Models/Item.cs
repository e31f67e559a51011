/*
 * Holds one scanned item record, with its MICR fields, image paths, amounts, recognition results
 * and review flags, and supplies the helpers that load, check, export and filter such records.
 * Records are filled through the property setters or through SetPropertyValue from column-name and
 * text pairs, then checked by IsValid, which can also cut over-long fields in place. ToCsv then
 * writes them out, taking its header from reflection and its rows from WriteItemLine. The four
 * nullable focus integers are state shared by AddFocus, RemoveFocus, ResetFocus, IsFocusFlagSet
 * and the two review-reason texts. The static helpers take a List<Item> and filter, group or
 * project it without changing the items.
 */
using System;
using System.Data.SqlTypes;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Types;
using System.ComponentModel;
using System.IO;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Instances are mutable, and several members write back to them. IsValid overwrites
    /// ErrorMessage and, with truncate set, can shorten fields. The focus methods rewrite the focus
    /// integers. Callers should not expect IsValid to be free of side effects.
    /// </summary>
    public class Item
    {
        /// <summary>
        /// IsValid applies this limit to the front, rear, input and extract image paths, and also
        /// to MicrLine, ScannerMicrLine and VerifyMicrLine, not only to paths. All other string
        /// limits in IsValid are literal numbers written next to each check.
        /// </summary>
        public const int PathLengthMax = 250;

        public Int64 Id { get; set; }
        public Int64? SectionId { get; set; }
        [ExcludeProperty]
        public string ItemIdentifier { get; set; }
        public Int64? BatchId { get; set; }
        [Description("Check Date")]
        public DateTime? ItemDate { get; set; }
        [Description("Check Date Confidence")]
        public int? ItemDateConf { get; set; }
        public DateTime? DateAdded { get; set; }
        [Description("Check Sequence#")]
        public Int64? Sequence { get; set; }
        public string FrontImagePath { get; set; }
        public int? FrontImageIndex { get; set; }
        public string RearImagePath { get; set; }
        public int? RearImageIndex { get; set; }
        public string MicrLine { get; set; }
        public string ScannerMicrLine { get; set; }
        [Description("Check Amount")]
        public decimal? Amount { get; set; }
        [Description("Routing #")]
        public string RoutingNumber { get; set; }
        [Description("Account #")]
        public string Account { get; set; }
        [Description("Check #")]
        public string CheckNumber { get; set; }
        [Description("Aux OnUs")]
        public string AuxOnUs { get; set; }
        [Description("OnUs")]
        public string OnUs { get; set; }
        [Description("EPC")]
        public string Epc { get; set; }
        public int? ItemType { get; set; }
        /// <summary>
        /// This is a straight cast of the stored integer, so a number with no named ItemType member
        /// still comes back as an enum value rather than null. Only a null ItemType gives null.
        /// </summary>
        public ItemType? ItemTypeName
        {
            get
            {
                if (ItemType == null)
                {
                    return null;
                }
                return ((ItemType)ItemType);
            }
        }
        public int? ItemStatus { get; set; }
        public int? ItemStatusReason { get; set; }
        [Description("Branch")]
        public string Branch { get; set; }
        [Description("Payee")]
        public string PayeeName { get; set; }
        [Description("Payor")]
        public string PayorName { get; set; }
        [Description("Amount Focus")]
        public int? AmountFocus { get; set; }
        [Description("Image Focus")]
        public int? ImageFocus { get; set; }
        [Description("Micr Focus")]
        public int? MicrFocus { get; set; }
        [Description("Error Focus")]
        public int? ErrorFocus { get; set; }
        [Description("Payee Account #")]
        public string PayeeAccount { get; set; }
        public Int64? CouponItemId { get; set; }
        public string InputFrontImagePath { get; set; }
        public string InputRearImagePath { get; set; }
        [ExcludeProperty]
        public string FrontImageExtractPath { get; set; }
        [ExcludeProperty]
        public string RearImageExtractPath { get; set; }
        /// <summary>
        /// This is computed from FrontImagePath through FormatGrayImage on every read and is never
        /// stored, so changing FrontImagePath changes it at once.
        /// </summary>
        [ExcludeProperty]
        public string FrontGrayImagePath => FormatGrayImage(FrontImagePath);

        [ExcludeProperty]
        public string RearGrayImagePath => FormatGrayImage(RearImagePath);

        [ExcludeProperty]
        public Int64? DepositAccountId { get; set; }
        [ExcludeProperty]
        [Description("Deposit Account #")]
        public string DepositAccount { get; set; }
       [ExcludeProperty]
        [Description("Customer Identifier")]
        public string CustomerIdentifier { get; set; }
        [ExcludeProperty]
        [Description("Check Type Name")]
        public string CheckTypeName { get; set; }
        [Description("Custom Reference #")]
        public string CustomReference { get; set; }
        [ExcludeProperty]
        public Int64? TransactionId { get; set; }
        [ExcludeProperty]
        public CashEquivalentType? CashEquivalent { get; set; }
        [ExcludeProperty]
        public bool? IsForeign { get; set; }
        [ExcludeProperty]
        public bool? IsSendBack { get; set; }
        [ExcludeProperty]
        public string CustomString1 { get; set; }
        [ExcludeProperty]
        public string CustomString2 { get; set; }
        [ExcludeProperty]
        public string CustomString3 { get; set; }
        [ExcludeProperty]
        public string CustomString4 { get; set; }
        [ExcludeProperty]
        public decimal? CustomAmount1 { get; set; }
        [ExcludeProperty]
        public decimal? CustomAmount2 { get; set; }
        [ExcludeProperty]
        public bool? CustomBool1 { get; set; }
        [ExcludeProperty]
        public bool? CustomBool2 { get; set; }
        [ExcludeProperty]
        public Int64? CustomInteger1 { get; set; }
        [ExcludeProperty]
        public Int64? CustomInteger2 { get; set; }
        [ExcludeProperty]
        public DateTime? CustomDateTime1 { get; set; }
        [ExcludeProperty]
        public DateTime? CustomDateTime2 { get; set; }
        [ExcludeProperty]
        public string ReviewReasonText
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                int count = 0;
                // A lifted comparison of a null int? with 0 is false, so a focus that is null,
                // zero or negative adds nothing. IsFocusFlagSet counts a negative value as set, so
                // the two members can disagree on negatives.
                if (ImageFocus > 0)
                {
                    sb.Append(((ImageFocus)ImageFocus).ToString().InsertSpacesBeforeCaps());
                    count++;
                }
                if (MicrFocus > 0)
                {
                    // The count makes a comma appear only between entries. With ImageFocus null,
                    // MicrFocus 2 and AmountFocus 4, the result is the MicrFocus name, a comma,
                    // then the AmountFocus name, with no leading or trailing comma.
                    if (count > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(((MicrFocus)MicrFocus).ToString().InsertSpacesBeforeCaps());
                    count++;
                }
                if (AmountFocus > 0)
                {
                    if (count > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(((AmountFocus)AmountFocus).ToString().InsertSpacesBeforeCaps());
                    count++;
                }
                if (ErrorFocus > 0)
                {
                    if (count > 0)
                    {
                        sb.Append(",");
                    }
                    // The count is not raised after the error entry because no entry follows it. A
                    // new focus added after this one would need the increment restored here, or
                    // its comma would be missing.
                    sb.Append(((ErrorFocus)ErrorFocus).ToString().InsertSpacesBeforeCaps());
                }
                return sb.ToString();
            }
        }
        [ExcludeProperty]
        public string ReviewReasonTextDescriptive
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                if (ImageFocus > 0)
                {
                    sb.Append(((ImageFocus)ImageFocus).Description());
                }
                if (MicrFocus > 0)
                {
                    sb.Append(((MicrFocus)MicrFocus).Description());
                }
                if (AmountFocus > 0)
                {
                    sb.Append(((AmountFocus)AmountFocus).Description());
                }
                if (ErrorFocus > 0)
                {
                    sb.Append(((ErrorFocus)ErrorFocus).Description());
                }
                return sb.ToString();
            }
        }
        [ExcludeProperty]
        public string BestFrontImagePath(string alternativeImagePath)
        {
            return BestImageUrl(FrontImagePath, alternativeImagePath);
        }
        [ExcludeProperty]
        public string BestRearImagePath(string alternativeImagePath)
        {
            return BestImageUrl(RearImagePath, alternativeImagePath);
        }
        /// <summary>
        /// Unlike most fields here, these confidence values are non-nullable ints, so a record that
        /// never set them holds 0. In the CSV they appear as 0, never as an empty cell.
        /// </summary>
        public int AmpLibMicrLineConf { get; set; }
        public bool? AmpLibMicrOk { get; set; }
        public bool? AmpLibImagesOk { get; set; }
        public bool? AmpLibImagesTooDark { get; set; }
        public bool? AmpLibImagesTooLight { get; set; }
        public bool? AmpLibImagesNotSize { get; set; }
        public bool? AmpLibImageRearMissing { get; set; }
        public bool? AmpLibImageFrontMissing { get; set; }
        public Int64? DuplicateId { get; set; }
        public DateTime? ReviewDateTime { get; set; }
        public string VerifyMicrLine { get; set; }
        public int VerifyMicrLineConf { get; set; }
        public decimal? CAR { get; set; }
        public int CARConf { get; set; }
        public decimal? LAR { get; set; }
        public int LARConf { get; set; }
        public string Serial { get; set; }
        public int SerialConf { get; set; }
        public bool? SignatureExists { get; set; }
        public int SignatureExistsConf { get; set; }
        public int PayeeNameConf { get; set; }
        public int PayorNameConf { get; set; }
        public int? ReviewUserId { get; set; }
        public string ErrorMessage { get; set; }
        [ExcludeProperty]
        public ItemContext Context { get; set; }
        public int? LastAccessUserId { get; set; }
        [ExcludeProperty]
        public Int64? FileId { get; set; }
        [Description("Currency Type")]
        public CurrencyType? Currency { get; set; }

        [ExcludeProperty]
        public string CurrencyText => Currency != null ? Currency.GetValueOrDefault(CurrencyType.CAD).ToString() : null;

        [Description("Check Transcode")]
        public string Transcode { get; set; }

        [Description("Item Needs Rescan. ItemStatusReason = ItemWasRescanned. Item is rejected.")]
        [ExcludeProperty]
        public bool NeedsRescan
        {
            get
            {
                if (ItemStatusReason.GetValueOrDefault() != (int)(Types.ItemStatusReason.ItemWasRescanned))
                {
                    return false;
                }
                return true;
            }
        }

        [ExcludeProperty]
        public bool IsCanadianRoutingNumber
        {
            get
            {
                bool isCaRtn = false;
                try
                {
                    isCaRtn = RoutingNumber != null && RoutingNumber.Contains("-") && RoutingNumber.Length == 9;
                }
                catch
                {
                }
                return isCaRtn;
            }
        }

        [ExcludeProperty]
        public string CanadianBranchCode
        {
            get
            {
                try
                {
                    return IsCanadianRoutingNumber ? RoutingNumber.Left(5) : null;
                }
                catch
                {
                    return null;
                }
            }
        }

        [ExcludeProperty]
        public string CanadianBankCode
        {
            get
            {
                try
                {
                    return IsCanadianRoutingNumber ? RoutingNumber.Right(3) : null;
                }
                catch
                {
                    return null;
                }
            }
        }

        [ExcludeProperty]
        public string AccountDisplay
        {
            get
            {
                try
                {
                    return Account? .Replace('D', '-').Replace('d', '-');
                }
                catch
                {
                }
                return null;
            }
        }
        [ExcludeProperty]
        public string CheckNumberDisplay
        {
            get
            {
                try
                {
                    return CheckNumber?.Replace('D', '-').Replace('d', '-');
                }
                catch
                {
                }
                return null;
            }
        }

        public Item()
        {
        }

        /// <summary>
        /// Checks every length-limited field against its column limit and also checks the
        /// cash-equivalent type. It returns false if any check fails. There is no early exit, so
        /// one call gathers every problem into ErrorMessage. With truncate set, over-long fields
        /// are cut in place, but the method still returns false for that call. A second call on the
        /// now-cut fields is needed to get true.
        /// </summary>
        public bool IsValid(bool truncate = false)
        {
            bool isValid = true;
            // The message is cleared on every call, so it holds only the problems found by the
            // latest validation. Messages from earlier calls are not kept.
            ErrorMessage = string.Empty;
            // Null, empty and whitespace-only values are skipped even when they are long. The
            // message is built before the value is cut, so ErrorMessage keeps the full original
            // text.
            if (!string.IsNullOrWhiteSpace(FrontImagePath) && FrontImagePath.Length > PathLengthMax)
            {
                // Messages are joined with no separator. A record with both a long front path and
                // a long rear path gets the two sentences run together, one straight after the
                // other.
                ErrorMessage += $"Front image path too long. {FrontImagePath}";
                if (truncate)
                {
                    FrontImagePath = FrontImagePath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(RearImagePath) && RearImagePath.Length > PathLengthMax)
            {
                ErrorMessage += $"Rear image path too long. {RearImagePath}";
                if (truncate)
                {
                    RearImagePath = RearImagePath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(MicrLine) && MicrLine.Length > PathLengthMax)
            {
                ErrorMessage += $"Micr line too long. {MicrLine}";
                if (truncate)
                {
                    MicrLine = MicrLine.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(ScannerMicrLine) && ScannerMicrLine.Length > PathLengthMax)
            {
                ErrorMessage += $"Scanner micr line too long. {ScannerMicrLine}";
                if (truncate)
                {
                    ScannerMicrLine = ScannerMicrLine.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(RoutingNumber) && RoutingNumber.Length > 50)
            {
                ErrorMessage += $"RT too long. {RoutingNumber}";
                if (truncate)
                {
                    RoutingNumber = RoutingNumber.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(Account) && Account.Length > 50)
            {
                ErrorMessage += $"Account too long. {Account}";
                if (truncate)
                {
                    Account = Account.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(CheckNumber) && CheckNumber.Length > 50)
            {
                ErrorMessage += $"Check# too long. {CheckNumber}";
                if (truncate)
                {
                    CheckNumber = CheckNumber.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(AuxOnUs) && AuxOnUs.Length > 50)
            {
                ErrorMessage += $"Auxonus too long. {AuxOnUs}";
                if (truncate)
                {
                    AuxOnUs = AuxOnUs.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(OnUs) && OnUs.Length > 50)
            {
                ErrorMessage += $"Onus too long. {OnUs}";
                if (truncate)
                {
                    OnUs = OnUs.Truncate(50);
                }
                isValid = false;
            }

            // EPC has the tightest code limit at 25 characters, compared with 50 for the other
            // MICR sub-fields. A 26-character EPC fails this check.
            if (!string.IsNullOrWhiteSpace(Epc) && Epc.Length > 25)
            {
                ErrorMessage += $"Epc too long. {Epc}";
                if (truncate)
                {
                    Epc = Epc.Truncate(25);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(Branch) && Branch.Length > 50)
            {
                ErrorMessage += $"Branch too long. {Branch}";
                if (truncate)
                {
                    Branch = Branch.Truncate(50);
                }
                isValid = false;
            }

            // Payee and payor names allow 150 characters. Under truncate, a 160-character name
            // becomes its Truncate(150) result, and the message still holds all 160 characters.
            if (!string.IsNullOrWhiteSpace(PayeeName) && PayeeName.Length > 150)
            {
                ErrorMessage += $"Payee name too long. {PayeeName}";
                if (truncate)
                {
                    PayeeName = PayeeName.Truncate(150);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(PayeeAccount) && PayeeAccount.Length > 50)
            {
                ErrorMessage += $"Payee account too long. {PayeeAccount}";
                if (truncate)
                {
                    PayeeAccount = PayeeAccount.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(PayorName) && PayorName.Length > 150)
            {
                ErrorMessage += $"Payor name too long. {PayorName}";
                if (truncate)
                {
                    PayorName = PayorName.Truncate(150);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(InputFrontImagePath) && InputFrontImagePath.Length > PathLengthMax)
            {
                ErrorMessage += $"Input Front image path too long. {InputFrontImagePath}";
                if (truncate)
                {
                    InputFrontImagePath = InputFrontImagePath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(InputRearImagePath) && InputRearImagePath.Length > PathLengthMax)
            {
                ErrorMessage += $"Input Rear image path too long. {InputRearImagePath}";
                if (truncate)
                {
                    InputRearImagePath = InputRearImagePath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(CustomReference) && CustomReference.Length > 50)
            {
                ErrorMessage += $"Custom reference too long. {CustomReference}";
                if (truncate)
                {
                    CustomReference = CustomReference.Truncate(50);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(ItemIdentifier) && ItemIdentifier.Length > 36)
            {
                ErrorMessage += $"Item Identifier too long. {ItemIdentifier}";
                if (truncate)
                {
                    ItemIdentifier = ItemIdentifier.Truncate(36);
                }
                isValid = false;
            }

            // The cash-equivalent check can only fail and report. It has no truncate path, so an
            // invalid type stays on the record whatever truncate is set to.
            if (CashEquivalent != null)
            {
                if (!CashEquivalentTypes.IsValid(CashEquivalent.GetValueOrDefault()))
                {
                    ErrorMessage += $"Cash equivalent type {CashEquivalent.GetValueOrDefault()} is not valid.";
                    isValid = false;
                }
            }

            if (!string.IsNullOrWhiteSpace(FrontImageExtractPath) && FrontImageExtractPath.Length > PathLengthMax)
            {
                ErrorMessage += $"Front image extract path too long. {FrontImageExtractPath}";
                if (truncate)
                {
                    FrontImageExtractPath = FrontImageExtractPath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(RearImageExtractPath) && RearImageExtractPath.Length > PathLengthMax)
            {
                ErrorMessage += $"Rear image extract path too long. {RearImageExtractPath}";
                if (truncate)
                {
                    RearImageExtractPath = RearImageExtractPath.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(VerifyMicrLine) && VerifyMicrLine.Length > PathLengthMax)
            {
                ErrorMessage += $"Verify Micr line too long. {VerifyMicrLine}";
                if (truncate)
                {
                    VerifyMicrLine = VerifyMicrLine.Truncate(PathLengthMax);
                }
                isValid = false;
            }

            // Serial allows 30 characters and Transcode allows 10. These are the smallest string
            // limits in this method.
            if (!string.IsNullOrWhiteSpace(Serial) && Serial.Length > 30)
            {
                ErrorMessage += $"Serial too long. {Serial}";
                if (truncate)
                {
                    Serial = Serial.Truncate(30);
                }
                isValid = false;
            }

            if (!string.IsNullOrWhiteSpace(Transcode) && Transcode.Length > 10)
            {
                ErrorMessage += $"Transcode too long. {Transcode}";
                if (truncate)
                {
                    Transcode = Transcode.Truncate(10);
                }
                isValid = false;
            }

            // The four custom strings go through the shared helper with a 256-character limit.
            // Each result is assigned back, because the helper cannot change the property itself.
            CustomString1 = ValidateStringField(truncate, 256, nameof(CustomString1), CustomString1, ref isValid);
            CustomString2 = ValidateStringField(truncate, 256, nameof(CustomString2), CustomString2, ref isValid);
            CustomString3 = ValidateStringField(truncate, 256, nameof(CustomString3), CustomString3, ref isValid);
            CustomString4 = ValidateStringField(truncate, 256, nameof(CustomString4), CustomString4, ref isValid);

            return isValid;
        }

        /// <summary>
        /// Returns the value unchanged unless it is over len and truncate is set. In that case it
        /// returns the Truncate result instead. Through the ref it can only turn isValid to false,
        /// never back to true, so failures found earlier in IsValid are kept.
        /// </summary>
        private string ValidateStringField(bool truncate, int len, string name, string value, ref bool isValid)
        {
            var retValue = value;
            if (!string.IsNullOrWhiteSpace(value) && value.Length > len)
            {
                ErrorMessage += $"{name} too long. {value}";
                if (truncate)
                {
                    retValue = value.Truncate(len);
                }
                isValid = false;
            }

            return retValue;
        }

        /// <summary>
        /// Sets one property from text, keyed by a name that must match the property name exactly,
        /// including case. Names not listed here are ignored without any error. For numeric and
        /// date fields, text that fails to parse leaves the current value as it is. It does not set
        /// the field to null.
        /// </summary>
        public void SetPropertyValue(string tableColumnName, string value)
        {
            switch (tableColumnName)
            {
                case nameof(ItemDate):
                    // DateTime.TryParse uses the current culture, so the same date text can parse
                    // differently, or not at all, on machines with different regional settings.
                    if (DateTime.TryParse(value, out DateTime ItemDateValue)) { ItemDate = ItemDateValue; }
                    break;
                case nameof(ItemDateConf):
                    int ItemDateConfValue = 0;
                    if (int.TryParse(value, out ItemDateConfValue)) { ItemDateConf = ItemDateConfValue; }
                    break;
                case nameof(DateAdded):
                    if (DateTime.TryParse(value, out DateTime DateAddedValue)) { DateAdded = DateAddedValue; }
                    break;
                case nameof(Sequence):
                    if (long.TryParse(value, out long SequenceValue)) { Sequence = SequenceValue; }
                    break;
                case nameof(FrontImagePath):
                    FrontImagePath = value;
                    break;
                case nameof(FrontImageIndex):
                    if (int.TryParse(value, out int FrontImageIndexValue)) { FrontImageIndex = FrontImageIndexValue; }
                    break;
                case nameof(RearImagePath):
                    RearImagePath = value;
                    break;
                case nameof(RearImageIndex):
                    if (int.TryParse(value, out int RearImageIndexValue)) { RearImageIndex = RearImageIndexValue; }
                    break;
                case nameof(MicrLine):
                    MicrLine = value;
                    break;
                case nameof(ScannerMicrLine):
                    ScannerMicrLine = value;
                    break;
                case nameof(Amount):
                    // The dollar sign is stripped before parsing. Under a culture with comma
                    // grouping, "$1,234.50" becomes "1,234.50" and then 1234.50. Because the code
                    // calls Replace on the value, it must be non-null for this key.
                    value = value.Replace("$", string.Empty);
                    if (decimal.TryParse(value, out decimal AmountValue)) { Amount = AmountValue; }
                    break;
                case nameof(RoutingNumber):
                    RoutingNumber = value;
                    break;
                case nameof(Account):
                    Account = value;
                    break;
                case nameof(CheckNumber):
                    CheckNumber = value;
                    break;
                case nameof(AuxOnUs):
                    AuxOnUs = value;
                    break;
                case nameof(OnUs):
                    OnUs = value;
                    break;
                case nameof(Epc):
                    Epc = value;
                    break;
                case nameof(ItemType):
                    if (int.TryParse(value, out int ItemTypeValue)) { ItemType = ItemTypeValue; }
                    break;
                case nameof(ItemStatus):
                    if (int.TryParse(value, out int ItemStatusValue)) { ItemStatus = ItemStatusValue; }
                    break;
                case nameof(Branch):
                    Branch = value;
                    break;
                case nameof(PayeeName):
                    PayeeName = value;
                    break;
                case nameof(PayorName):
                    PayorName = value;
                    break;
                case nameof(BatchId):
                    if (int.TryParse(value, out int BatchIdValue)) { BatchId = BatchIdValue; }
                    break;
                case nameof(Id):
                    if (long.TryParse(value, out long idValue)) { Id = idValue; }
                    break;
                case nameof(CouponItemId):
                    if (int.TryParse(value, out int CouponItemIdValue)) { CouponItemId = CouponItemIdValue; }
                    break;
                case nameof(InputFrontImagePath):
                    InputFrontImagePath = value;
                    break;
                case nameof(InputRearImagePath):
                    InputRearImagePath = value;
                    break;
                case nameof(PayeeAccount):
                    PayeeAccount = value;
                    break;
                case nameof(DepositAccountId):
                    if (int.TryParse(value, out int DepositAccountIdValue)) { DepositAccountId = DepositAccountIdValue; }
                    break;
                case nameof(DepositAccount):
                    DepositAccount = value;
                    break;
                case nameof(CustomerIdentifier):
                    CustomerIdentifier = value;
                    break;
                case nameof(CheckTypeName):
                    CheckTypeName = value;
                    break;
                case nameof(ItemIdentifier):
                    ItemIdentifier = value;
                    break;
                case nameof(CustomReference):
                    CustomReference = value;
                    break;
                // This key is the literal "CashEquivalentType", not the property name
                // CashEquivalent. Callers must pass that exact string. The parsed integer is cast
                // to the enum without any range check here, and IsValid is where an invalid type
                // gets reported.
                case "CashEquivalentType":
                    if (int.TryParse(value, out int CashEquivalentValue)) { CashEquivalent = ((CashEquivalentType)CashEquivalentValue); }
                    break;
                case nameof(IsForeign):
                    // Any recognised key first resets the flag to false, and it becomes true only
                    // for text that trims to "1" or lower-cases to "true". So "  1 " gives true,
                    // while " true", with its untrimmed space, gives false. The value must be
                    // non-null.
                    IsForeign = false;
                    if (value.Trim() == "1" || value.ToLower() == "true") { IsForeign = true; }
                    break;
                case nameof(IsSendBack):
                    // Follows the same parsing rule as IsForeign: reset to false first, then true
                    // only for "1" after trimming or "true" in any case without surrounding
                    // spaces.
                    IsSendBack = false;
                    if (value.Trim() == "1" || value.ToLower() == "true") { IsSendBack = true; }
                    break;
                case nameof(Currency):
                    if (int.TryParse(value, out int CurrencyValue)) { Currency = ((CurrencyType)CurrencyValue); }
                    break;
            }
        }

        /// <summary>
        /// Treats null as 0 and returns true for any nonzero focus, negatives included. It checks
        /// in the order image, MICR, amount, error and stops at the first one that is set.
        /// </summary>
        public bool IsFocusFlagSet()
        {
            if (ImageFocus.GetValueOrDefault(0) != 0)
            {
                return true;
            }
            if (MicrFocus.GetValueOrDefault(0) != 0)
            {
                return true;
            }
            if (AmountFocus.GetValueOrDefault(0) != 0)
            {
                return true;
            }
            if (ErrorFocus.GetValueOrDefault(0) != 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Picks the focus field by comparing typeof(T) with the four focus enum types. Any other T
        /// changes nothing. The cast through object is needed to turn the generic T into the
        /// specific enum.
        /// </summary>
        public void AddFocus<T>(T focus)
        {
            if (typeof(T) == typeof(ErrorFocus))
            {
                if (ErrorFocus != null)
                {
                    // A focus that is already present is not added again, so repeated calls with
                    // the same value leave the field unchanged. Merging is done by the enum's
                    // Contains and Add helpers.
                    if (!((ErrorFocus)ErrorFocus).Contains((ErrorFocus)(object)focus))
                    {
                        ErrorFocus = (int)((ErrorFocus)ErrorFocus).Add((ErrorFocus)(object)focus);
                    }
                }
                else
                {
                    // When the field is still null, it simply takes the integer value of the given
                    // focus. There is nothing to merge with yet.
                    ErrorFocus = Convert.ToInt32((ErrorFocus)(object)focus);
                }
            }
            else if (typeof(T) == typeof(ImageFocus))
            {
                if (ImageFocus != null)
                {
                    if (!((ImageFocus)ImageFocus).Contains((ImageFocus)(object)focus))
                    {
                        ImageFocus = (int)((ImageFocus)ImageFocus).Add((ImageFocus)(object)focus);
                    }
                }
                else
                {
                    ImageFocus = Convert.ToInt32((ImageFocus)(object)focus);
                }
            }
            else if (typeof(T) == typeof(MicrFocus))
            {
                if (MicrFocus != null)
                {
                    if (!((MicrFocus)MicrFocus).Contains((MicrFocus)(object)focus))
                    {
                        MicrFocus = (int)((MicrFocus)MicrFocus).Add((MicrFocus)(object)focus);
                    }
                }
                else
                {
                    MicrFocus = Convert.ToInt32((MicrFocus)(object)focus);
                }
            }
            else if (typeof(T) == typeof(AmountFocus))
            {
                if (AmountFocus != null)
                {
                    if (!((AmountFocus)AmountFocus).Contains((AmountFocus)(object)focus))
                    {
                        AmountFocus = (int)((AmountFocus)AmountFocus).Add((AmountFocus)(object)focus);
                    }
                }
                else
                {
                    AmountFocus = Convert.ToInt32((AmountFocus)(object)focus);
                }
            }
        }

        /// <summary>
        /// Overwrites the chosen focus field with the given value and drops whatever it held
        /// before. AddFocus, by contrast, merges. Passing a zero-valued member clears the field.
        /// </summary>
        public void ResetFocus<T>(T focus)
        {
            if (typeof(T) == typeof(ErrorFocus))
            {
                ErrorFocus = Convert.ToInt32((ErrorFocus)(object)focus);
            }
            else if (typeof(T) == typeof(ImageFocus))
            {
                ImageFocus = Convert.ToInt32((ImageFocus)(object)focus);
            }
            else if (typeof(T) == typeof(MicrFocus))
            {
                MicrFocus = Convert.ToInt32((MicrFocus)(object)focus);
            }
            else if (typeof(T) == typeof(AmountFocus))
            {
                AmountFocus = Convert.ToInt32((AmountFocus)(object)focus);
            }
        }

        /// <summary>
        /// Removes the given focus from the matching field only when the field contains it. Like
        /// AddFocus, it dispatches on typeof(T) and ignores any other type.
        /// </summary>
        public void RemoveFocus<T>(T focus)
        {
            if (typeof(T) == typeof(ErrorFocus))
            {
                if (ErrorFocus != null)
                {
                    if (((ErrorFocus)ErrorFocus).Contains((ErrorFocus)(object)focus))
                    {
                        ErrorFocus = (int)((ErrorFocus)ErrorFocus).Remove((ErrorFocus)(object)focus);
                    }
                }
                // After this step the field is never null, so a later AddFocus takes its merge
                // branch rather than its assign branch. A null field becomes 0 even when there was
                // nothing to remove.
                if (ErrorFocus == null)
                {
                    ErrorFocus = 0;
                }
            }
            else if (typeof(T) == typeof(ImageFocus))
            {
                if (ImageFocus != null)
                {
                    if (((ImageFocus)ImageFocus).Contains((ImageFocus)(object)focus))
                    {
                        ImageFocus = (int)((ImageFocus)ImageFocus).Remove((ImageFocus)(object)focus);
                    }
                }
                if (ImageFocus == null)
                {
                    ImageFocus = 0;
                }
            }
            else if (typeof(T) == typeof(MicrFocus))
            {
                if (MicrFocus != null)
                {
                    if (((MicrFocus)MicrFocus).Contains((MicrFocus)(object)focus))
                    {
                        MicrFocus = (int)((MicrFocus)MicrFocus).Remove((MicrFocus)(object)focus);
                    }
                }
                if (MicrFocus == null)
                {
                    MicrFocus = 0;
                }
            }
            else if (typeof(T) == typeof(AmountFocus))
            {
                if (AmountFocus != null)
                {
                    if (((AmountFocus)AmountFocus).Contains((AmountFocus)(object)focus))
                    {
                        AmountFocus = (int)((AmountFocus)AmountFocus).Remove((AmountFocus)(object)focus);
                    }
                }
                if (AmountFocus == null)
                {
                    AmountFocus = 0;
                }
            }
        }

        /// <summary>
        /// Passing true always sets the reason to ItemWasRescanned. Passing false changes the
        /// reason only when it is currently ItemWasRescanned, moving it to ErrorFocusReset. Any
        /// other reason, including null, is left alone.
        /// </summary>
        public void SetItemAsNeedsRescan(bool needsRescan)
        {
            if (needsRescan)
            {
                ItemStatusReason = (int)(Types.ItemStatusReason.ItemWasRescanned);
            }
            else
            {
                if (ItemStatusReason.GetValueOrDefault() == (int)(Types.ItemStatusReason.ItemWasRescanned))
                {
                    ItemStatusReason = (int)(Types.ItemStatusReason.ErrorFocusReset);
                }
            }
        }

        /// <summary>
        /// Writes an optional header line, then one line per item through WriteItemLine. The header
        /// comes from reflection through GetFilteredProperties, while the rows follow the fixed
        /// list in WriteItemLine. The columns therefore line up only while those two sources agree,
        /// and adding or removing a column needs both kept in step.
        /// </summary>
        public static StringBuilder ToCsv(List<Item> itemList, bool writeHeader)
        {
            StringBuilder sb = new StringBuilder();
            if (writeHeader)
            {
                foreach (var pi in typeof(Item).GetFilteredProperties())
                {
                    // A property named "Item" is expanded into the full property-name list from
                    // GetPropertyNames instead of being written as one column name.
                    if (pi.Name == "Item")
                    {
                        sb.Append(GetPropertyNames());
                    }
                    else
                    {
                        // Every header name is followed by a comma, including the last one, so the
                        // header line ends in a trailing comma before the line break.
                        sb.Append(pi.Name + ",");
                    }
                }

                sb.AppendLine();
            }

            foreach (Item item in itemList)
            {
                WriteItemLine(sb, item);
            }
            return sb;
        }

        /// <summary>
        /// Normalises a routing number. Null, empty and whitespace-only input is returned
        /// unchanged. Otherwise every 'A' is removed, 'B' and 'C' become '*', and 'D' becomes '-'.
        /// All the matches are case-sensitive.
        /// </summary>
        public static string ReplaceRoutingNumberCharacters(string routingNumber)
        {
            if (string.IsNullOrWhiteSpace(routingNumber))
            {
                return routingNumber;
            }
            // For example, "A12345D678A" becomes "12345-678". Slashes are trimmed before
            // whitespace, so " /123/ " keeps its slashes and comes out as "/123/".
            return routingNumber.Replace("A", string.Empty)
                .Replace('C', '*')
                .Replace('B', '*')
                .Replace('D', '-')
                .Trim('/')
                .Trim();
        }

        /// <summary>
        /// Lists the names from GetFilteredProperties, each followed by a comma. The returned text
        /// therefore ends with a comma, and an empty property set gives an empty string.
        /// </summary>
        public static string GetPropertyNames()
        {
            StringBuilder sb = new StringBuilder();
            foreach (var pi in typeof(Item).GetFilteredProperties())
            {
                sb.Append(pi.Name + ",");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Counts the items whose status is WaitingForReview. A null status counts as 0, so it
        /// matches only if that status member also has the value 0.
        /// </summary>
        public static int GetExceptionItemCount(List<Item> itemList)
        {
            return itemList.Count(i => i.ItemStatus.GetValueOrDefault() == Convert.ToInt32(Types.ItemStatus.WaitingForReview));
        }

        /// <summary>
        /// Keeps the items whose status equals the given one and preserves their order. A null
        /// status compares as 0.
        /// </summary>
        public static List<Item> GetByStatus(List<Item> itemList, ItemStatus itemStatus)
        {
            return itemList.Where(i => i.ItemStatus.GetValueOrDefault() == (int)itemStatus).ToList();
        }

        public static List<Int64> GetItemIdListByStatus(List<Item> itemList, ItemStatus itemStatus)
        {
            List<Item> filteredList = GetByStatus(itemList, itemStatus);
            List<Int64> returnList = new List<long>();
            foreach (Item item in filteredList)
            {
                returnList.Add(item.Id);
            }

            return returnList;
        }

        /// <summary>
        /// Groups items by batch. Items with a null BatchId fall under key 0, together with any
        /// items whose batch really is 0.
        /// </summary>
        public static Dictionary<Int64, List<Item>> GetItemsByBatch(List<Item> itemList)
        {
            return itemList.GroupBy(x => x.BatchId.GetValueOrDefault())
                .ToDictionary(x => x.Key, x => x.ToList());
        }

        /// <summary>
        /// Indexes coupon items by Id. ToDictionary throws an ArgumentException if two coupons
        /// share an Id.
        /// </summary>
        public static Dictionary<Int64, Item> GetCouponsById(List<Item> itemList)
        {
            return GetByItemType(itemList, Types.ItemType.Coupon).ToDictionary(x => x.Id);
        }

        public static List<Item> GetByItemType(List<Item> itemList, ItemType itemType)
        {
            return itemList.Where(i => i.ItemType.GetValueOrDefault() == (int)itemType).ToList();
        }

        /// <summary>
        /// Never returns null. A null or empty input list gives a new empty list, and otherwise the
        /// Ids come back in list order.
        /// </summary>
        public static List<Int64> ToItemIdList(List<Item> itemList)
        {
            List<long> itemIdList = new List<long>();

            if (itemList != null && itemList.Count > 0)
            {
                itemIdList = itemList.Select(i => i.Id).ToList();
            }

            return itemIdList;
        }

        /// <summary>
        /// Writes one CSV row in a fixed column order. The first call passes true as its first flag
        /// and the last call passes true as its second flag. Every call in between passes false for
        /// both, so a new column must go between the first and last calls to keep that pattern.
        /// </summary>
        private static void WriteItemLine(StringBuilder sb, Item item)
        {
            item.Id.ToStringOrEmpty().AppendEscapedValue(sb, true, false);
            item.BatchId.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ItemDate.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ItemDateConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.DateAdded.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Sequence.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.FrontImagePath.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.FrontImageIndex.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.RearImagePath.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.RearImageIndex.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.MicrLine.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ScannerMicrLine.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Amount.ToStringOrEmpty().AppendEscapedValue(sb, false, false);

            item.RoutingNumber.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Account.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.CheckNumber.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AuxOnUs.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.OnUs.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Epc.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ItemType.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ItemStatus.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Branch.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.PayeeName.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.PayorName.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmountFocus.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ImageFocus.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.MicrFocus.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ErrorFocus.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.PayeeAccount.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.CouponItemId.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.InputFrontImagePath.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.InputRearImagePath.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.CustomReference.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibMicrLineConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibMicrOk.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImagesNotSize.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImagesOk.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImagesTooDark.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImagesTooLight.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImageFrontMissing.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.AmpLibImageRearMissing.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.DuplicateId.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ReviewDateTime.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.VerifyMicrLine.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.VerifyMicrLineConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.CAR.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.CARConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.LAR.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.LARConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Serial.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.SerialConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.SignatureExists.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.SignatureExistsConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.PayeeNameConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.PayorNameConf.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.ReviewUserId.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.LastAccessUserId.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Currency.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            item.Transcode.ToStringOrEmpty().AppendEscapedValue(sb, false, false);
            // NeedsRescan is computed from ItemStatusReason rather than stored. The CSV cell
            // reflects the reason at the moment the row is written.
            item.NeedsRescan.ToStringOrEmpty().AppendEscapedValue(sb, false, false);

            // ErrorMessage is the final column, so it holds whatever the last IsValid call left
            // behind. On a record never validated it is empty.
            item.ErrorMessage.ToStringOrEmpty().AppendEscapedValue(sb, false, true);
        }

        /// <summary>
        /// Finds an existing file for an image path. It tries the stored path first, then two
        /// candidates under the alternative folder, and returns the stored path whenever nothing is
        /// found. Each failure to find the file is logged as an error, and each hit in the
        /// alternative folder as a warning.
        /// </summary>
        private static string BestImageUrl(string dbUrl, string alternativeImagePath)
        {
            Logger log = new Logger();
            try
            {
                log.TechyInfo = $"ImageUrl:{dbUrl} AlternativeImagePath:{alternativeImagePath}";
                log.Subject = Path.GetFileName(dbUrl);
                // An existing stored path wins at once, and then the alternative folder is never
                // checked.
                if (File.Exists(dbUrl))
                {
                    return dbUrl;
                }

                // Without an alternative folder there is nowhere else to look, so the stored path
                // is returned even though the file is missing.
                if (string.IsNullOrEmpty(alternativeImagePath))
                {
                    log.LogErrorMessage("Image file does not exist.");
                    return dbUrl;
                }
                else
                {
                    var filepath = Path.GetDirectoryName(dbUrl);
                    string filename = Path.GetFileName(dbUrl);

                    var path = "";
                    // Only a directory longer than 10 characters contributes a middle segment,
                    // taken as its Right(10). Otherwise the segment stays empty.
                    if (!string.IsNullOrWhiteSpace(filepath) && filepath.Length > 10)
                    {
                        path = filepath.Right(10);
                    }

                    // Path.Combine skips empty segments, so when the middle segment is empty the
                    // two candidates are the same path and that path is checked twice.
                    var tryImageUrl2 = Path.Combine(alternativeImagePath, path, filename);
                    var tryImageUrl3 = Path.Combine(alternativeImagePath, filename);
                    log.TechyInfo = $"ImageUrl:{dbUrl} AlternativeImagePath:{alternativeImagePath} TryImageUrl2:{tryImageUrl2} TryImageUrl3:{tryImageUrl3}";
                    // The candidate that keeps the directory tail is preferred over the bare file
                    // name directly under the alternative folder.
                    if (File.Exists(tryImageUrl2))
                    {
                        log.LogWarningMessage("Found image in alternative path " + Path.Combine(alternativeImagePath, path));
                        return tryImageUrl2;
                    }
                    if (File.Exists(tryImageUrl3))
                    {
                        log.LogWarningMessage("Found image in alternative path " + alternativeImagePath);
                        return tryImageUrl3;
                    }
                    else
                    {
                        log.LogErrorMessage("Image file does not exist.");
                        return dbUrl;
                    }
                }
            }
            catch (Exception x)
            {
                // Any exception, such as the one Path.Combine throws when dbUrl is null and the
                // file name is therefore null, is logged here. The method then falls through and
                // returns the stored path.
                log.LogErrorMessage(x, $"Error getting image url, Database url: {dbUrl}. Alternative url: {alternativeImagePath}");
            }
            return dbUrl;
        }

        /// <summary>
        /// Replaces every ".tif" occurrence with ".jpg", so "a.tif" becomes "a.jpg" and "a.tiff"
        /// becomes "a.jpgf". The match is case-sensitive, and a path that is null or has no ".tif",
        /// such as "a.TIF", gives null.
        /// </summary>
        private string FormatGrayImage(string bwImagePath)
        {
            if (bwImagePath != null && bwImagePath.Contains(".tif"))
            {
                return bwImagePath.Replace(".tif", ".jpg");
            }

            return null;
        }
    }
}
