/*
 * WCF data contract carrying changes for an item, serialized in Order 0 to 21. It covers MICR
 * fields, Override values for endorsement, deposit account and BOFD sequence, notes and names,
 * dates, category, status, amount and return details. Every value-type member is nullable. A value
 * the caller leaves out therefore arrives as null, which code reading it can tell apart from a
 * real zero, false or date.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrUpdateInfo : IExtensibleDataObject
    {
        [DataMember(Order = 0)]
        public string AuxOnUs { get; set; }
        [DataMember(Order = 1)]
        public string EPC { get; set; }
        [DataMember(Order = 2)]
        public string RoutingNumber { get; set; }
        [DataMember(Order = 3)]
        public string OnUs { get; set; }
        [DataMember(Order = 4)]
        public DateTime? OverrideEndorsementDate { get; set; }
        [DataMember(Order = 5)]
        public string OverrideEndorsementSequence { get; set; }
        [DataMember(Order = 6)]
        public string OverrideDepositAccount { get; set; }
        [DataMember(Order = 7)]
        public string OverrideBOFDSequence { get; set; }
        [DataMember(Order = 8)]
        public string PostingNote { get; set; }
        [DataMember(Order = 9)]
        public string PayeeName { get; set; }
        [DataMember(Order = 10)]
        public string MakerName { get; set; }
        [DataMember(Order = 11)]
        public DateTime? DepositDate { get; set; }
        [DataMember(Order = 12)]
        public int? ReassignItemCategoryID { get; set; }
        [DataMember(Order = 13)]
        public DateTime? CheckDate { get; set; }
        [DataMember(Order = 14)]
        public int? ReturnStatus { get; set; }
        /// <summary>
        /// A bool? with three states: null when not sent, or an explicit true or false.
        /// </summary>
        [DataMember(Order = 15)]
        public bool? ForceOverrideDepositAccount { get; set; }
        [DataMember(Order = 16)]
        public bool? ForceRematch { get; set; }
        [DataMember(Order = 17)]
        public int? ItemCategoryID { get; set; }
        [DataMember(Order = 18)]
        public int? ItemStatus { get; set; }
        [DataMember(Order = 19)]
        public decimal? Amount { get; set; }
        [DataMember(Order = 20)]
        public string ReturnRoutingNumber { get; set; }
        [DataMember(Order = 21)]
        public string ReturnReasonCode { get; set; }

        /// <summary>
        /// Holds unknown members received in a message so they are written back out when this
        /// object is serialized again.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
