/*
 * WCF data contract that names an item by its optional forward, return and credit IDs, each of
 * which may be null.
 */
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrItemIdentifier : IExtensibleDataObject
    {
        [DataMember(Order = 0)]
        public long? ForwardItemID { get; set; }
        [DataMember(Order = 2)]
        public long? ReturnItemID { get; set; }
        [DataMember(Order = 3)]
        public long? CreditItemID { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
