/*
 * Transaction record with a self-check that gathers every rule failure into ErrorMessage, plus two
 * static helpers that build transaction names either from a time stamp or from a truncated
 * filename and a sequence number.
 */
using System;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models {
  public class Transaction {
    #region attributes

    public const string DefaultNamePrefix = "Trans";

    public long Id { get; set; }

    public long BatchId { get; set; }

    public long? SectionId { get; set; }

    public string Name { get; set; }

    public string Filename { get; set; }

    public int? Status { get; set; }

    public int SortOrder { get; set; }

    public string ErrorMessage { get; private set; }

    public int? ItemCount { get; set; }

    public int? CheckItemCount { get; set; }

    public decimal? CheckItemAmount { get; set; }

    public string NotesPreview { get; set; }

    #endregion

    #region methods

    /// <summary>
    /// Every rule is checked, so all failures build up in ErrorMessage, with each new message
    /// appended after the earlier text. For example, BatchId 0 with a blank Name gives "Batch must
    /// be specified for transaction.  transaction name must be specified."
    /// </summary>
    public bool IsValid() {
      ErrorMessage = string.Empty;
      var result = true;
      if (BatchId <= 0) {
        ErrorMessage = "Batch must be specified for transaction. ";
        result = false;
      }

      if (string.IsNullOrWhiteSpace(Name)) {
        ErrorMessage = string.Format("{0} transaction name must be specified.", ErrorMessage);
        result = false;
      }

      if (string.IsNullOrWhiteSpace(Filename)) {
        ErrorMessage = string.Format("{0} filename and path must be specified.", ErrorMessage);
        result = false;
      }

      // Sort order is required only for transactions that already have an Id.
      if (Id > 0 && SortOrder <= 0) {
        ErrorMessage = string.Format("{0} display order must be specified for transaction {1} (id {2}).", ErrorMessage, Name,
          Id);
        result = false;
      }

      return result;
    }

    /// <summary>
    /// Removes special characters from the prefix, then appends the current time in the given zone,
    /// formatted by Tommssfff.
    /// </summary>
    public static string CreateName(TimeZoneInfo zone, string prefix = DefaultNamePrefix) {
      return string.Format("{0}{1}", prefix.RemoveSpecialCharacters(), DateTimeEx.NowInTimeZone(zone).Tommssfff());
    }

    public static string CreateName(string filename, int sequenceNumber) {
      // Keeps only the first 16 characters, so "ABCDEFGHIJKLMNOPQRS" with 7 becomes
      // "ABCDEFGHIJKLMNOP-7".
      if (filename.Length > 16) {
        filename = filename.Substring(0, 16);
      }

      return string.Format("{0}-{1}", filename, sequenceNumber);
    }

    #endregion
  }
}
