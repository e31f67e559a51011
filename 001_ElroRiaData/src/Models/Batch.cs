/*
 * Holds one batch record: its identity, the users who created, reserved, approved or last touched
 * it, its status and type, and many nullable per-category counts and amounts, along with static
 * helpers over batch lists. The short display names come from the protected-set full user names
 * and are passed through User.GetShortName only when those names are not blank. New batch names
 * are made by filling a BatchNameFormat, either with a prefix and the fixed "HHMMSS" pattern, or
 * with a pattern that SystemSettings gives for a batch type after loading a system identifier.
 * ErrorMessage means nothing until IsValid runs, because IsValid clears and rebuilds it on each
 * call.
 */
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class Batch
    {
        [Description("Batch Id")]
        public long Id { get; set; }
        public long? SectionId { get; set; }
        [Description("Batch Name")]
        public string Name { get; set; }
        public int CreatedByUserId { get; set; }
        public DateTime? DateCreated { get; set; }
        public int? ItemCount { get; set; }
        public int? CapturedCount { get; set; }
        public decimal? ControlItemAmount { get; set; }
        public int? ControlItemCount { get; set; }
        public int? InReviewCount { get; set; }
        public int? IncludeCount { get; set; }
        public int? ExcludeCount { get; set; }
        public int? CompleteCount { get; set; }
        public decimal? ItemAmount { get; set; }
        public decimal? InReviewAmount { get; set; }
        public decimal? IncludeAmount { get; set; }
        public decimal? ExcludeAmount { get; set; }
        public decimal? CompleteAmount { get; set; }
        public int? CheckItemCount { get; set; }
        public decimal? CheckItemAmount { get; set; }
        public int? NonCheckItemCount { get; set; }
        public decimal? NonCheckItemAmount { get; set; }
        public int? CouponCount { get; set; }
        public decimal? CouponAmount { get; set; }
        public int? TransactionCount { get; set; }
        public int? CheckItemInReviewCount { get; set; }
        public int? CheckItemIncludeCount { get; set; }
        public int? CheckItemExcludeCount { get; set; }
        public int? CheckItemCompleteCount { get; set; }
        public int? MicrExceptionInReviewCount { get; set; }
        public int? AmountExceptionInReviewCount { get; set; }
        public int? ImageExceptionInReviewCount { get; set; }
        public int? DuplicateExceptionInReviewCount { get; set; }
        public int? AccountExceptionInReviewCount { get; set; }
        public int? CurrencyCheckItemCount1 { get; set; }
        public int? CurrencyCheckItemCountNot1 { get; set; }
        public int? CurrencyCheckItemCount2 { get; set; }
        public int? CurrencyCheckItemCount3 { get; set; }
        public decimal? CurrencyCheckItemAmount1 { get; set; }
        public decimal? CurrencyCheckItemAmountNot1 { get; set; }
        public decimal? CurrencyCheckItemAmount2 { get; set; }
        public decimal? CurrencyCheckItemAmount3 { get; set; }
        public int? CalculationStatus { get; set; }
        public DateTime? DateCalculated { get; set; }
        public string ErrorMessage { get; private set; }
        public bool? IsRemittance { get; set; }
        public DateTime? ApprovedDate { get; set; }
        public int? ApprovedByUserId { get; set; }

        /// <summary>
        /// Null when BatchType is unset, so an untyped batch is neither manual nor non-manual;
        /// otherwise true only for the Hold type.
        /// </summary>
        public bool? IsManual => BatchType.HasValue ? BatchType == Types.BatchType.Hold : (bool?)null;

        /// <summary>
        /// Same three-way result as IsManual: null without a type, otherwise true only for the
        /// Virtual type.
        /// </summary>
        public bool? IsVirtual => BatchType.HasValue ? BatchType == Types.BatchType.Virtual : (bool?)null;
        public BatchType? BatchType { get; set; }
        public int? CheckTypeId { get; set; }
        public string Company { get; set; }
        public string DeskCode { get; set; }
        public int? ReservedByUserId { get; set; }
        public BatchStatus? Status { get;  set; }
        public int? LastUserId { get; set; }

        /// <summary>
        /// Only this class or a derived class can set these names; each *Short property below reads
        /// from one of them.
        /// </summary>
        public string ReservedByUserName { get; protected set; }
        public string CreatedByUserName { get; protected set; }
        public string ApprovedByUserName { get; protected set; }
        public string LastUserName { get; protected set; }
        public int InternalBatchTypeOrder { get;  set; }

        /// <summary>
        /// Returns an empty string, never null, when the name is null or whitespace; otherwise the
        /// shortening is left to User.GetShortName. The other three short-name properties follow
        /// the same pattern.
        /// </summary>
        public string ReservedByUserNameShort
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(ReservedByUserName))
                {
                    return User.GetShortName(ReservedByUserName);
                }
                return string.Empty;
            }
        }

        public string CreatedByUserNameShort
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(CreatedByUserName))
                {
                    return User.GetShortName(CreatedByUserName);
                }
                return string.Empty;
            }
        }

        public string ApprovedByUserNameShort
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(ApprovedByUserName))
                {
                    return User.GetShortName(ApprovedByUserName);
                }
                return string.Empty;
            }
        }
        public string LastUserNameShort
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(LastUserName))
                {
                    return User.GetShortName(LastUserName);
                }
                return string.Empty;
            }
        }

        /// <summary>
        /// A null DateCreated interpolates as nothing, and a set one is formatted with the current
        /// culture's default date-time format.
        /// </summary>
        public string BatchNameUserName => $"Batch: {Name}     User: {CreatedByUserName}  Date Created: {DateCreated}";

        /// <summary>
        /// A static, mutable lookup shared by every caller, with only the Name property in it,
        /// keyed by whatever GetPropertyDescription returns for Name.
        /// </summary>
        public static Dictionary<string, string> BatchFieldDescriptionAndFieldName = new Dictionary<string, string>
        {
            {typeof(Batch).GetPropertyDescription("Name"), nameof(Batch.Name)}
        };

        /// <summary>
        /// Builds a new list on each read, so changing the result does not change the dictionary's
        /// keys.
        /// </summary>
        public static List<string> BatchFieldDescriptions => BatchFieldDescriptionAndFieldName.Keys.ToList();

        public Batch()
        {
            // A new batch starts at NoStatus, which IsLoading reports as loading.
            Status = Data.Types.BatchStatus.NoStatus;
        }

        public Batch(int userId, string batchName)
        {
            // Sets the fields without checking them; call IsValid to find a blank name or a user
            // id that isn't positive.
            CreatedByUserId = userId;
            Name = batchName;
            Status = Data.Types.BatchStatus.NoStatus;
        }

        /// <summary>
        /// Both checks always run, so every problem is reported at once; for example a blank name
        /// and user id 0 return false with " Batch name must be specified. User id that created
        /// batch must be specified."
        /// </summary>
        public bool IsValid()
        {
            ErrorMessage = string.Empty;
            var valid = true;

            if (string.IsNullOrWhiteSpace(Name))
            {
                ErrorMessage = $"{ErrorMessage} Batch name must be specified.";
                valid = false;
            }
            // Zero and negative ids both count as not specified.
            if (CreatedByUserId <= 0)
            {
                ErrorMessage = $"{ErrorMessage} User id that created batch must be specified.";
                valid = false;
            }
            return valid;
        }

        /// <summary>
        /// The fixed "HHMMSS" pattern makes the name the prefix followed by the current time in
        /// displayTimeZone, for example prefix "B" at 14:05:09 gives "B140509", before
        /// BatchNameFormat's special-character filtering and length cut.
        /// </summary>
        public static string CreateName(string prefix, TimeZoneInfo displayTimeZone)
        {
            var batchNameFormat = new BatchNameFormat
            {
                Prefix = prefix,
                FormatString = "HHMMSS",
                DisplayTimeZone = displayTimeZone
            };
            return batchNameFormat.BatchName;
        }

        public static string CreateName(BatchType batchType, TimeZoneInfo displayTimeZone, int systemIdentifier, string userName, string sectionCode)
        {
            // Settings are loaded again on every call; no Prefix is set here, so the name is only
            // the expanded pattern.
            var systemSettings = new SystemSettings();
            systemSettings.Load(systemIdentifier);

            var batchNameFormat = new BatchNameFormat
            {
                FormatString = systemSettings.GetBatchNameFormat(batchType),
                DisplayTimeZone = displayTimeZone,
                UserName = userName,
                SectionCode = sectionCode
            };
            return batchNameFormat.BatchName;
        }

        public static Batch FindById(List<Batch> batchList, long batchId)
        {
            // Returns null when no batch has the id (List.Find), and the first match when several
            // do.
            return batchList.Find(x => x.Id == batchId);
        }

        /// <summary>
        /// A null batch gives false; a batch whose Status is null or NoStatus gives true.
        /// </summary>
        public static bool IsLoading(Batch batch)
        {
            var isLoading = false;
            if (batch != null)
            {
                isLoading = batch.Status.GetValueOrDefault(Data.Types.BatchStatus.NoStatus) == Data.Types.BatchStatus.NoStatus;
            }
            return isLoading;
        }

        /// <summary>
        /// Works on the raw status number: only 2 and 4 return true, and null or any other value
        /// returns false.
        /// </summary>
        public static bool IsBatchClosed(int? batchStatus)
        {
            if (batchStatus == 2 || batchStatus == 4)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Never returns null: a null or empty input gives a new empty list, and otherwise the ids
        /// come out in input order with duplicates kept.
        /// </summary>
        public static List<long> ToBatchIdList(List<Batch> batchList)
        {
            var batchIdList = new List<long>();

            if (batchList != null && batchList.Count > 0)
            {
                batchIdList = batchList.Select(i => i.Id).ToList();
            }

            return batchIdList;
        }
    }
}
