/*
 * Flags check items that have no deposit account so they go to review, but only when the instance
 * config enables account exceptions.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using System;
using System.Collections.Generic;

namespace ElroRia.Data
{
    public class ItemAccountMissingExceptionChecker
    {
        InstanceConfig _instanceConfig;

        #region Constructors

        public ItemAccountMissingExceptionChecker(InstanceConfig instanceConfig)
        {
            if(instanceConfig == null)
            {
                throw new ArgumentNullException(nameof(instanceConfig), "Instance config settings required.");
            }
            _instanceConfig = instanceConfig;
        }

        #endregion Constructors

        #region Public Functions

        public bool MarkAccountMissing(Item item) 
        {
            // A null or false setting disables the checker: nothing is changed, and false is
            // returned.
            if (!_instanceConfig.MarkAccountExceptions.GetValueOrDefault(false))
            {
                return false;
            }
            bool missingAccount = false;

            if (item.DepositAccountId == null)
            { 
                // Only checks are flagged; items of other types without an account are not.
                if(item.ItemType == (int)ItemType.Check)
                {
                    item.AddFocus(ErrorFocus.AccountMissing);
                    item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
                    missingAccount = true;
                }
            }
            // Any item not flagged here loses the AccountMissing focus, so rerunning after an
            // account is assigned clears it; ItemStatus is not reset.
            if(!missingAccount)
            {
                item.RemoveFocus(ErrorFocus.AccountMissing);
            }

            return missingAccount;
        }

        public void MarkAccountMissing(List<Item> itemList)
        {
            foreach (var item in itemList)
            {
                MarkAccountMissing(item);
            }
        }

        #endregion Public Functions


    }
}
