/*
|
|  Summary:    read/write to the _Item and _ItemSplit tables with the ItemRouting sprocs
|
*/
using System;
using System.Data.SqlClient;


using MelsaRia.X9Lib;
using MelsaRia.X9SQL.Linq;
using MelsaRia.Internal.Extensions;


namespace MelsaRia.X9SQL
{
  //=========================================================
  // Condensed version of _ItemView
  public class ItemRoutingInfo
  {

    /// <summary>
    /// This is created in the constructor, so it is never null on a new instance.
    /// </summary>
    public ItemIdentifier ItemIdentifier { get; set; }
    public int? ItemCategoryID { get; set; }
    public int? PreviousItemCategoryID { get; set; }
    public int? PrimaryItemCategoryID { get; set; }
    
    public ERoutingRule? RoutingRule { get; set; }
    public EItemStatus? ItemStatus { get; set; }
    
    public decimal ItemAmount { get; set; }

    public string MatchDepositAccountNum { get; set; }

    public string RoutingNum { get; set; }
    public string CheckDigit { get; set; }
    public string CheckAccountNum { get; set; }

    public bool? IsReturnDuplicate { get; set; }
    public EChargedOffStatus? ChargedOffStatus { get; set; }

    public DateTime? CashLetterBusinessDate { get; set; }
    public string RoutingNum9
    {
      get
      {
        // Worked out on every read from RoutingNum and CheckDigit by X9Common.RoutingNum9; nothing
        // is stored, so changing either part changes the result.
        return X9Common.RoutingNum9( this.RoutingNum, this.CheckDigit );
      }
    }

    public string CheckNum { get; set; }
    public DateTime? CheckDate { get; set; }
    public DateTime? DepositDate { get; set; }

    public string SequenceNum { get; set; }
    public string BOFDSequenceNum { get; set; }

    public char? ReturnReasonCode { get; set; }
    public EReturnClearingStatus? ReturnStatus { get; set; }

    public EMatchType? MatchType { get; set; }
    public long? MatchFirstItemID { get; set; }

    public string PayeeName { get; set; }
    public string PayorBankName { get; set; }

    public int? ItemChannelID { get; set; }
    public string ItemChannelShortName { get; set; }

    public DateTime? OriginalCashLetterDate {get;set;}
    public string OriginalRoutingNum { get; set; }
    public decimal? OriginalItemAmount { get; set; }

    public string AccessNumber { get; set; }
    
    public long? ReturnRef { get; set; }

    public string RRN { get; set; }
    public string ReturnDepositAccountNum { get; set; }

    /// <summary>
    /// IsSplit and the Split fields below describe a split row together with the item.
    /// </summary>
    public bool IsSplit { get; set; }

    public string SplitAccountNum { get; set; }
    public decimal SplitItemAmount { get; set; }
    public long? SplitItemAccountID { get; set; }

    public string SplitAccountType { get; set; }
    public string SplitAccountSubType { get; set; }

    public bool? IsPaperCapture { get; set; }
    public string PaperCaptureSourceGL { get; set; }
    public bool? PaperCaptureGenLetter { get; set; }
    public int? PaperCaptureUserID { get; set; }

    public int? LastSplitCategoryID { get; set; }   // For quick split and pop quiz

    //=========================================================
    public string OnUs { get; set; }
    public string AuxOnUs { get; set; }
    public string TransCode { get; set; }

    //=========================================================
    public ItemRoutingInfo()
    {
      // The identifier is created empty here, without an item type, unlike ItemUpdateInfo, which
      // defaults to a forward item.
      this.ItemIdentifier = new ItemIdentifier();
    }
  }

  //=========================================================
  public class CategoryCount
  {
    public int? ItemCategoryID { get; set; }
    /// <summary>
    /// ItemCategoryID can be null, so one count may stand for items with no category.
    /// </summary>
    public int ItemCount { get; set; }
  }

  //=========================================================
  public class ItemUpdateInfo
  {
    /// <summary>
    /// Holds the routing number without its check digit whenever a nine-character value was
    /// assigned.
    /// </summary>
    private String _RoutingNum8;

    public ItemIdentifier ItemIdentifier { get; set; }
    public int? UserID { get; set; }
    public int? ItemCategoryID { get; set; }
    public int? OriginalItemCategoryID { get; set; }
    public int? PreviousItemCategoryID { get; set; }    // For undo
    public int? ChannelID { get; set; }
    public int? ItemChannelID { get; set; }
    public ERoutingRule? RoutingRule { get; set; }
    public EItemStatus? ItemStatus { get; set; }

