/*
 * Identifies one verification item by Context, ItemBatch and ItemIdentifier and carries its
 * outcome code and messages. The equivalence checks define duplicates: the item-level check
 * compares all three keys, while the batch-level check ignores ItemIdentifier. The two Add methods
 * use them to append this instance to a shared list only when no equivalent entry exists. Validate
 * rejects a context that is missing required keys by throwing VerifyException.
 */
using System;
using System.Collections.Generic;

namespace MelsaRia.WebServices.Verify
{
  public class VerifyContext
  {
    public VerifyReturnCode ReturnCode { get; set; }
    public string Message { get; set; }
    public string TechyMessage { get; set; }
    public long ItemHandle { get; set; }
    public string ItemBatch { get; set; }
    public string ItemIdentifier { get; set; }
    public string Context { get; set; }

    public VerifyContext()
    {
      // Starts as Error, so a context whose code is never set reports failure.
      ReturnCode = VerifyReturnCode.Error;
    }

    //compares Context, ItemIdentifier and ItemBatch
    public bool EquivalentItem(VerifyContext context)
    {
      // String == compares ordinally and treats two nulls as equal; a null argument context throws
      // NullReferenceException.
      return Context == context.Context
        && ItemIdentifier == context.ItemIdentifier
        && ItemBatch == context.ItemBatch;
    }

    public bool EquivalentItemBatch(VerifyContext context)
    {
      return Context == context.Context
        && ItemBatch == context.ItemBatch;
    }

    //returns true if this item is not already in the list
    public bool AddContextToItemList(ref List<VerifyContext> list)
    {
      bool result = true;

      foreach (VerifyContext context in list)
      {
        if (this.EquivalentItem(context))
        {
          result = false;
          break;
        }
      }

      // Adds this instance itself, so later changes to it show in the list.
      if (result)
        list.Add(this);

      return result;
    }

    //returns true if this item is not already in the list
    public bool AddContextToItemBatchList(ref List<VerifyContext> list)
    {
      bool result = true;

      foreach (VerifyContext context in list)
      {
        if (this.EquivalentItemBatch(context))
        {
          result = false;
          break;
        }
      }

      if (result)
        list.Add(this);

      return result;
    }

    //throws VerifyException
    public void Validate(bool requireItem, bool ignorePrevError)
    {
      // Checks run in the order Context, ItemIdentifier, ItemBatch, so the first missing key
      // decides the return code; ItemBatch is required even when requireItem is false.
      if (String.IsNullOrEmpty(Context))
        throw new VerifyException(VerifyReturnCode.NoContext, "Context is empty");

      if (requireItem && String.IsNullOrEmpty(ItemIdentifier))
        throw new VerifyException(VerifyReturnCode.NoItem, "ItemIdentifier not set");

      if (String.IsNullOrEmpty(ItemBatch))
        throw new VerifyException(VerifyReturnCode.NoItemBatch, "ItemBatch is not set");
    }

    public enum Level
    {
      ForItem,
      ForItemBatch
    }
  }
}
