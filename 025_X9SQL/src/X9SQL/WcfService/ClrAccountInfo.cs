/*
 * WCF data contract for account details of an item, with members serialized in their Order values
 * 0 to 18. The nullable members come out as null when a message leaves them out. OriginalDate and
 * ChangeAccountNum are not nullable, so if they are missing they get their defaults,
 * DateTime.MinValue and false.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrAccountInfo : IExtensibleDataObject
    {
        [DataMember(Order = 0)]
        public string Account { get; set; }
        [DataMember(Order = 1)]
        public decimal? Amount { get; set; }
        [DataMember(Order = 2)]
        public string RRN { get; set; }
        [DataMember(Order = 3)]
        public string ChannelName { get; set; }
        [DataMember(Order = 4)]
        public DateTime OriginalDate { get; set; }
        [DataMember(Order = 5)]
        public int? ItemCategoryID { get; set; }
        [DataMember(Order = 6)]
        public long? ItemAccountID { get; set; }
        [DataMember(Order = 7)]
        public int? TargetCloseStatus { get; set; }
        [DataMember(Order = 8)]
        public decimal? FeeAmount { get; set; }
        [DataMember(Order = 9)]
        public bool ChangeAccountNum { get; set; }
        [DataMember(Order = 10)]
        public int? ChargedOffStatus { get; set; }
        [DataMember(Order = 11)]
        public DateTime? DepositDate { get; set; }
        [DataMember(Order = 12)]
        public string CheckAccount { get; set; }
        [DataMember(Order = 13)]
        public string CheckNumber { get; set; }
        [DataMember(Order = 14)]
        public string SequenceNum { get; set; }
        [DataMember(Order = 15)]
        public string ReturnReasonCode { get; set; }
        [DataMember(Order = 16)]
        public string AccountType { get; set; }
        [DataMember(Order = 17)]
        public string BankName { get; set; }
        [DataMember(Order = 18)]
        public string AccountSubType { get; set; }

        /// <summary>
        /// Implementing IExtensibleDataObject keeps members this contract does not know about. The
        /// DataContractSerializer stores them here on read and writes them back on write, so older
        /// and newer callers can round-trip each other's data.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
