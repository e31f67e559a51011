/*
 * Defines the status codes that service operations report. It is marked as a data contract, so WCF
 * serializes each member by its name.
 */
using System.Runtime.Serialization;

namespace X9SQL.WcfService
{
  [DataContract]
  public enum ClrReturnCode
  {
    [EnumMember] Success = 0,
    [EnumMember] Error = 1,
    [EnumMember] ServerIsDown = 2,
    [EnumMember] DatabaseIsDown = 3,
    [EnumMember] AccountSystemIsDown = 4,
    /// <summary>
    /// The values are explicit, so their order in the list does not matter: 7 sits between 4 and 5
    /// and still keeps its own number.
    /// </summary>
    [EnumMember] ExternalServiceIsDown = 7,
    [EnumMember] NotImplemented = 5,
    [EnumMember] PartiallyImplemented = 6,
    [EnumMember] NotAdjusted = 8,
    [EnumMember] SuccessButReportMessage = 10, // 0x0000000A
    [EnumMember] ServerIsDownOrSlow = 11, // 0x0000000B
  }
}
