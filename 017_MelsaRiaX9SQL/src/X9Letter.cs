/*
 * Holds letter records as plain data. BaseLetterInfo carries the shared type, status, file and
 * timestamp fields and builds a short status summary from them. AccountLetterInfo adds nothing to
 * it. NotificationLetterInfo adds the returned item, account, amount and mailing address fields.
 * It also derives display strings from them, looking up return reason texts in X9Settings.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    #region X9Letter

    public abstract class BaseLetterInfo
    {
        public long? ItemAccountID { get; set; }
        public long? AccountLetterID { get; set; }
        public EReservation Reservation { get; set; }
        public ELetterStatus? LetterStatus { get; set; }
        public ELetterType? LetterType { get; set; }
        public string PrepFileName { get; set; }
        public DateTime? PrepDateTime { get; set; }
        public DateTime? PrintDateTime { get; set; }
        public DateTime? SubmitDateTime { get; set; }
        public string Text
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                // A null LetterType formats as empty text, and a null LetterStatus shows as
                // Suppress. Each timestamp segment is added only when its value is not empty.
                sb.AppendFormat("{0} {1} ", LetterType, LetterStatus.GetValueOrDefault(ELetterStatus.Suppress));
                if(!SubmitDateTime.IsEmpty())
                    sb.AppendFormat("Submit:{0} ", SubmitDateTime.DefaultIfEmpty("NA", "G"));
                if(!PrepDateTime.IsEmpty())
                    sb.AppendFormat("Prep:{0} ", PrepDateTime.DefaultIfEmpty("NA", "G"));
                if(!PrintDateTime.IsEmpty())
                    sb.AppendFormat("Print:{0} ", PrintDateTime.DefaultIfEmpty("NA", "G"));
                return sb.ToString();
            }
        }

        private void Init()
        {
            // Every new instance starts with Reservation set to NoRequirement, including copies.
            this.Reservation = EReservation.NoRequirement;
        }

        public BaseLetterInfo()
        {
            this.Init();
        }

        /// <summary>
        /// Copies the identifier, type, status, dates and prep file name. ItemAccountID is not
        /// copied and Reservation comes from Init, not from the source.
        /// </summary>
        public BaseLetterInfo(BaseLetterInfo from)
        {
            this.Init();
            this.AccountLetterID = from.AccountLetterID;
            this.LetterType = from.LetterType;
            this.LetterStatus = from.LetterStatus;
            this.PrepDateTime = from.PrepDateTime;
            this.PrintDateTime = from.PrintDateTime;
            this.SubmitDateTime = from.SubmitDateTime;
            this.PrepFileName = from.PrepFileName;
        }
    }

    public class AccountLetterInfo : BaseLetterInfo
    {
    }

    public class NotificationLetterInfo : BaseLetterInfo, IDisposable
    {
        /// <summary>
        /// A new identifier of type ReturnItem is built on each read from the current ReturnItemID.
        /// </summary>
        public ItemIdentifier ItemIdentifier { get { return new ItemIdentifier(EItemType.ReturnItem, this.ReturnItemID); } }
        public long? ReturnRef { get; set; }
        public long? ReturnItemID { get; set; }
        public long? FileID { get; set; }
        public int? ItemCategoryID { get; set; }
        public string FileName { get; set; }
        public DateTime? RecordedDateTime { get; set; }
        public DateTime? DepositDate { get; set; }
        public decimal? ClosingBalance { get; set; }
        public string AccountNum { get; set; }
        public string AccessNumber { get; set; }
        public string FullName { get; set; }
        public string AccountType { get; set; }
        public string AccountSubType { get; set; }
        internal decimal? DebitAmount { get; set; }
        /// <summary>
        /// Amount and DebitAmount share one backing value, so setting either changes both.
        /// </summary>
        public decimal? Amount { get { return DebitAmount; } set { DebitAmount = value; } }
        public string CheckNumber { get; set; }
        public DateTime? HoldDateTime { get; set; }
        public decimal? FeeAmount { get; set; }
        public string ReturnReasonChar { get; set; }

        public string ReturnReasonText
        {
            get
            {
                string s = "";
                // Only the first character is looked up; for example "AB" looks up 'A'. A null or
                // empty code, or a blank lookup result, yields "Not Set".
                s = ((ReturnReasonChar != null) && (ReturnReasonChar.Length > 0)) ? X9Settings.GetReason((ReturnReasonChar[0]), null) : "";
                if (string.IsNullOrWhiteSpace(s))
                    s = "Not Set";
                return s;
            }
        }

        public string ReturnReasonShortText
        {
            get
            {
                string s = "";
                // Uses the same first-character rule and "Not Set" fallback as ReturnReasonText,
                // but with the short reason lookup.
                s = ((ReturnReasonChar != null) && (ReturnReasonChar.Length > 0)) ? X9Settings.GetShortReason((ReturnReasonChar[0]), null) : "";
                if (string.IsNullOrWhiteSpace(s))
                    s = "Not Set";
                return s;
            }
        }

        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Address3 { get; set; }
        public string Address4 { get; set; }
        public string City { get; set; }
        public string StateProvince { get; set; }
        public string PostalCode { get; set; }
        public string CountryCode { get; set; }

        public string AccountSubTypeDesc
        {
            get
            {
                string sResult;
                // Only the exact codes SDA, MMA and DDA are mapped. Anything else, including null
                // or lowercase codes, gets the combined description.
                switch (AccountSubType)
                {
                    case "SDA": sResult = "Savings"; break;
                    case "MMA": sResult = "MMSA"; break;
                    case "DDA": sResult = "Checking"; break;
                    default: sResult = "Checking/Savings/MMSA"; break;
                }
                return sResult;
            }
        }

        public string MemberAddress
        {
            get
            {
                // Address1 is always the first line, even when blank. Address2 to Address4 are
                // added only when they are not blank, and the city line is always added. For
                // example, Address1 "A1", a blank Address2, City "C", StateProvince "S" and
                // PostalCode "P" give "A1\nC, S P".
                StringBuilder sb = new StringBuilder();
                sb.Append(this.Address1);
                if (!string.IsNullOrWhiteSpace(this.Address2))
                    sb.AppendFormat("\n{0}", this.Address2);
                if (!string.IsNullOrWhiteSpace(this.Address3))
                    sb.AppendFormat("\n{0}", this.Address3);
                if (!string.IsNullOrWhiteSpace(this.Address4))
                    sb.AppendFormat("\n{0}", this.Address4);
                sb.AppendFormat("\n{0}, {1} {2}", this.City, this.StateProvince, this.PostalCode);
                return sb.ToString();
            }
            set
            {
            }
        }

        public void Dispose()
        {
            // Dispose only sets the address, file name and full name strings to null; the other
            // fields keep their values.
            this.Address1 = null;
            this.Address2 = null;
            this.Address3 = null;
            this.Address4 = null;
            this.PrepFileName = null;
            this.FileName = null;
            this.FullName = null;
        }
    }
    #endregion
}
