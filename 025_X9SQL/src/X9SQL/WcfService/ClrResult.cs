/*
 * WCF data contract returned from service calls. It carries a ClrReturnCode and message, plus an
 * optional category, status and return item ID.
 */
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrResult : IExtensibleDataObject
    {
        /// <summary>
        /// This enum is not nullable, so if it is missing from a message it reads back as the
        /// enum's zero value.
        /// </summary>
        [DataMember(Order = 0)]
        public ClrReturnCode ReturnCode { get; set; }
        [DataMember(Order = 1)]
        public string Message { get; set; }
        [DataMember(Order = 2)]
        public int? ItemCategoryID { get; set; }
        [DataMember(Order = 3)]
        public int? ItemStatus { get; set; }
        [DataMember(Order = 4)]
        public long? ReturnItemID { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
