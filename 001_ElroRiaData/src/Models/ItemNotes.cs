using ElroRia.Data;
using System;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Item-level notes.
    /// </summary>
    public class ItemNotes
    {
        /// <summary>
        /// Max length of notes
        /// </summary>
        public const int MaximumNotesSize = 500;

        /// <summary>
        /// ItemNotes id.
        /// </summary>
        public long Id { get; set; }

        /// <summary>
        /// Item id associated with the notes.
        /// </summary>
        public long ItemId { get; set; }

        /// <summary>
        /// The last time the notes were updated.
        /// </summary>
        public DateTime LastUpdated { get; set; }

        /// <summary>
        /// The content of the notes.
        /// </summary>
        public string Notes { get; set; }

        /// <summary>
        /// The id of the user who created the notes.
        /// </summary>
        public int UserId { get; set; }

        /// <summary>
        /// The name of the user who created the notes.
        /// </summary>
        public string UserName { get; protected set; }
        
        /// <summary>
        /// The name of the user who created the notes, in short format.
        /// </summary>
        public string UserNameShort
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(UserName))
                {
                    // Only called for a non-blank UserName; blank or missing names give an empty
                    // string.
                    return Models.User.GetShortName(this.UserName);
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// When there is an error example when calling IsValid() 
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Validates the notes information.
        /// </summary>
        /// <returns>Whether the item notes are valid.</returns>
        public bool IsValid()
        {
            // All checks run even after one fails, so ErrorMessage lists every problem, each
            // ending in ". ".
            var valid = true;
            ErrorMessage = string.Empty;
            if (ItemId <= 0)
            {
                this.ErrorMessage += "The item id associated with the item notes must be specified. ";
                valid = false;
            }
            if (this.UserId <= 0)
            {
                this.ErrorMessage += "The user Id who created the notes must be provided. ";
                valid = false;
            }
            // A whitespace-only note passes this check, because only null and empty are rejected.
            if (string.IsNullOrEmpty(this.Notes))
            {
                valid = false;
                this.ErrorMessage += "Notes cannot be empty. ";
            }
            // Length limit is 500 characters, inclusive: 500 passes, 501 fails.
            if (this.Notes != null && this.Notes.Length > MaximumNotesSize)
            {
                valid = false;
                this.ErrorMessage += "Notes cannot be longer than " + MaximumNotesSize + ". ";
            }
            // Side effect: an unset LastUpdated is stamped with local time during validation, even
            // when the result is false.
            if (this.LastUpdated == DateTime.MinValue)
            {
                this.LastUpdated = DateTime.Now;
            }
            
            return valid;
        }
    }
}