    public char? MarkedForReturnReason { get; set; }
    public string MarkedForReturnCatalystReason { get; set; }

    public bool? IsMicrDuplicate { get; set; }
    public bool? IsImageDuplicate { get; set; }
    public bool? IsReturnDuplicate { get; set; }

    public string ManualReturnRoutingNum { get; set; }
    public EReturnableResult? ReturnError { get; set; }

    public string VendorIdentifier { get; set; }
    public string MatchAccountNum { get; set; }

    public string OnUs { get; set; }
    public string AuxOnUs { get; set; }
    public string EPC { get; set; }

    public EMatchType? MatchType { get; set; }
    public EReturnClearingStatus? ReturnStatus { get; set; }

    public string RoutingNum
    {
      get
      {
        return _RoutingNum8;
      }
      set
      {
        // A nine-character value is split: "123456789" stores "12345678" and sets CheckDigit to
        // "9". Any other length, including null, is stored as given and leaves CheckDigit
        // unchanged.
        if( value != null && value.Length == 9 )
        {
          _RoutingNum8 = value.Left( 8 );
          this.CheckDigit = value.Substring( 8, 1 );
        }
        else
        {
          _RoutingNum8 = value;
        }
      }
    }

    public string CheckDigit { get; set; }
    public string AccountNum { get; set; }

    public long? IXAccountNum
    {
      get
      {
        try
        {
          // Any exception from the conversion becomes null, so a bad or missing account number
          // reads the same as an empty one; the value is worked out on every read.
          return Internal.Micr.GetIXAccountNum( this.AccountNum );
        }
        catch
        {
          return null;
        }
      }
    }

    public string CheckNum { get; set; }

    public long? IXCheckNum
    {
      get
      {
        try
        {
          // As with IXAccountNum, any conversion failure returns null, and nothing is cached.
          return Internal.Micr.GetIXCheckNum( this.CheckNum );
        }
        catch
        {
          return null;
        }
      }
    }

    public decimal? ItemAmount { get; set; }
    public int? FrontImageDataLength { get; set; }
    public int? RearImageDataLength { get; set; }

    /// <summary>
    /// Set to RequireReservation by the constructor unless the caller changes it.
    /// </summary>
    public EReservation Reservation { get; set; }


    //=========================================================
    public ItemUpdateInfo()
    {
      // New instances describe a forward item with no ID yet.
      this.ItemIdentifier = new ItemIdentifier( EItemType.ForwardItem, null );
      Reservation = EReservation.RequireReservation;
    }

    //=========================================================
    public bool IsPopulated()
    {
      // Only check fields in the _Item table
      if( (string.IsNullOrEmpty( this.OnUs ))
        && (string.IsNullOrEmpty( this.AuxOnUs ))
        && (this.ItemIdentifier.ItemType != EItemType.ReturnItem)
        && (string.IsNullOrEmpty( this.EPC ))
        && (string.IsNullOrEmpty( this.CheckDigit ))
        && (string.IsNullOrEmpty( this.AccountNum ))
        && (string.IsNullOrEmpty( this.CheckNum ))
        && (this.ItemAmount == null)
        && (this.ChannelID == null)
        && (this.ItemChannelID == null)
        && (this.RoutingRule == null)
        && (this.ItemStatus == null)
        && (this.MatchType == null)
        && (this.ReturnStatus == null)
        && (this.OriginalItemCategoryID == null)
        && (this.PreviousItemCategoryID == null)
        && (this.ItemCategoryID == null)
        && (this.IsImageDuplicate == null)
        && (this.FrontImageDataLength == null)
        && (this.RearImageDataLength == null)
        && (this.MarkedForReturnReason == null)
        && (this.ManualReturnRoutingNum == null)
        && (string.IsNullOrEmpty( this.VendorIdentifier ))
        )
      {
        // This returns false only when the item is not a return item and every listed field is
        // empty; return items always count as populated. UserID, RoutingNum, MatchAccountNum and
        // several flags are not checked, so setting an eight-character RoutingNum alone still
        // gives false, while a nine-character one sets CheckDigit and gives true.
        // ManualReturnRoutingNum is checked only for null, so an empty string counts as populated.
        return false;
      }
      return true;
    }
  }
}
