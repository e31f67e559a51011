/*
 * WCF data contract for a paper item. It holds the front and rear images as byte arrays, the
 * MICR-style fields and optional posting and return details, all serialized in their Order values.
 * All of its value-type members are nullable, so a member left out of a message reads back as
 * null.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrPaperItemInfo : IExtensibleDataObject
    {
        /// <summary>
        /// The DataContractSerializer writes byte arrays as base64 text in XML, so large images
        /// make the message noticeably bigger.
        /// </summary>
        [DataMember(Order = 0)]
        public byte[] FrontImage { get; set; }
        [DataMember(Order = 1)]
        public byte[] RearImage { get; set; }
        [DataMember(Order = 2)]
        public string OnUs { get; set; }
        [DataMember(Order = 3)]
        public string AuxOnUs { get; set; }
        [DataMember(Order = 4)]
        public string EPC { get; set; }
        [DataMember(Order = 5)]
        public string RoutingNum { get; set; }
        [DataMember(Order = 7)]
        public decimal? ItemAmount { get; set; }
        [DataMember(Order = 8)]
        public long? ReturnRef { get; set; }
        [DataMember(Order = 9)]
        public char? ReturnReason { get; set; }
        [DataMember(Order = 10)]
        public DateTime? BusinessDate { get; set; }
        [DataMember(Order = 11)]
        public string EndoringSeqNum { get; set; }
        [DataMember(Order = 12)]
        public string BOFDSeqNum { get; set; }
        [DataMember(Order = 13)]
        public string DepositAccountNum { get; set; }
        [DataMember(Order = 14)]
        public string SourceGeneralLedger { get; set; }
        [DataMember(Order = 15)]
        public bool? GenerateLetter { get; set; }
        [DataMember(Order = 16)]
        public bool? DoGLAdjustment { get; set; }
        [DataMember(Order = 17)]
        public string InformationNote { get; set; }
        [DataMember(Order = 18)]
        public string OriginalFilename { get; set; }
        [DataMember(Order = 19)]
        public string ReturnCatalystReason { get; set; }

        /// <summary>
        /// Keeps members this contract does not know about, so a round trip through this type keeps
        /// them.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
