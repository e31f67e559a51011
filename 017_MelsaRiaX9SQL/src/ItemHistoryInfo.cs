/*
 * Data holders for item history. DbItemHistory.Get fills one ItemHistoryInfo per result row and,
 * when include68 is set, passes its internal _BillerTrace field by ref to DbBillerTrace.Read.
 * OriginalHistoryInfo holds nullable IDs, account numbers, sequence numbers, dates and an amount,
 * with no behavior of its own.
 */
namespace MelsaRia.X9SQL
{
    using MelsaRia.Internal.Extensions;
    using System;
    using System.Data.SqlClient;

    public class OriginalHistoryInfo
    {
        public long? ReturnItemID { get; set; }
        public long? OriginalItemID { get; set; }
        public long? FirstReturnItemID { get; set; }
        public string BestDepAccountNum { get; set; }
        public string BestEndorsingSeqNum { get; set; }
        public DateTime? BestDepositDate { get; set; }
        public decimal? OriginalItemAmount { get; set; }
        public string Original28EndorsingSeqNum { get; set; }
        public string This35EndorsingSeqNum { get; set; }
        public string ThisMatchDepAccountNum { get; set; }
        public string Original26DepAccountNum { get; set; }
        public string FirstReturnMatchDepAccountNum { get; set; }
        public string FirstReturn32DepAccountNum { get; set; }
        public DateTime? ThisDepositDate { get; set; }
        public DateTime? FirstReturnMatchDepositDate { get; set; }
        public DateTime? Original26BusinessDate { get; set; }
        public DateTime? FirstReturn32BusinessDate { get; set; }
        public DateTime? FirstReturn35BusinessDate { get; set; }
    }

    public class ItemHistoryInfo
    {
        /// <summary>
        /// Kept as an internal field, not only behind the BillerTrace property, because C# cannot
        /// pass a property by ref, and DbItemHistory.Get passes this field by ref to
        /// DbBillerTrace.Read.
        /// </summary>
        internal BillerTraceInfo _BillerTrace;
        public ItemIdentifier ItemIdentifier
        {
            // Builds a new ItemIdentifier on every read from ItemID, ReturnItemID and
            // CreditItemID, so changing the returned object does not change this instance.
            get { return new ItemIdentifier() { ForwardItemID = ItemID, ReturnItemID = ReturnItemID, CreditItemID = CreditItemID }; }
        }
        public long? ItemID { get; set; }
        public long? ReturnItemID { get; set; }
        public long? CreditItemID { get; set; }
        public long? MatchItemID { get; set; }
        public long? MatchReturnItemID { get; set; }
        public string SequenceNum { get; set; }
        public DateTime? RecordedDateTime { get; set; }
        public string ClearingHistory { get; set; }
        public decimal? ItemAmount { get; set; }
        public int? ItemChannelID { get; set; }
        public string BOFDRoutingNum { get; set; }
        public DateTime? BOFDBusinessDate { get; set; }
        public string BOFDDepAccountNum { get; set; }
        public string BOFDSequenceNum { get; set; }
        public int? BOFDAddendCount { get; set; }
        public long? ReturnRef { get; set; }
        public string RRN
        {
            get
            {
                string ret = null;
                try
                {
                    // Nullable<long>.ToString gives an empty string when ReturnRef is null, so a
                    // missing reference reads as "", while 12345 reads as "12345".
                    ret = ReturnRef.ToString();
                }
                catch { ret = "NA"; }

                return ret;
            }
            set
            {
                try
                {
                    // A null value is ignored and leaves ReturnRef unchanged. Any exception from
                    // the ToLong conversion is swallowed, which also leaves ReturnRef as it was.
                    if (value != null)
                        ReturnRef = value.ToLong();
                }
                catch { }
            }
        }
        public string ItemChannelText
        {
            // Looked up through X9Settings.ChannelText on every read; nothing is cached here.
            get { return X9Settings.ChannelText(ItemChannelID); }
        }
        public BillerTraceInfo BillerTrace { get { return _BillerTrace; } set { _BillerTrace = value; } }


    }
}
