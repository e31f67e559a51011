/*
 * Describes one field override in a cash letter record: the record number and field, a literal
 * Value or an item-table field name to fill it from, and either every occurrence (SetAll) or one
 * position given by cash letter, bundle and item numbers. IsValid checks the ranges and the rules
 * that exclude each other, and clears and rebuilds ErrorMessage on each call.
 */
using System.Runtime.CompilerServices;

using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class CashLetterRecordField
    {
        #region Attributes and Properties
        public int Id { get; set; }
        public int CashLetterFormatId { get; set; }
        public int RecordNumber { get; set; }
        public int Field { get; set; }
        public string Value { get; set; }
        public bool SetAll { get; set; }
        public int? CashLetter { get; set; }
        public int? Bundle { get; set; }
        public int? Item { get; set; }
        public bool AfterConversion { get; set; }
        public string ItemTableFieldName { get; set; }
        public bool Required { get; set; } 
        public int? SizeMaximum { get; set; }
        public bool? JustifyRight { get; set; }
        public string ErrorMessage { get; set; }
        /// <summary>
        /// True only when cash letter, bundle and item are all set; if any one is null it is not a
        /// single-position override.
        /// </summary>
        public bool IsSingle
        {
            get
            {
                if (CashLetter != null)
                {
                    if (Bundle != null)
                    {
                        if (Item != null)
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
        }

        #endregion

        /// <summary>
        /// Every check runs and appends its own message, so several problems can be reported in one
        /// ErrorMessage.
        /// </summary>
        public bool IsValid()
        {
            var valid = true;

            ErrorMessage = string.Empty;

            // An override for all occurrences must leave cash letter, bundle and item all null.
            if (SetAll)
            {
                if (CashLetter != null || Bundle != null || Item != null)
                {
                    valid = false;
                    ErrorMessage += "Cash letter, bundle, and item can only be specified for cash letter record fields that set a single field (not all fields). ";
                }
            }

            // Accepts 1 through 99, so 0 and 100 both fail; cash letter and item use the same
            // range, and bundle allows up to 999.
            if (RecordNumber <= 0 || RecordNumber > 99)
            {
                valid = false;
                ErrorMessage += "Record number must be numeric between 0 and 99. ";
            }

            if (Field <= 0 || Field > 99)
            {
                valid = false;
                ErrorMessage += "Field must be numeric between 0 and 99. ";
            }

            if (CashLetter != null)
            {
                if (CashLetter <= 0 || CashLetter > 99)
                {
                    valid = false;
                    ErrorMessage += "Cash letter must be numeric between 0 and 99. ";
                }
            }

            if (Bundle != null)
            {
                if (Bundle <= 0 || Bundle > 999)
                {
                    valid = false;
                    ErrorMessage += "Bundle must be numeric between 0 and 999. ";
                }
            }

            if (Item != null)
            {
                if (Item <= 0 || Item > 99)
                {
                    valid = false;
                    ErrorMessage += "Item must be numeric between 0 and 99. ";
                }
            }

            // Value and ItemTableFieldName can't both be given; leaving both blank passes this
            // check.
            if (!string.IsNullOrWhiteSpace(ItemTableFieldName) && !string.IsNullOrWhiteSpace(Value))
            {
                valid = false;
                ErrorMessage += "Only Value or Item table field name can be specified.";
            }

            // The name must equal one of the field names stored as values in
            // ItemRequiredFields.ItemDescriptionAndFieldName; ContainsValue uses default string
            // equality, so case matters.
            if (!string.IsNullOrWhiteSpace(ItemTableFieldName) && !ItemRequiredFields.ItemDescriptionAndFieldName.ContainsValue(ItemTableFieldName))
            {
                valid = false;
                ErrorMessage += "Item table field name must be equal to a valid field name option.";
            }

            return valid;
        }
    }
}
