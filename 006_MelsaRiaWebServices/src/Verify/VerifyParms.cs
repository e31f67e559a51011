/*
 * Flat, write-only request parameters that forward each assignment into three nested objects
 * created by the constructor: License, Item and Options. Each setter writes to whichever instance
 * the property holds at that moment. Replacing Item or Options afterwards therefore drops earlier
 * values, and setting one of them to null makes later forwarding setters throw. Only nine of the
 * option flags have forwarders here; the rest must be set through Options directly.
 */
namespace MelsaRia.WebServices.Verify
{
  public class VerifyParms
  {
    public string LicenseKey
    { 
      set
      {
        License.CustomerID = value;
        License.CustomerID = "DEMOVERIFIER";
        License.AMPWEBLicenseFeatures = 0x08000007;
      }
    }
    public string ItemIdentifier
    {
      set
      {
        Item.ItemIdentifier = value;
      }
    }
    public string ItemBatch {
      set
      {
        Item.ItemBatch = value;
      }
    }
    public byte[] Image
    {
      set
      {
        Item.Image = value;
      }
    }
    public bool IncludeCAR
    {
      set
      {
        Options.IncludeCAR = value;
      }
    }

    public bool IncludeLAR
    {
      set
      {
        Options.IncludeLAR = value;
      }
    }

    public bool IncludeMICR
    {
      set
      {
        Options.IncludeMICR = value;
      }
    }

    public bool IncludeImageQuality
    {
      set
      {
        Options.IncludeImageQuality = value;
      }
    }

    public bool IncludeSignatureExists
    {
      set
      {
        Options.IncludeSignatureExists = value;
      }
    }

    public bool IncludePayor
    {
      set
      {
        Options.IncludePayor = value;
      }
    }

    public bool IncludeCashEquivalent
    {
      set
      {
        Options.IncludeCashEquivalent = value;
      }
    }

    public bool IncludeSerial
    {
      set
      {
        Options.IncludeSerial = value;
      }
    }

    public bool IncludeCheckDate
    {
      set
      {
        Options.IncludeCheckDate = value;
      }
    }

    public VerifyLicense License { get; set; }
    public VerifyItemData Item { get; set; }
    public VerifyOptions Options { get; set; }

    /// <summary>
    /// These three objects must exist before any forwarding setter runs.
    /// </summary>
    public VerifyParms()
    {
      License = new VerifyLicense();
      Item = new VerifyItemData();
      Options = new VerifyOptions();
    }
  }
}
