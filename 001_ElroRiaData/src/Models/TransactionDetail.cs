/*
 * Builds flat, display-ready rows for every item in a transaction. GetForTransaction loads the
 * items, maps each one through CopyFrom into a TransactionDetail with text forms of enums and
 * flags, and attaches the item's notes and, for check items only, its accounting rows. The
 * user-name helpers fall back to NotAvailable on blanks or errors. GetByItemType filters an
 * already built list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools;

namespace ElroRia.Data.Models {
  public class TransactionDetail {
    #region attributes

    public long TransactionId { get; set; }

    public string TransactionName { get; set; }

    public long BatchId { get; set; }

    public string BatchName { get; set; }

    public string Sequence { get; set; }

    public DateTime BatchCreateDate { get; set; }

    /// <summary>
    /// Placeholder returned by the user helpers when a name is blank, the item is null, or reading
    /// its context throws.
    /// </summary>
    public const string NotAvailable = "N/A";

    public string User { get; set; }

    public string ItemStatus { get; set; }

    public int? ItemType { get; set; }

    public string CashEquivalentType { get; set; }

    public string PayorName { get; set; }

    public string Exceptions { get; set; }

    public string DepositAccount { get; set; }

    public bool IsForeign { get; set; }

    /// <summary>
    /// The yes/no properties give display text for the matching boolean flags.
    /// </summary>
    public string IsForeignText {
      get {
        if (IsForeign) {
          return "yes";
        }

        return "no";
      }
    }

    public bool IsSendBack { get; set; }

    public string IsSendBackText {
      get {
        if (IsSendBack) {
          return "yes";
        }

        return "no";
      }
    }

    public bool NeedsRescan { get; set; }

    public string NeedsRescanText {
      get {
        if (NeedsRescan) {
          return "yes";
        }

        return "no";
      }
    }

    public string AuxOnUs { get; set; }

    public string Epc { get; set; }

    public string Routing { get; set; }

    public string OnUs { get; set; }

    public decimal Amount { get; set; }

    public string Account { get; set; }

    public string CheckNumber { get; set; }

    public string FrontImagePath { get; set; }

    public string RearImagePath { get; set; }

    public string FrontExtractImagePath { get; set; }

    public string RearExtractImagePath { get; set; }

    public string ApprovedByUserAndDate { get; set; }

    public List<ItemAccounting> Accounts { get; set; }

    public List<ItemNotes> ItemNotes { get; private set; }

    #endregion

    #region methods

    /// <summary>
    /// Uses none of this instance's fields. It runs one notes query per item and one accounting
    /// query per check item, in addition to the item query.
    /// </summary>
    public List<TransactionDetail> GetForTransaction(long transactionId) {
      var result = new List<TransactionDetail>();
      var itemRepo = new ItemRepository();
      var itemList = itemRepo.GetItemsByTransaction(transactionId, false);

      var itemNotesRepo = new ItemNotesRepository();

      foreach (var item in itemList) {
        var ti = CopyFrom(item);
        var accounts = new List<ItemAccounting>();
        // Items with a null type or a non-check type get an empty accounting list rather than
        // null.
        if (item.ItemType != null) {
          if (item.ItemType.Value == (int)Types.ItemType.Check) {
            var accRepo = new ItemAccountingRepository();
            accounts = accRepo.GetByItem(item.Id);
          }
        }

        ti.ItemNotes = itemNotesRepo.Get(item.Id);
        ti.Accounts = accounts;
        result.Add(ti);
      }

      return result;
    }
    
    /// <summary>
    /// A null ItemType counts as 0, so those rows match only an itemType whose value is 0.
    /// </summary>
    public static List<TransactionDetail> GetByItemType(List<TransactionDetail> itemList, ItemType itemType) {
      return itemList.Where(i => i.ItemType.GetValueOrDefault() == (int)itemType).ToList();
    }

    /// <summary>
    /// Null source values become defaults: ids 0, amount 0, sequence "0", and a missing
    /// cash-equivalent type becomes NotCashEquivalent. Status and cash type are stored as their
    /// enum descriptions.
    /// </summary>
    private TransactionDetail CopyFrom(Item item) {
      var result = new TransactionDetail {
        TransactionName = item.Context.TransactionName,
        BatchName = item.Context.BatchName,
        BatchCreateDate = item.Context.BatchCreateDate.GetValueOrDefault(),
        User = GetReservedOrLastAccessUserName(item),
        TransactionId = item.TransactionId.GetValueOrDefault(0),
        BatchId = item.BatchId.GetValueOrDefault(0),
        Amount = item.Amount.GetValueOrDefault(),
        AuxOnUs = item.AuxOnUs,
        DepositAccount = item.DepositAccount,
        CashEquivalentType = ((Types.CashEquivalentType)item.CashEquivalent.GetValueOrDefault(Types.CashEquivalentType.NotCashEquivalent)).GetEnumValueDescription(),
        Epc = item.Epc,
        Exceptions = item.ReviewReasonText,
        FrontExtractImagePath = item.FrontImageExtractPath,
        RearExtractImagePath = item.RearImageExtractPath,
        FrontImagePath = item.FrontImagePath,
        RearImagePath = item.RearImagePath,
        IsForeign = item.IsForeign.GetValueOrDefault(false),
        IsSendBack = item.IsSendBack.GetValueOrDefault(false),
        ItemStatus = ((Types.ItemStatus)item.ItemStatus.GetValueOrDefault(0)).GetEnumValueDescription(),
        ItemType = item.ItemType,
        OnUs = item.OnUs,
        PayorName = item.PayorName,
        Routing = item.RoutingNumber,
        Sequence = item.Sequence.GetValueOrDefault(0).ToString(),
        Account = item.Account,
        CheckNumber = item.CheckNumber,
        NeedsRescan = item.NeedsRescan,
        ApprovedByUserAndDate = GetBatchApprovedUserWithDate(item)
      };
      return result;
    }

    /// <summary>
    /// Gets the user name of the user holding the item or, if none, of the last user to access it
    /// </summary>
    private string GetReservedOrLastAccessUserName(Item item) {
      string result = NotAvailable;
      try {
        if (item == null)
          return NotAvailable;
        // A positive InUseUserId means the item is held, so the holder's name is used; otherwise
        // the last user to access it is used.
        if (item.Context.InUseUserId.GetValueOrDefault(0) > 0) {
          result = item.Context.InUseUserName;
        } else {
          result = item.Context.LastAccessUserName;
        }
      } catch {
        return NotAvailable;
      } finally {
        // Runs before the normal return, so a blank name becomes NotAvailable.
        if (string.IsNullOrWhiteSpace(result)) result = NotAvailable;
      }
      return result;
    }

    /// <summary>
    /// Produces the approving user followed by the approval date. With a date but no user the
    /// result is "N/A" plus the date; with neither it is just "N/A". Any exception also gives
    /// "N/A".
    /// </summary>
    private string GetBatchApprovedUserWithDate(Item item) {
      var result = NotAvailable;
      try {
        if (item == null)
          return NotAvailable;

        if (!string.IsNullOrWhiteSpace(item.Context.BatchApprovedUser)) {
          result = item.Context.BatchApprovedUser;
        }
        if (item.Context.BatchApprovedDate.HasValue) {
          result = string.Format("{0} {1}", result, item.Context.BatchApprovedDate);
        }
      } catch {
        return NotAvailable;
      }
      return result;
    }
    #endregion
  }
}
