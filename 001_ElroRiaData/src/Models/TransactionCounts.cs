/*
 * Plain holder of per-transaction totals keyed by TransactionId; every count and amount is
 * nullable, so a missing value stays distinct from zero.
 */
namespace ElroRia.Data.Models {
  public class TransactionCounts {
    #region attributes

    public long TransactionId { get; set; }

    public int? ItemCount { get; set; }

    public decimal? ItemAmount { get; set; }

    public int? CheckItemCount { get; set; }

    public decimal? CheckItemAmount { get; set; }

    public int? NonCheckItemCount { get; set; }

    public int? CouponCount { get; set; }

    public decimal? CouponAmount { get; set; }

    public int? EnvelopeCount { get; set; }

    #endregion
  }
}
