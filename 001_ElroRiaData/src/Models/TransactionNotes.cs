/*
 * Note attached to a transaction, with a short display form of the author's name and a validation
 * step that gathers every failure and also stamps LastUpdated when it is unset.
 */
using System;

namespace ElroRia.Data.Models {
  public class TransactionNotes {
    #region attributes

    /// <summary>
    /// Notes longer than this fail IsValid: 500 characters pass and 501 fail.
    /// </summary>
    public const int MaximumNotesSize = 500;

    public long Id { get; set; }

    public long TransactionId { get; set; }

    public DateTime LastUpdated { get; set; }

    public string Notes { get; set; }

    public int UserId { get; set; }

    public string UserName { get; protected set; }

    /// <summary>
    /// Empty when UserName is blank; otherwise the name is shortened by User.GetShortName.
    /// </summary>
    public string UserNameShort {
      get {
        if (!string.IsNullOrWhiteSpace(UserName)) {
          return User.GetShortName(UserName);
        }

        return string.Empty;
      }
    }

    public string ErrorMessage { get; private set; }

    #endregion

    #region methods

    /// <summary>
    /// Checks every rule, so all messages build up in ErrorMessage. Whitespace-only notes pass
    /// because only null or empty text is rejected.
    /// </summary>
    public bool IsValid() {
      var result = true;
      ErrorMessage = string.Empty;
      if (TransactionId <= 0) {
        ErrorMessage += "The transaction id associated with the item notes must be specified. ";
        result = false;
      }

      if (UserId <= 0) {
        ErrorMessage += "The user Id who created the notes must be provided. ";
        result = false;
      }

      if (string.IsNullOrEmpty(Notes)) {
        result = false;
        ErrorMessage += "Notes cannot be empty. ";
      }

      if (Notes != null && Notes.Length > MaximumNotesSize) {
        result = false;
        ErrorMessage += "Notes cannot be longer than " + MaximumNotesSize + ". ";
      }

      // This runs even when validation fails, setting an unset LastUpdated to the local current
      // time.
      if (LastUpdated == DateTime.MinValue) {
        LastUpdated = DateTime.Now;
      }

      return result;
    }

    #endregion
  }
}
