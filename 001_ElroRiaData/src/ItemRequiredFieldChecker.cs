/*
 * Works out which item fields a cash letter format requires and flags items that lack them. The
 * constructor loads the required fields once for the given format and sets HasRequiredFields, and
 * every later check reads that list. Each missing field found on an item adds the MissingData
 * error focus and sets the item's status to WaitingForReview. The check methods return whether any
 * item was flagged.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElroRia.Data
{
    public class ItemRequiredFieldChecker
    {
        public bool HasRequiredFields { get; private set; }
        public List<CashLetterRecordField> RequiredFields { get; private set; }

        /// <summary>
        /// A null format, or one with an Id of zero or below, throws before any lookup.
        /// </summary>
        public ItemRequiredFieldChecker(CashLetterFormat cashLetterFormat)
        {
            if (cashLetterFormat == null || cashLetterFormat.Id <= 0)
            {
                throw new System.ArgumentNullException(nameof(cashLetterFormat), "Cash letter format is required.");
            }
            RequiredFields = new CashLetterRecordFieldRepository().GetRequiredFields(cashLetterFormat.Id);
            if (RequiredFields.Count > 0)
            {
                HasRequiredFields = true;
            }
        }

        /// <summary>
        /// Checks every required field on every item without stopping at the first hit, so all
        /// items lacking any field are flagged. Returns false for an empty list or a format with no
        /// required fields.
        /// </summary>
        public bool MarkRequiredFieldsMissing(List<Item> itemList)
        {
            bool returnValue = false;
            if (HasRequiredFields)
            {
                foreach (CashLetterRecordField requiredField in RequiredFields)
                {
                    //Check each required field
                    if (MarkMissingItemFields(itemList, requiredField.ItemTableFieldName))
                    {
                        returnValue = true;
                    }
                }
            }
            return returnValue;
        }
        public bool MarkRequiredFieldsMissing(Item item)
        {
            bool returnValue = false;
            if (HasRequiredFields)
            {
                foreach (CashLetterRecordField requiredField in RequiredFields)
                {
                    //Check each required field
                    if (SetMissingFieldStatus(item, requiredField.ItemTableFieldName))
                    {
                        returnValue = true;
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Compares the name with ItemTableFieldName using exact, case-sensitive string equality.
        /// </summary>
        public bool Contains(string itemFieldName)
        {
            bool returnValue = false;
            if (HasRequiredFields)
            {
                if (RequiredFields.FirstOrDefault(x => x.ItemTableFieldName == itemFieldName) != null)
                {
                    returnValue = true;
                }
            }
            return returnValue;
        }

        private bool MarkMissingItemFields(List<Item> itemList, string itemFieldName)
        {
            bool returnValue = false;
            foreach (Item item in itemList)
            {
                if (SetMissingFieldStatus(item, itemFieldName))
                {
                    returnValue = true;
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Items that pass the check are left as they are; their status is not reset here.
        /// </summary>
        private bool SetMissingFieldStatus(Item item, string itemFieldName)
        {
            bool returnValue = false;
            if (ItemRequiredFields.IsItemFieldMissing(itemFieldName, item))
            {
                item.AddFocus(ErrorFocus.MissingData);
                item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                returnValue = true;
            }
            return returnValue;
        }

    }
}
