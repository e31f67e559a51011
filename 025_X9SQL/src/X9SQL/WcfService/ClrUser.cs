/*
 * WCF data contract that carries only a user's integer ID, which defaults to 0 when missing.
 */
using System.Runtime.Serialization;
using System.ServiceModel;

namespace X9SQL.WcfService
{
    [DataContract]
    public class ClrUser : IExtensibleDataObject
    {
        [DataMember(Order = 0)]
        public int UserID { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
