/*
 * Client-side WCF contract for an image-clearing service, plus the return-code enum that its
 * results carry. A channel built on IX9ImageClearing under the configuration name in its attribute
 * sends each method as a remote operation. ClrReturnCode travels by member name, so the names, not
 * the numbers, have to match the service.
 */
namespace X9ImageClearingRef
{
    /// <summary>
    /// Client side of the X9SQL service's contract (X9SQL.WcfService.IX9ImageClearing): same operations,
    /// same order, same default namespace (tempuri.org), so the actions match the service's.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName = "X9ImageClearingRef.IX9ImageClearing")]
    public interface IX9ImageClearing
    {
        /// <summary>
        /// Returns the image bytes and gives imageX and imageY through out parameters; the call
        /// sends filename, format, offset, cb, mods, w, h and busDate.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute()]
        byte[] Get(out float imageX, out float imageY, string filename, string format, long offset, int cb, string mods, int w, int h, System.DateTime busDate);

        /// <summary>
        /// Both IDs are nullable, so either one may be sent as null.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute()]
        ClrResult DoActionItem(System.Nullable<int> ActionID, System.Nullable<int> CloseStatusID, ClrUser user, ClrItemIdentifier iid, ClrUpdateInfo info);

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult AddItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult UpdateItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult CloseItemAccounts(ClrUser user, ClrItemIdentifier iid);

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult SystemStatus();

        /// <summary>
        /// match is passed as a plain flag along with the user and the paper item details.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute()]
        ClrResult AddPaperItem(ClrUser user, ClrPaperItemInfo info, bool match);

        /// <summary>
        /// Takes no arguments and returns a long.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute()]
        long GetReturnRefForPaperItem();

        [System.ServiceModel.OperationContractAttribute()]
        string GetSourceGeneralLedger();

        [System.ServiceModel.OperationContractAttribute()]
        bool IsSOAHealthy();

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult ReloadSettings();

        [System.ServiceModel.OperationContractAttribute()]
        ClrResult ReloadBusinessDays();
    }

    /// <summary>The service's ClrReturnCode data contract (sent by member name).</summary>
    [System.Runtime.Serialization.DataContractAttribute(Name = "ClrReturnCode", Namespace = "http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    public enum ClrReturnCode
    {
        /// <summary>
        /// Values are not in declaration order: ExternalServiceIsDown is 7 but is listed before 5
        /// and 6, and 9 is absent. Code that compares by number must use these values, not
        /// positions.
        /// </summary>
        [System.Runtime.Serialization.EnumMemberAttribute()] Success = 0,
        [System.Runtime.Serialization.EnumMemberAttribute()] Error = 1,
        [System.Runtime.Serialization.EnumMemberAttribute()] ServerIsDown = 2,
        [System.Runtime.Serialization.EnumMemberAttribute()] DatabaseIsDown = 3,
        [System.Runtime.Serialization.EnumMemberAttribute()] AccountSystemIsDown = 4,
        [System.Runtime.Serialization.EnumMemberAttribute()] ExternalServiceIsDown = 7,
        [System.Runtime.Serialization.EnumMemberAttribute()] NotImplemented = 5,
        [System.Runtime.Serialization.EnumMemberAttribute()] PartiallyImplemented = 6,
        [System.Runtime.Serialization.EnumMemberAttribute()] NotAdjusted = 8,
        [System.Runtime.Serialization.EnumMemberAttribute()] SuccessButReportMessage = 10,
        [System.Runtime.Serialization.EnumMemberAttribute()] ServerIsDownOrSlow = 11,
    }
}
