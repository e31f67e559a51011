/*
 * Serializable set of optional transaction filters: batch, name, status, and a row window where
 * StartRow starts at 0 and MaxRows has no default.
 */
using System;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models {
  [Serializable]
  public class TransactionCriteria {
    #region attributes

    public long? BatchId { get; set; }

    public string TransactionName { get; set; }

    public TransactionStatus? TransactionStatus { get; set; }

    public int? StartRow { get; set; } = 0;

    public int? MaxRows { get; set; }

    #endregion
  }
}
