/*
 * Ties the three required Item properties, CustomReference, CheckNumber and Sequence, to their
 * [Description] texts and works with them by name. A static dictionary maps description to
 * property name for lookups in both directions. IsItemFieldMissing and GetRequiredItemFieldValue
 * switch on the property name to test or read the value. GetRequiredItemFieldFormattedValue fits
 * that value to a cash letter field's width. Names outside the three fall through every switch
 * untouched.
 */
using System.Collections.Generic;
using System.Linq;

using ElroRia.Data.Models;

using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Types
{
    public class ItemRequiredFields
    {
        /// <summary>
        /// Built once when the type initializes. If two of the properties had the same description
        /// text, the duplicate key would make the initializer throw and leave the type unusable.
        /// </summary>
        public static Dictionary<string, string> ItemDescriptionAndFieldName = new Dictionary<string, string>
        {
            { typeof(Item).GetPropertyDescription(nameof(Item.CustomReference)), nameof(Item.CustomReference) },
            { typeof(Item).GetPropertyDescription(nameof(Item.CheckNumber)), nameof(Item.CheckNumber) },
            { typeof(Item).GetPropertyDescription(nameof(Item.Sequence)), nameof(Item.Sequence) }
        };

        /// <summary>
        /// Must stay below the dictionary: static initializers run in text order, so if moved above
        /// it, this line would read Keys from a field that is still null.
        /// </summary>
        public static readonly List<string> ItemRequiredFieldsDescriptionList = ItemDescriptionAndFieldName.Keys.ToList();

        public ItemRequiredFields()
        {
        }

        public string ToFieldName(string description)
        {
            string value;
            if(ItemDescriptionAndFieldName.TryGetValue(description, out value))
            {
                return value;
            }
            return string.Empty;
        }

        /// <summary>
        /// Unlike ToFieldName, an unknown name returns null here, because FirstOrDefault yields a
        /// default pair whose Key is null.
        /// </summary>
        public string ToDescription(string fieldname)
        {
            return ItemDescriptionAndFieldName.FirstOrDefault(x => x.Value == fieldname).Key;
        }

        /// <summary>
        /// Whitespace-only strings count as missing, and an unknown field name returns false.
        /// </summary>
        public static bool IsItemFieldMissing(string fieldName, Item item)
        {
            bool isMissing = false;

            switch (fieldName)
            {
                case nameof(Item.CustomReference):
                    if (string.IsNullOrWhiteSpace(item.CustomReference))
                    {
                        isMissing = true;
                    }
                    break;
                case nameof(Item.CheckNumber):
                    if (string.IsNullOrWhiteSpace(item.CheckNumber))
                    {
                        isMissing = true;
                    }
                    break;
                case nameof(Item.Sequence):
                    if (item.Sequence == null)
                    {
                        isMissing = true;
                    }
                    break;
            }

            return isMissing;
        }

        public static string GetRequiredItemFieldValue(string fieldName, Item item)
        {
            string value = string.Empty;

            switch (fieldName)
            {
                case nameof(Item.CustomReference):
                    if (!string.IsNullOrWhiteSpace(item.CustomReference))
                    {
                        value = item.CustomReference;
                    }
                    break;
                case nameof(Item.CheckNumber):
                    if (!string.IsNullOrWhiteSpace(item.CheckNumber))
                    {
                        value = item.CheckNumber;
                    }
                    break;
                case nameof(Item.Sequence):
                    if (item.Sequence != null)
                    {
                        value = item.Sequence.ToString();
                    }
                    break;
            }

            return value;
        }

        public static string GetRequiredItemFieldFormattedValue(CashLetterRecordField cashLetterRecordField, Item item)
        {
            return GetFormattedValue(GetRequiredItemFieldValue(cashLetterRecordField.ItemTableFieldName, item), cashLetterRecordField.SizeMaximum, cashLetterRecordField.JustifyRight);
        }

        /// <summary>
        /// A null or non-positive size returns the value unchanged. Longer values are cut to size
        /// and shorter ones are padded with spaces. "1234" at size 6 becomes "1234  ", or "  1234"
        /// when justifyRight is true, and "1234567" at size 4 becomes "1234".
        /// </summary>
        private static string GetFormattedValue(string value, int? size, bool? justifyRight)
        {
            string formattedValue = value;

            if (size != null && size > 0)
            {
                if (value.Length > size)
                {
                    formattedValue = value.Substring(0, size ?? 0); // truncate
                }
                else
                {
                    if (justifyRight == null || justifyRight == false)
                    {
                        formattedValue = formattedValue.PadRight((int)size); // pad right
                    }
                    else
                    {
                        formattedValue = formattedValue.PadLeft((int)size); // pad left
                    }
                }
            }

            return formattedValue;
        }
    }
}
