using ElroRia.Data;
using System;
using System.ComponentModel;
using MelsaRia.Tools.Extensions;
using MelsaRia.Interfaces;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Check stub data for a /item
    /// </summary>
    public class ItemAccounting 
    {
        /// <summary>
        /// The id of the item for which this stub data applies.
        /// </summary>
        public long Id { get; set; }

        /// <summary>
        /// The item for which this stub data applies.
        /// </summary>
        public long ItemId { get; set; }

        /// <summary>
        /// The check type of the item.
        /// </summary>
        public int? CheckTypeId { get; set; }

        /// <summary>
        /// The policy account that the check is applied to.
        /// </summary>
        [Description("Policy Number")]
        public string PolicyAccount { get; set; }

        /// <summary>
        /// The suspense account that the check is applied to.
        /// </summary>
        [Description("Suspense Account")]
        public string SuspenseAccount { get; set; }

        /// <summary>
        /// The company that the check is applied to. Used as the first part of the third BAI field in the entry detail section.
        /// </summary>
        [Description("Company")]
        public string Company { get; set; }

        /// <summary>
        /// The desk code that the check is applied to. Used to identify the department the check is being deposited for. Used as the second part of the third BAI field in the entry detail section and as part of the cash note headers.
        /// </summary>
        [Description("Desk Code")]
        public string DeskCode { get; set; }

        /// <summary>
        /// The policy holder name as seen on the check. Defaults to [Payer] in the import file.
        /// </summary>
        [Description("Policy Holder Name")]
        public string PolicyHolderName { get; set; }

        /// <summary>
        /// The amount of the check. Equals [Amount] in the import file.
        /// </summary>
        public decimal? Amount { get; set; }

        /// <summary>
        /// The profit center for accounting. Only used in the EFT export when the [Company code] represents the same entity as [Profit Center] Two fields can use two Fiserv profit centers. This serves as the first of the two.
        /// </summary>
        [Description("Profit Center")]
        public string ProfitCenter { get; set; }

        /// <summary>
        /// Whether the check item has been posted to the accounting system.
        /// </summary>
        [Description("Post Accounting")]
        public bool? PostAccounting { get; set; }

        /// <summary>
        /// The date the check was posted to the accounting system.
        /// </summary>
        [Description("Post Accounting Date")]
        public DateTime? PostAccountingDate { get; set; }

        /// <summary>
        /// Whether the cash note has been posted into the policy system.
        /// </summary>
        [Description("Post Premium")]
        public bool? PostPremium { get; set; }

        /// <summary>
        /// The date the cash note was posted into the policy system.
        /// </summary>
        [Description("Post Premium Date")]
        public DateTime? PostPremiumDate { get; set; }

        /// <summary>
        /// The amount to be applied to the loan. Nearly equals the amount under normal circumstances.
        /// </summary>
        [Description("Loan Payment Amount")]
        public decimal? LoanPaymentAmount { get; set; }

        /// <summary>
        /// The export format, set at the time of export. This is done as a snapshot because the name itself could change.
        /// </summary>
        public int? ExportNameId { get; set; }

        /// <summary>
        /// Set only from inside this class or a subclass; Clone copies it across, so a copy keeps
        /// the reviewer of the original.
        /// </summary>
        public string ReviewedByUserName { get; protected set; }

        public int? ReviewedByUserId { get; protected set; }

        /// <summary>
        /// Kept as a raw int here, unlike the search criteria, which use the CashEquivalentType
        /// enum; compare by numeric value when matching the two.
        /// </summary>
        public int? CashEquivalentType { get; protected set; }

        public bool? IsForeign { get; protected set; }

        public long? TransactionId { get; protected set; }

        /// <summary>
        /// Read-only lookup value carried along with the stub; changing CheckTypeId does not update
        /// this name.
        /// </summary>
        public string CheckTypeName { get; protected set; }

        public string GeneralLedgerAccount { get; protected set; }

        /// <summary>
        /// Non-nullable, so a stub that was never loaded from a source reports false rather than
        /// unknown.
        /// </summary>
        public bool IsAgent { get; protected set; }

        /// <summary>
        /// A null PostAccounting shows as "no", so display text cannot tell "not posted" from
        /// "never recorded".
        /// </summary>
        public string PostAccountingText
        {
            get
            {
                return (PostAccounting ?? false) ? "yes" : "no";
            }
        }

        /// <summary>
        /// Same rule as PostAccountingText: null PostPremium is shown as "no".
        /// </summary>
        public string PostPremiumText
        {
            get
            {
                return (PostPremium ?? false) ? "yes" : "no";
            }
        }

        /// <summary>
        /// ExportDate
        /// </summary>
        public DateTime? ExportDate { get; set; }

        /// <summary>
        /// CustomString1
        /// </summary>
        public string CustomString1 { get; set; }

        /// <summary>
        /// CustomString2
        /// </summary>
        public string CustomString2 { get; set; }

        /// <summary>
        /// CustomString3
        /// </summary>
        public string CustomString3 { get; set; }

        /// <summary>
        /// CustomString4
        /// </summary>
        public string CustomString4 { get; set; }

        /// <summary>
        /// CustomAmount1
        /// </summary>
        public decimal? CustomAmount1 { get; set; }

        /// <summary>
        /// CustomAmount2
        /// </summary>
        public decimal? CustomAmount2 { get; set; }

        /// <summary>
        /// CustomBool1
        /// </summary>
        public bool? CustomBool1 { get; set; }

        /// <summary>
        /// CustomBool2
        /// </summary>
        public bool? CustomBool2 { get; set; }

        /// <summary>
        /// CustomInteger1
        /// </summary>
        public long? CustomInteger1 { get; set; }

        /// <summary>
        /// CustomInteger2
        /// </summary>
        public long? CustomInteger2 { get; set; }

        /// <summary>
        /// CustomDateTime1
        /// </summary>
        public DateTime? CustomDateTime1 { get; set; }

        /// <summary>
        /// CustomDateTime2
        /// </summary>
        public DateTime? CustomDateTime2 { get; set; }

        /// <summary>
        /// The error message for the stub data.
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Set up validation rules for Stub Data
        /// </summary>
        /// <returns></returns>
        public bool IsValid()
        {
            // Reset on every call so a message from an earlier failed check does not carry over
            // into a later passing one.
            ErrorMessage = string.Empty;
            var valid = true;
            // Zero and negative ids both fail; an unsaved stub with the default ItemId of 0 is
            // always invalid.
            if (ItemId <= 0)
            { valid = false; ErrorMessage += "Item id must be specified for item accounting."; }
            // ErrorMessage stays empty whenever this returns true.
            return valid;
        }

        /// <summary>
        /// Clones the current stub data.
        /// </summary>
        /// <returns>A new, copy, of the stub data.</returns>
        public ItemAccounting Clone()
        {
            // Field-by-field copy; a property added to this class must also be added here or the
            // clone will silently drop it. ErrorMessage is deliberately not among the copied
            // values.
            var getStubData = new ItemAccounting();
            getStubData.Id = Id;
            getStubData.ItemId = ItemId;
            getStubData.CheckTypeId = CheckTypeId;
            getStubData.PolicyAccount = PolicyAccount;
            getStubData.SuspenseAccount = SuspenseAccount;
            getStubData.Company = Company;
            getStubData.DeskCode = DeskCode;
            getStubData.PolicyHolderName = PolicyHolderName;
            getStubData.Amount = Amount;
            getStubData.ProfitCenter = ProfitCenter;
            getStubData.PostAccounting = PostAccounting;
            getStubData.PostAccountingDate = PostAccountingDate;
            getStubData.PostPremium = PostPremium;
            getStubData.PostPremiumDate = PostPremiumDate;
            getStubData.LoanPaymentAmount = LoanPaymentAmount;
            getStubData.ExportNameId = ExportNameId;
            getStubData.ExportDate = ExportDate;
            getStubData.CustomString1 = CustomString1;
            getStubData.CustomString2 = CustomString2;
            getStubData.CustomString3 = CustomString3;
            getStubData.CustomString4 = CustomString4;
            getStubData.CustomAmount1 = CustomAmount1;
            getStubData.CustomAmount2 = CustomAmount2;
            getStubData.CustomBool1 = CustomBool1;
            getStubData.CustomBool2 = CustomBool2;
            getStubData.CustomInteger1 = CustomInteger1;
            getStubData.CustomInteger2 = CustomInteger2;
            getStubData.CustomDateTime1 = CustomDateTime1;
            getStubData.CustomDateTime2 = CustomDateTime2;
            // These protected setters are reachable here because the copy is the same type, which
            // lets the clone keep the read-only lookup values.
            getStubData.ReviewedByUserName = ReviewedByUserName;
            getStubData.ReviewedByUserId = ReviewedByUserId;
            getStubData.CashEquivalentType = CashEquivalentType;
            getStubData.IsForeign = IsForeign;
            getStubData.TransactionId = TransactionId;
            getStubData.CheckTypeName = CheckTypeName;
            getStubData.GeneralLedgerAccount = GeneralLedgerAccount;
            getStubData.IsAgent = IsAgent;
            return getStubData;
        }
    }
}
