/*
 * Holds one item to verify: an identifier, a batch and image bytes. Validate checks only the
 * identifier, which must be non-empty and pass StartsWithLetter; both failures throw
 * VerifyException with NoItem.
 */
using MelsaRia.Internal.Extensions;

namespace MelsaRia.WebServices.Verify
{
  public class VerifyItemData
  { 
    public string ItemIdentifier { get; set; }
    public string ItemBatch { get; set; }
    public byte[] Image { get; set; }

    public VerifyItemData()
    {

    }

    public void Validate()
    {
      if (string.IsNullOrEmpty(ItemIdentifier))
        throw new VerifyException(VerifyReturnCode.NoItem, "ItemIdentifier object not set");

      if (ItemIdentifier.StartsWithLetter() == false)
        throw new VerifyException(VerifyReturnCode.NoItem, "ItemIdentifier must start with a letter");
    }
  }
}
