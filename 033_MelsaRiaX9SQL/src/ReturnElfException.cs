/*
 * Turns one comma-separated row into key and action values for a return item, checks them, and
 * builds a SQL Server UPDATE statement as text. The intended order is ParseCSV, then Validate,
 * then GetUpdateSQL. The WHERE clause is only well formed once Validate has confirmed that at
 * least one key is complete: either the bundle-based ECE key or the payor addendum key. Rows
 * starting with "--" are rejected by ParseCSV, so a caller filters them out first with IsComment.
 */
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using System;
using System.Text;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Parse an ELF csv file.
    /// </summary>
    public class ReturnElfException
    {
        /// <summary>
        /// Each member's numeric value is the zero-based column position of that field in a row,
        /// and Count (8) is the number of columns a row must have. Reordering the members changes
        /// which column feeds which property.
        /// </summary>
        enum EField
        {
            ECEInstitionRoutingNum,
            ECEBusinessDate,
            ECESequenceNum,
            PayorBusinessDate,
            PayorSequenceNum,
            Status,
            ReturnReason, 
            ReturnRoutingNum, 
            Count
        }

        /// <summary>
        /// Parsed from the Status column as an integer: 0 is UpdateOnly, 1 is MarkForReview, 2 is
        /// MarkForReturn.
        /// </summary>
        public enum EStatus
        {
            UpdateOnly,
            MarkForReview,
            MarkForReturn
        }

        public string ECEInstitutionRoutingNum { get; set; }

        public DateTime? ECEBusinessDate { get; set; }

        public string ECESequenceNum { get; set; }

        public DateTime? PayorBusinessDate { get; set; }

        public string PayorSequenceNum { get; set; }

        public EStatus Status { get; set; }

        private string m_ReturnReason;
        /// <summary>
        /// Blank and whitespace-only values are stored and returned as null, so ReturnReason is
        /// either null or holds visible text.
        /// </summary>
        public string ReturnReason
        {
            get
            {
                if (m_ReturnReason == null || m_ReturnReason.Trim() == "")
                    return null;

                return m_ReturnReason;
            }
            set
            {
                if (value == null || value.Trim() == "")
                    m_ReturnReason = null;
                else
                    m_ReturnReason = value;
            }
        }

        public string ReturnRoutingNum { get; set; }

        public bool IsComment(string str)
        {
            return str.StartsWith("--");
        }

        public void ParseCSV(string str)
        {
            // Tracks which column is being read so the wrapped error can name it. It stays Count
            // for failures that happen before any column is read, such as a comment row or a wrong
            // column count.
            EField eField = EField.Count;
            try
            {
                // ECEInstitutionRoutingNum, ECEBusinessDate, ECESequenceNum, PayorBusinessDate, PayorSequenceNum, Status, ReturnReason, ReturnRoutingNum
                if (IsComment(str))
                    throw new Exception("Cannot parse a comment");

                // Every double quote is removed before splitting, so a value cannot carry a comma
                // of its own. Each piece is then trimmed of surrounding spaces.
                string[] results = str.Replace("\"", "").Split(",".ToCharArray());
                for (int i = 0; i < results.Length; i++)
                    results[i] = results[i].Trim();

                // Example: a row with seven commas splits into eight pieces and passes, while one
                // trailing comma gives nine pieces and is rejected.
                if (results.Length != (int)EField.Count)
                    throw new Exception(string.Format("CSV line does not have the correct number of fields. CSV has {0} and expected {1}.", results.Length, (int)EField.Count));
                eField = EField.ECEInstitionRoutingNum;
                ECEInstitutionRoutingNum = results[(int)eField];

                eField = EField.ECEBusinessDate;
                ECEBusinessDate = X9SQL.ICL.X9SQLField.ToDateTime(results[(int)eField], true);

                eField = EField.ECESequenceNum;
                ECESequenceNum = results[(int)eField];

                eField = EField.PayorBusinessDate;
                PayorBusinessDate = X9SQL.ICL.X9SQLField.ToDateTime(results[(int)eField], true);

                eField = EField.PayorSequenceNum;
                PayorSequenceNum = results[(int)eField];

                // Columns are read out of enum order here, but each is indexed by its enum value,
                // so the column layout is unchanged. An empty column leaves ReturnRoutingNum as an
                // empty string, not null.
                eField = EField.ReturnRoutingNum;
                ReturnRoutingNum = results[(int)eField];

                eField = EField.Status;
                Status = (EStatus)results[(int)eField].ToInteger();

                eField = EField.ReturnReason;
                ReturnReason = results[(int)eField];
            }
            catch (Exception x)
            {
                // Only the inner exception's message is kept, prefixed with the field being read
                // when it failed; the inner exception itself is not attached.
                throw new Exception(string.Format("Unable to parse row. {0} - {1}.", eField, x.Message));
            }
        }

        /// <summary>
        /// All three parts are required; a routing number and date without a sequence number do not
        /// make a key.
        /// </summary>
        public bool HaveECEKey()
        {
            return (string.IsNullOrEmpty(ECEInstitutionRoutingNum) == false &&
                    ECEBusinessDate.HasValue &&
                    string.IsNullOrEmpty(ECESequenceNum) == false);
        }

        public bool HavePayorKey()
        {
            return (PayorBusinessDate.HasValue && (string.IsNullOrEmpty(PayorSequenceNum) == false));
        }


        /// <summary>
        /// Any failure, including one thrown by X9Update.ValidateRoutingNumber, is rethrown with
        /// the name of the field being checked at that moment.
        /// </summary>
        public void Validate()
        {
            EField eField = EField.Count;
            try
            {
                eField = EField.ECEInstitionRoutingNum;
                X9Update.ValidateRoutingNumber(ECEInstitutionRoutingNum);
                
                eField = EField.ReturnRoutingNum;
                X9Update.ValidateRoutingNumber(ReturnRoutingNum);

                // Check for reason not to update
                eField = EField.ReturnReason;
                // Because of its setter, ReturnReason here is either null or visible text, and
                // that text may be exactly one character long.
                if (string.IsNullOrEmpty(ReturnReason) == false)
                    if (ReturnReason.Length != 1)
                        throw new Exception("Field must be empty or have a length of 1");

                // Either full ece key or payor key, nothing in between
                if (!HaveECEKey() && !HavePayorKey())
                    throw new Exception("ECE and Payor Key information is incomplete");

                // There must be something to find which means status or return reason
                if (Status == EStatus.UpdateOnly && string.IsNullOrEmpty(ReturnReason) && string.IsNullOrEmpty(ReturnRoutingNum))
                    throw new Exception("Status, return reason or return routing number must be set");

            }
            catch (Exception x)
            {
                throw new Exception(string.Format("Field in row is invalid. {0} - {1}.", eField, x.Message));
            }
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal; null passes
        /// through as null.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        public string GetUpdateSQL()
        {
            StringBuilder str = new StringBuilder();
            StringBuilder set = new StringBuilder();

            // UpdateOnly adds no ItemStatus assignment and leaves the item's status as it is; only
            // the reason and routing number columns are set.
            if (Status == EStatus.MarkForReturn)
                set.AppendFormat("ItemStatus = {0}", (int)EItemStatus.MarkedForReturn);
            else if (Status == EStatus.MarkForReview)
                set.AppendFormat("ItemStatus = {0}", (int)EItemStatus.WaitingReview);

            if(set.Length > 0)
                set.Append(", ");

            if (ReturnReason == null)
                set.Append("MarkedForReturnReason = null");
            else
                set.AppendFormat("MarkedForReturnReason = '{0}'", SqlText(ReturnReason));

            // The reason assignment has just been appended, so the builder is never empty here and
            // this separator is always added.
            if(set.Length > 0)
                set.Append(", ");

            // A routing number that came from an empty column is an empty string, so it is written
            // as '' rather than null.
            if (ReturnRoutingNum == null)
                set.AppendFormat("ManualReturnRoutingNum = null");
            else
                set.AppendFormat("ManualReturnRoutingNum = '{0}'", SqlText(ReturnRoutingNum));

            str.AppendFormat("UPDATE _X937_25_Item SET {0}", set);
            str.Append("\nFROM _X937_25_Item AS I");
            str.Append("\n\tINNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID");
            // For each item, this picks the internal addendum C row with the highest AddendCID, so
            // the payor key is matched only against that row. Items without such a row still join,
            // with their Payor columns null.
            str.Append("\n\tLEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID");
            str.Append("\n\tLEFT OUTER JOIN _X937_28_AddendumC AS Payor ON Payor.AddendCID = FindPayor.AddendCID");
            str.Append("\nWHERE ");

            // ECE first
            if (HaveECEKey())
            {
                // ToShortDateString follows the current thread culture, so the format of the date
                // literal depends on that culture.
                str.AppendFormat("B.BusinessDt = '{0}' ", ECEBusinessDate.Value.ToShortDateString());
                str.AppendFormat("AND B.SequenceNum = '{0}' ", SqlText(ECESequenceNum));
                str.AppendFormat("AND B.InstRoutingNum = '{0}' ", SqlText(ECEInstitutionRoutingNum));
            }

            // and
            if (HaveECEKey() && HavePayorKey())
                str.Append(" AND ");

            // Payor
            if (HavePayorKey())
            {
                str.AppendFormat("Payor.EndorsingBankDt = '{0}' ", PayorBusinessDate.Value.ToShortDateString());
                str.AppendFormat("AND Payor.EndorsingSeqNum = '{0}' ", SqlText(PayorSequenceNum));
            }

            // Prevent updates to exceptions which have been reviewed
            str.AppendFormat(" AND (I.ItemStatus = {0} OR I.ItemStatus = {1})", (int)EItemStatus.Presented, (int)EItemStatus.WaitingReview);

            // Example, with the ECE key only and MarkForReview: SET ItemStatus = WaitingReview
            // value, MarkedForReturnReason = null, ManualReturnRoutingNum = '...' WHERE
            // B.BusinessDt, B.SequenceNum and B.InstRoutingNum match. The trailing filter then
            // limits the update to items still Presented or WaitingReview.
            return str.ToString();

        }

    }
}
