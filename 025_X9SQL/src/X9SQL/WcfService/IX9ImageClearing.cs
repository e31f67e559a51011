/*
 * Declares the operations a WCF service exposes: fetching image bytes, acting on an identified
 * item and its accounts for a user, adding paper items, and reporting health or reloading
 * configuration. Most operations return a ClrResult.
 */
using System;
using System.ServiceModel;

namespace X9SQL.WcfService
{
  [ServiceContract]
  public interface IX9ImageClearing
  {
    /// <summary>
    /// WCF carries the out floats imageX and imageY back in the reply together with the byte array,
    /// so one call returns all three.
    /// </summary>
    [OperationContract]
    byte[] Get(
      out float imageX,
      out float imageY,
      string filename,
      string format,
      long offset,
      int cb,
      string mods,
      int w,
      int h,
      DateTime busDate);

    /// <summary>
    /// Both ids are nullable, so a caller may send either one with no value.
    /// </summary>
    [OperationContract]
    ClrResult DoActionItem(
      int? ActionID,
      int? CloseStatusID,
      ClrUser user,
      ClrItemIdentifier iid,
      ClrUpdateInfo info);

    [OperationContract]
    ClrResult AddItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);

    [OperationContract]
    ClrResult UpdateItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);

    [OperationContract]
    ClrResult CloseItemAccounts(ClrUser user, ClrItemIdentifier iid);

    [OperationContract]
    ClrResult SystemStatus();

    [OperationContract]
    ClrResult AddPaperItem(ClrUser user, ClrPaperItemInfo info, bool match);

    [OperationContract]
    long GetReturnRefForPaperItem();

    [OperationContract]
    string GetSourceGeneralLedger();

    [OperationContract]
    bool IsSOAHealthy();

    [OperationContract]
    ClrResult ReloadSettings();

    [OperationContract]
    ClrResult ReloadBusinessDays();
  }
}
