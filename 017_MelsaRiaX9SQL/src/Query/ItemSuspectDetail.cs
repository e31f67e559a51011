/*
 * Holds the suspect-review state of one item: a status, a reviewing user and a time for each
 * check, ingested and adjusted MICR values, and where the item's file and images are. Several
 * properties are derived. The Current values choose between the ingested and adjusted values
 * through X9Common.BestValue. MicrFields and IqaDefects parse comma-separated numbers into enum
 * arrays. DuplicateSuspectStatusText turns the duplicate status into display text. The setters of
 * these derived properties do nothing, so assigning them leaves the object unchanged.
 */
using System;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Query
{
    public class ItemSuspectDetail
    {
        public long? ItemID { get; set; }
        public long? ReturnItemID { get; set; }
        public long? BundleID { get; set; }
        public long? CLID { get; set; }
        public long? FileID { get; set; }
        public ESuspectStatus? DuplicateSuspectStatus { get; set; }
        public ESuspectStatus? MicrSuspectStatus { get; set; }
        public ESuspectStatus? AmountSuspectStatus { get; set; }
        public ESuspectStatus? IqaSuspectStatus { get; set; }
        public ESuspectStatus? BofdSuspectStatus { get; set; }
        public int? DuplicateUserID { get; set; }
        public int? MicrUserID { get; set; }
        public int? AmountUserID { get; set; }
        public int? IqaUserID { get; set; }
        public int? BofdUserID { get; set; }
        public DateTime? DuplicateDateTime { get; set; }
        /// <summary>
        /// Unlike DuplicateDateTime these times are not nullable, so when unset they hold
        /// DateTime.MinValue.
        /// </summary>
        public DateTime MicrUserDateTime { get; set; }
        public DateTime AmountUserDateTime { get; set; }
        public DateTime IqaUserDateTime { get; set; }
        public DateTime BofdUserDateTime { get; set; }
        /// <summary>
        /// Comma-separated integer lists that are parsed by MicrFields and IqaDefects.
        /// </summary>
        public string MicrFieldsRaw { get; set; }
        public string IqaFieldsRaw { get; set; }
        public decimal? AdjustedAmount { get; set; }
        public string AdjustedRoutingNum { get; set; }
        public string AdjustedAccount { get; set; }
        public string AdjustedCheckNum { get; set; }
        public string AdjustedImageSteps { get; set; }
        public decimal? IngestedAmount { get; set; }
        public string IngestedRoutingNum { get; set; }
        public string IngestedAccount { get; set; }
        public string IngestedCheckNum { get; set; }
        public EBofdMode BofdMode { get; set; }
        public string FileURL { get; set; }
        public string FileName { get; set; }
        public long? FrontImageDataIndex { get; set; }
        public int? FrontImageDataLength { get; set; }
        public long? RearImageDataIndex { get; set; }
        public int? RearImageDataLength { get; set; }
        /// <summary>
        /// Each Current value is X9Common.BestValue of the ingested and adjusted values; the rule
        /// that picks between them lives in X9Common.
        /// </summary>
        public decimal? CurrentAmount { get { return X9Common.BestValue(IngestedAmount, AdjustedAmount); } internal set { } }
        public string CurrentRoutingNum { get { return X9Common.BestValue(IngestedRoutingNum, AdjustedRoutingNum); } internal set { } }
        public string CurrentAccount { get { return X9Common.BestValue(IngestedAccount, AdjustedAccount); } internal set { } }
        public string CurrentCheckNum { get { return X9Common.BestValue(IngestedCheckNum, AdjustedCheckNum); } internal set { } }

        public ESuspectField[] MicrFields
        {
            get
            {
                // A null or empty raw string gives null, not an empty array.
                if (string.IsNullOrEmpty(this.MicrFieldsRaw))
                {
                    return null;
                }
                else
                {
                    List<ESuspectField> list = new List<ESuspectField>();
                    foreach (string s in this.MicrFieldsRaw.Split(new char[] { ',' }))
                    {
                        try
                        {
                            // Convert.ToInt32 accepts surrounding spaces, and any token that fails
                            // to parse is dropped by the empty catch, so "3, x,,7" yields fields 3
                            // and 7. Numbers outside the enum are still cast and kept.
                            list.Add((ESuspectField)Convert.ToInt32(s));
                        }
                        catch { }
                    }
                    return list.ToArray();
                }
            }
            internal set { }
        }

        public EIqaDefectType[] IqaDefects
        {
            get
            {
                if (string.IsNullOrEmpty(this.IqaFieldsRaw))
                {
                    return null;
                }
                else
                {
                    List<EIqaDefectType> list = new List<EIqaDefectType>();
                    foreach (string s in this.IqaFieldsRaw.Split(new char[] { ',' }))
                    {
                        try
                        {
                            // Parsing follows the same rules as MicrFields, so "2,bad" yields only
                            // defect 2.
                            list.Add((EIqaDefectType)Convert.ToInt32(s));
                        }
                        catch { }
                    }
                    return list.ToArray();
                }
            }
            internal set { }
        }
        public string DuplicateSuspectStatusText
        {
            get
            {
                // Paired automatic and manual statuses share one text. Correct and any status not
                // listed fall back to the enum name, and a null status gives an empty string
                // through Nullable.ToString.
                if (this.DuplicateSuspectStatus != null)
                {
                    switch (this.DuplicateSuspectStatus.Value)
                    {
                        case ESuspectStatus.Accept:
                        case ESuspectStatus.AutoAccept:
                            return "Accepted";
                        case ESuspectStatus.Adjust:
                        case ESuspectStatus.AutoAdjust:
                            return "Adjusted";
                        case ESuspectStatus.MarkForRejection:
                            return "Marked";
                        case ESuspectStatus.NotSuspect:
                            return "Not a Suspect";
                        case ESuspectStatus.Correct:
                            return DuplicateSuspectStatus.ToString();
                        case ESuspectStatus.WaitingForReview:
                            return "Waiting Review";
                        case ESuspectStatus.Reject:
                            return "Rejected";
                    }
                }
                return DuplicateSuspectStatus.ToString();
            }
            // Assignments are ignored because the text is always derived from
            // DuplicateSuspectStatus.
            set { }
        }
    }
}
