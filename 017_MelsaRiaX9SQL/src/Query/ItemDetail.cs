/*
 * Holds one item record for display and export: a large set of plain properties filled by a
 * loader, derived text and status properties computed on each read, and related data (neighbouring
 * items, accounts, notes, biller trace, last users) fetched lazily through DbItem, DbItemAccount,
 * DbItemNote and DbBillerTrace. Each lazy fetch builds SqlOptions from X9Settings.ConnectionString
 * and keys the query on ItemIdentifier, which is rebuilt from ItemID, ReturnItemID and
 * CreditItemID. Results are cached in private fields after the first non-null result, so the IDs
 * must be set before any lazy property is read. Many account-based properties (PrimaryAccount,
 * CurrentAccount, PayeeName, ItemContext, RoutingRuleVerboseText) all go through the ItemAccounts
 * cache, whose query is shaped by Fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Data;
using System.Collections;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using System.IO;
using System.Drawing;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// Disposal only clears the cached account list and resets two status properties; the object
    /// holds no other resources of its own.
    /// </summary>
    public class ItemDetail : IDisposable
    {
        /// <summary>
        /// Cache for the item-level neighbour lookup (GetSurroundingItems), shared by
        /// AfterItemAmount, AfterItemID, BeforeItemAmount and BeforeItemID so they cost at most one
        /// query between them once a result comes back.
        /// </summary>
        SurroundingItems _SurroundingItems;
        /// <summary>
        /// Cache for the bundle-level neighbour lookup (GetSurroundingBundleItems), shared by the
        /// four Before/After bundle properties; kept separate from _SurroundingItems because the
        /// two come from different queries.
        /// </summary>
        SurroundingItems _SurroundingBundleItems;

        /// <summary>
        /// A new instance has no IDs set, so no lazy property should be read until the loader has
        /// filled ItemID, ReturnItemID or CreditItemID.
        /// </summary>
        public ItemDetail()
        {
            this.IsManualReturnRoutingNum = false;
            this.DynIngestedItemStatus = new DynItemStatus();
            this.DynItemStatus = new DynItemStatus();
            // Default account field set handed to DbItemAccount.Get on the first ItemAccounts
            // read; a caller wanting more account data must replace this list before that first
            // read, since the result is cached afterwards.
            Fields = new List<EItemDetailField> { EItemDetailField.AccountDefaultinfo };
        }

        public string FileName { get; set; }
        public string VendorIdentifier { get; set; }
        public bool FileExists { get; set; }
        public bool FileExported { get; set; }
        public bool? FlagForDeletion { get; set; }
        public bool ImagesExported { get; set; }
        public bool HasImageInFile { get; set; }


        public bool IsIncoming { get; set; }

        public long? FileID { get; set; }
        public long? CLID { get; set; }
        public long? BundleID { get; set; }

        public decimal? BundleAmount { get; set; }
        public decimal? CashLetterAmount { get; set; }
        /// <summary>
        /// Lazily loaded: the first read queries the bundle neighbours for this item, and later
        /// reads of any bundle neighbour property reuse the cached result. The setter discards its
        /// value, so the amount can only come from the database.
        /// </summary>
        public decimal? AfterBundleItemAmount
        {
            get
            {
                // If the query returns null the field stays null, so every later read of any
                // bundle neighbour property runs the query again instead of caching the miss.
                if (_SurroundingBundleItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingBundleItems = DbItem.GetSurroundingBundleItems(options, ItemIdentifier);
                }
                if (_SurroundingBundleItems != null)
                {
                    return _SurroundingBundleItems.AfterBundleItemAmount;
                }
                return null;
            }
            set { }
        }
        /// <summary>
        /// Formats the after-bundle amount through ToMoney with "N/A" as the fallback text passed
        /// in for a missing value; reading it may trigger the bundle neighbour query.
        /// </summary>
        public string AfterBundleItemAmountText { get { return AfterBundleItemAmount.ToMoney("N/A", true); } set { } }
        /// <summary>
        /// This takes its value from the bundle neighbour set (_SurroundingBundleItems), like
        /// the bundle amounts.
        /// </summary>
        public long? AfterBundleItemID
        {
            get
            {
                if (_SurroundingBundleItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingBundleItems = DbItem.GetSurroundingBundleItems(options, ItemIdentifier);
                }
                if (_SurroundingBundleItems != null)
                {
                    return _SurroundingBundleItems.AfterBundleItemID;
                }
                return null;
            }
            set { }
        }
        public decimal? BeforeBundleItemAmount
        {
            get
            {
                if (_SurroundingBundleItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingBundleItems = DbItem.GetSurroundingBundleItems(options, ItemIdentifier);
                }
                if (_SurroundingBundleItems != null)
                {
                    return _SurroundingBundleItems.BeforeBundleItemAmount;
                }
                return null;
            }
            set { }
        }

        /// <summary>
        /// Same lazy path and shared cache as the other bundle neighbour properties; only the
        /// member read from the cached result differs.
        /// </summary>
        public decimal? BeforeBundleItemID
        {
            get
            {
                if (_SurroundingBundleItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingBundleItems = DbItem.GetSurroundingBundleItems(options, ItemIdentifier);
                }
                if (_SurroundingBundleItems != null)
                {
                    return _SurroundingBundleItems.BeforeBundleItemID;
                }
                return null;
            }
            set { }
        }
        public string BeforeBundleItemAmountText { get { return BeforeBundleItemAmount.ToMoney("N/A", true); } set { } }
        /// <summary>
        /// Item-level counterpart of the bundle properties: the first read calls
        /// GetSurroundingItems and fills _SurroundingItems, which AfterItemID, BeforeItemAmount and
        /// BeforeItemID then reuse. A null result is not cached, so reads keep querying until one
        /// returns data.
        /// </summary>
        public decimal? AfterItemAmount
        {
            get
            {
                if (_SurroundingItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingItems = DbItem.GetSurroundingItems(options, ItemIdentifier);
                }
                if (_SurroundingItems != null)
                {
                    return _SurroundingItems.AfterItemAmount;
                }
                return null;
            }
            set { }
        }
        /// <summary>
        /// Money text for the next item's amount, with "N/A" passed as the fallback; may run the
        /// neighbour query on first read.
        /// </summary>
        public string AfterItemAmountText { get { return AfterItemAmount.ToMoney("N/A", true); } set { } }
        public long? AfterItemID
        {
            get
            {
                if (_SurroundingItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingItems = DbItem.GetSurroundingItems(options, ItemIdentifier);
                }
                if (_SurroundingItems != null)
                {
                    return _SurroundingItems.AfterItemID;
                }
                return null;
            }
            set { }
        }
        public decimal? BeforeItemAmount
        {
            get
            {
                if (_SurroundingItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingItems = DbItem.GetSurroundingItems(options, ItemIdentifier);
                }
                if (_SurroundingItems != null)
                {
                    return _SurroundingItems.BeforeItemAmount;
                }
                return null;
            }
            set { }
        }

        public decimal? BeforeItemID
        {
            get
            {
                if (_SurroundingItems == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _SurroundingItems = DbItem.GetSurroundingItems(options, ItemIdentifier);
                }
                if (_SurroundingItems != null)
                {
                    return _SurroundingItems.BeforeItemID;
                }
                return null;
            }
            set { }
        }
        public string BeforeItemAmountText { get { return BeforeItemAmount.ToMoney("N/A", true); } set { } }

        /// <summary>
        /// Key used by every lazy database lookup in this class. It is rebuilt on each read from
        /// the three ID properties, and the setter discards its value, so changing the key means
        /// changing ItemID, ReturnItemID or CreditItemID.
        /// </summary>
        public ItemIdentifier ItemIdentifier
        {
            get
            {
                // A fresh instance per read means callers cannot alter the key held by the object;
                // any of the three IDs may be null.
                return new ItemIdentifier
                {
                    ForwardItemID = this.ItemID,
                    ReturnItemID = this.ReturnItemID,
                    CreditItemID = this.CreditItemID
                };
            }
            set { }
        }

        public long? ItemID { get; set; }
        public long? ReturnItemID { get; set; }
        public long? CreditItemID { get; set; }

        /// <summary>
        /// Item Category On Load: based on Ingest Routing Rule
        /// </summary>
        public int? ItemCategoryID { get; set; }
        /// <summary>
        /// Name is looked up from X9Settings for the current category ID on every read; the
        /// internal setter ignores its value.
        /// </summary>
        public string ItemCategoryName { get { return X9Settings.GetItemCategoryFullName(ItemCategoryID); } internal set { } }

        /// <summary>
        /// Original Item Category On Load: based on Ingest Routing Rule
        /// </summary>
        public int? OriginalItemCategoryID { get; set; }
        public string OriginalItemCategoryName { get { return X9Settings.GetItemCategoryFullName(OriginalItemCategoryID); } internal set { } }

        /// <summary>
        /// Previous Item Category
        /// </summary>
        public int? PreviousItemCategoryID { get; set; }
        public string PreviousItemCategoryName { get { return X9Settings.GetItemCategoryFullName(PreviousItemCategoryID); } internal set { } }

        /// <summary>
        /// Last Split Category Id
        /// </summary>
        public int? LastSplitCategoryID { get; set; }
        public string LastSplitCategoryName { get { return X9Settings.GetItemCategoryFullName(LastSplitCategoryID); } internal set { } }

        /// <summary>
        /// Ingest Rule
        /// </summary>
        public ERoutingRule? RoutingRule { get; set; }
        /// <summary>
        ///  Ingest Routing Date Time
        /// </summary>
        public DateTime? RoutedDateTime { get; set; }
        /// <summary>
        /// Builds a one-line routing summary. With no match type, or when the routing text already
        /// equals the match text, only RoutingRuleText is returned. Unmatched items get "rule,
        /// match" and stop there. Otherwise the primary account's product code and account type
        /// lead, followed by the rule and match text, then optional flags for manual hold,
        /// split-payment suspect, adjustment status and hold, hold-release and IRD print times,
        /// each prefixed by ", ".
        /// </summary>
        public string RoutingRuleVerboseText
        {
            get
            {
                // This early exit avoids touching PrimaryAccount, so no account query runs for
                // items without a match type.
                if (this.MatchType == null || this.RoutingRuleText == this.MatchTypeText)
                {
                    return this.RoutingRuleText;
                }
                StringBuilder sb = new StringBuilder();

                // Unmatched and manually unmatched items return before the hold and adjustment
                // flags are added, so those flags never appear for them.
                if (this.MatchType == EMatchType.Unmatched || this.MatchType == EMatchType.ManualUnmatched)
                {
                    sb.AppendFormat("{0}, {1}", this.RoutingRuleText, this.MatchTypeText);
                    return sb.ToString();
                }
                else
                {
                    // Reading PrimaryAccount loads ItemAccounts if not yet cached; with no
                    // accounts it yields a new empty ItemAccountInfo, so the product code and
                    // account type placeholders print whatever those defaults render as.
                    sb.AppendFormat("{0} {1} {2}, {3}", this.PrimaryAccount.ProductCode, this.PrimaryAccount.AccountType, this.RoutingRuleText, this.MatchTypeText);
                }
                // ManualHoldFound also reads ItemAccounts, which is already cached by the
                // PrimaryAccount read above.
                if (this.ManualHoldFound)
                {
                    sb.Append(", Manual Hold Found");
                }
                if (this.IsSplitPaymentSuspect == true)
                {
                    sb.Append(", Split Payment Suspect");
                }
                // Any non-null adjustment status adds ", Adjustments" and the spaced enum name;
                // null adds nothing.
                switch (this.ItemAdjustmentStatus)
                {
                    case null:
                        break;
                    default:
                        sb.AppendFormat(", Adjustments {0}", this.ItemAdjustmentStatusText);
                        break;
                }

                if (this.HoldDateTime != null)
                {
                    sb.AppendFormat(", Hold:{0}", this.HoldDateTime);
                }
                if (this.HoldReleaseDateTime != null)
                {
                    sb.AppendFormat(", Cancel Hold:{0}", this.HoldReleaseDateTime);
                }
                if (this.IrdPrintDateTime != null)
                {
                    sb.AppendFormat(", Adhoc Ird Print:{0}", this.IrdPrintDateTime);
                }
                return sb.ToString();
            }
            internal set
            {
            }
        }
        /// <summary>
        /// Starts from "None", replaces it with the routing rule's enum name run through
        /// InsertSpacesBeforeCaps when a rule is set, then appends the routed time in parentheses
        /// if present. The time appends even when the rule is null, giving "None (time)".
        /// </summary>
        public string RoutingRuleText
        {
            get
            {
                string text = "None";
                if (this.RoutingRule != null)
                {
                    // The switch has only a default branch, so every rule value takes the same
                    // spaced-name path.
                    switch (this.RoutingRule)
                    {
                        default:
                            {
                                text = this.RoutingRule.ToString().InsertSpacesBeforeCaps();
                                break;
                            }
                    }
                }
                if (this.RoutedDateTime != null)
                {
                    // The date is formatted with DateTime's default ToString for the current
                    // culture.
                    text += " (" + this.RoutedDateTime.ToString() + ")";
                }
                return text;
            }
            internal set
            {
            }
        }
        public string MatchAccountNumber { get; set; }
        public long? PickListRef { get; set; }
        public long? DuplicateItemID { get; set; }
        public int? UserID { get; set; }
        public string UserName { get; set; }

        public int? ReservedUserID { get; set; }
        public string ReservedUserName { get; set; }

        public bool? IsReserved { get; set; }
        /// <summary>
        /// Shows the reserving user while IsReserved is exactly true; false or null falls back to
        /// UserName.
        /// </summary>
        public string LastOrReservedUser
        {
            get
            {
                return IsReserved == true ? ReservedUserName : UserName;
            }
            set
            {
            }
        }

        public string X9BundleID { get; set; }
        public string X9CashLetterID { get; set; }
        public int? ItemInBundle { get; set; }
        public bool? IngestedAsDuplicate { get; set; }
        public bool? IsImageDuplicate { get; set; }
        public bool? IsMicrDuplicate { get; set; }
        /// <summary>
        /// Derived from the two duplicate flags in order of precedence: both true gives
        /// ImageAndMICR, MICR alone gives MICR, image alone gives Image, and anything else (false
        /// or null) gives NotDuplicate. IngestedAsDuplicate and IsTheDuplicate play no part here.
        /// </summary>
        public DuplicateType DuplicateType
        {
            get
            {
                DuplicateType dupType = DuplicateType.NotDuplicate;

                if (IsMicrDuplicate == true && IsImageDuplicate == true)
                {
                    dupType = DuplicateType.ImageAndMICR;
                }
                else if (IsMicrDuplicate == true)
                {
                    dupType = DuplicateType.MICR;
                }
                else if (IsImageDuplicate == true)
                {
                    dupType = DuplicateType.Image;
                }
                return dupType;
            }
            set { }
        }
        /// <summary>
        /// Long display text: two cases get fixed wording and the rest show their enum name as
        /// written.
        /// </summary>
        public string DuplicateTypeText
        {
            get
            {
                switch (DuplicateType)
                {
                    case DuplicateType.NotDuplicate:
                        return "Not Duplicate";
                    case DuplicateType.ImageAndMICR:
                        return "Item (Image & MICR)";
                    default:
                        return DuplicateType.ToString();
                }
            }
            set { }
        }
        /// <summary>
        /// Short text for compact views: NotDuplicate renders as an empty string so non-duplicates
        /// show nothing, ImageAndMICR is shortened to "Item".
        /// </summary>
        public string DuplicateTypeShortText
        {
            get
            {
                switch (DuplicateType)
                {
                    case DuplicateType.NotDuplicate:
                        return "";
                    case DuplicateType.ImageAndMICR:
                        return "Item";
                    default:
                        return DuplicateType.ToString();
                }
            }
            set { }
        }
        public string OnUs { get; set; }
        public string CheckNumber { get; set; }
        public string AccountNumber { get; set; }
        public string AuxOnUs { get; set; }
        public string EPC { get; set; }
        public string ECEInstitutionRoutingNum { get; set; }
        public string RoutingNum { get; set; }

        public string CheckDigit { get; set; }
        public DateTime? CheckDate { get; set; }
        /// <summary>
        /// Joins the routing number and check digit into nine characters only when both are present
        /// and have lengths 8 and 1; for example "12345678" with "9" gives "123456789". Any other
        /// combination returns RoutingNum unchanged, which may be null.
        /// </summary>
        public string RoutingNum9
        {
            get
            {
                if (RoutingNum != null && CheckDigit != null && RoutingNum.Length == 8 && CheckDigit.Length == 1)
                {
                    return RoutingNum + CheckDigit;
                }

                return RoutingNum;
            }
            set
            {

            }
        }

        public string BOFDRoutingNum { get; set; }
        public DateTime? BOFDBusinessDate { get; set; }

        public string BOFDDepAccountNum { get; set; }

        public string BOFDSequenceNum { get; set; }

        public int? BOFDAddendCount { get; set; }
        public DateTime? BusinessDate { get; set; }
        public DateTime? CashLetterBusinessDate { get; set; }

        public string SequenceNum { get; set; }

        public DateTime? RecordedDateTime { get; set; }

        public DateTime? LastUpdatedDateTime { get; set; }

        public DateTime? ReturnDateTime { get; set; }

        public DateTime? RecordedDateOnly { get; set; }

        public string FileURL { get; set; }

        public decimal? ItemAmount { get; set; }

        public int ItemStatusAsInt { get; set; }
        /// <summary>
        /// Casts the stored integer straight to the enum, so an integer with no named member still
        /// yields a value and its ToString is the number itself.
        /// </summary>
        public EItemStatus ItemStatus
        {
            get
            {
                return (EItemStatus)ItemStatusAsInt;
            }
            set { }
        }
        /// <summary>
        /// A new DynItemStatus is built from ItemStatusAsInt on every read; the setter discards its
        /// value.
        /// </summary>
        public DynItemStatus DynItemStatus
        {
            get
            {
                return new DynItemStatus(ItemStatusAsInt);
            }
            set { }
        }

        /// <summary>
        /// Combines item status with close status: no close status, or identical texts, gives the
        /// status alone; NotClosed gives "status, close text"; any other close status gives
        /// "status, Closed-close text". CloseStatusText may carry the closed time in parentheses.
        /// </summary>
        public string ItemStatusVerboseText
        {
            get
            {
                if (this.CloseStatus == null || ItemStatusText == CloseStatusText)
                {
                    return ItemStatusText;
                }
                if (this.CloseStatus == ECloseStatus.NotClosed)
                {
                    return string.Format("{0}, {1}",ItemStatusText, CloseStatusText);
                }
                return string.Format("{0}, Closed-{1}",ItemStatusText, CloseStatusText);
            }
            set
            {
            }
        }
        public string ItemStatusText
        {
            get
            {
                return (ItemStatus.ToString()).InsertSpacesBeforeCaps();
            }
            set { }
        }
        /// <summary>
        /// Maps the four common statuses to short labels; any other status falls back to the full
        /// spaced text.
        /// </summary>
        public string ItemStatusShortText
        {
            get
            {
                switch (ItemStatus)
                {
                    case EItemStatus.WaitingReview:
                        return "Review";
                    case EItemStatus.MarkedForReturn:
                        return "Marked";
                    case EItemStatus.InvalidForReturn:
                        return "Invalid";
                    case EItemStatus.Completed:
                        return "Returned";
                }
                return ItemStatusText;
            }
            set { }
        }

        public EMatchType? MatchType { get; set; }
        /// <summary>
        /// Null gives "Unknown". The two endorsement and two BOFD sequence-number match types get
        /// fixed labels, with the manual variants labelled as rematches; every other type shows its
        /// spaced enum name.
        /// </summary>
        public string MatchTypeText
        {
            get
            {
                string matchTypeText = "Unknown";
                if (MatchType != null)
                {
                    switch (MatchType)
                    {
                        case EMatchType.MatchedWithSeqNum35to28:
                            matchTypeText = "Endorsement Match";
                            break;
                        case EMatchType.ManualMatchedWithSeqNum35to28:
                            matchTypeText = "Endorsement Rematch";
                            break;
                        case EMatchType.MatchedWithSeqNum32to26:
                            matchTypeText = "BOFD Match";
                            break;
                        case EMatchType.ManualMatchedWithSeqNum32to26:
                            matchTypeText = "BOFD Rematch";
                            break;
                        default:
                            matchTypeText = MatchType.ToString().InsertSpacesBeforeCaps();
                            break;
                    }
                }
                return matchTypeText;
            }
            set { }
        }
        public EItemAdjustmentStatus? ItemAdjustmentStatus { get; set; }
        /// <summary>
        /// Spaced enum name of the adjustment status, or an empty string when none is set;
        /// RoutingRuleVerboseText uses this after its own null check.
        /// </summary>
        public string ItemAdjustmentStatusText
        {
            get
            {
                if (ItemAdjustmentStatus != null)
                {
                    return ItemAdjustmentStatus.ToString().InsertSpacesBeforeCaps();
                }
                return "";
            }
            set { }
        }

        public int IngestedItemStatusAsInt { get; set; }
        public EItemStatus IngestedItemStatus
        {
            get
            {
                return (EItemStatus)IngestedItemStatusAsInt;
            }
            set { }
        }

        public DynItemStatus DynIngestedItemStatus
        {
            get
            {
                return new DynItemStatus(IngestedItemStatusAsInt);
            }
            set { }
        }
        /// <summary>
        /// Uses the raw enum name of the ingested status (no spacing) followed by the current match
        /// text in parentheses.
        /// </summary>
        public string IngestedItemStatusText
        {
            get
            {
                return string.Format("{0} ({1})", IngestedItemStatus, this.MatchTypeText);
            }
            internal set { }
        }

        /// <summary>
        /// Picks a record type code from whichever ID is set, checking credit first, then forward
        /// item, then return item. A null ID compares as false against 0, as does zero or a
        /// negative value, so none set gives an empty string.
        /// </summary>
        public string RecordTypeText
        {
            get
            {
                // Precedence matters: an object with both CreditItemID and ItemID above zero
                // reports "61".
                if (CreditItemID > 0)
                {
                    return "61";
                }
                if (ItemID > 0)
                {
                    return "25";
                }
                if (ReturnItemID > 0)
                {
                    return "31";
                }
                return "";
            }
            internal set { }
        }
        //ExportDetails
        public string PayorSequenceNum { get; set; }
        public string PayorRoutingNum { get; set; }
        public DateTime? PayorBusinessDate { get; set; }
        public long? PayorAddendumCID { get; set; }
        public string FRBSequenceNum { get; set; }
        public string FRBRoutingNum { get; set; }
        public DateTime? FRBBusinessDate { get; set; }
        public long? FRBAddendumCID { get; set; }
        public int? ChannelID { get; set; }
        public string ChannelShortName { get; set; }

        /// <summary>
        /// Channel text is resolved through X9Settings from ChannelID on each read;
        /// ChannelShortName is a separate stored value and is not consulted.
        /// </summary>
        public string ChannelText
        {
            get
            {
                return X9Settings.ChannelText(ChannelID);
            }
            set
            {
            }
        }

        public int? ItemChannelID { get; set; }
        public string ItemChannelShortName { get; set; }


        public string ItemChannelText
        {
            get
            {
                // Same lookup as ChannelText but keyed on ItemChannelID.
                return X9Settings.ChannelText(ItemChannelID);
            }
            set
            {

            }
        }

        public string ChannelShortText
        {
            get
            {
                // Short form of the channel text, also keyed on ChannelID.
                return X9Settings.ChannelShortText(ChannelID);
            }
            set
            {
            }
        }

        public ItemSuspectDetail SuspectDetail { get; set; }

        public string ReturnReasonChar { get; set; }

        /// <summary>
        /// Return Reason Char not Null - defaults to a space if it is null
        /// </summary>
        public string ReturnReasonCharNotNull 
        { 
            get
            {
                if (this.ReturnReasonChar == null)
                {
                    return " ";
                }
                return this.ReturnReasonChar;
            }
            set
            {

            }
        }
        public string ReturnReasonCatalystCode { get; set; }

        /// <summary>
        /// Lookup key for the return reason, built by X9ReturnClient.GetKey from the single reason
        /// character and the catalyst code.
        /// </summary>
        public string ReturnReasonKey
        {
            get
            {
                // Only a one-character reason is usable; null, empty or longer strings give a null
                // key without calling GetKey.
                if (this.ReturnReasonChar == null || this.ReturnReasonChar.Length != 1)
                {
                    return null;
                }
                return X9ReturnClient.GetKey(this.ReturnReasonChar[0], this.ReturnReasonCatalystCode);
            }
            set
            {
            }
        }
        public string ReturnReasonText { get; set; }
        public string ReturnReasonShortText { get; set; }

        public string ReturnRoutingNum { get; set; }

        public long? ReturnRef { get; set; }
        /// <summary>
        /// Shows the reference number only when it is above zero; null, zero and negatives give
        /// "n/a".
        /// </summary>
        public string ReturnRefText
        {
            get
            {
                return (ReturnRef > 0) ? ReturnRef.ToString() : "n/a";
            }
            set
            {
            }
        }
        public char? ReturnReason { get; set; }
        /// <summary>
        /// String form of ReturnRef. When ReturnRef is null, Nullable's ToString returns an empty
        /// string.
        /// </summary>
        public string RRN
        {
            get
            {
                string rrn;
                try
                {
                    rrn = ReturnRef.ToString();
                }
                catch
                {
                    rrn = "NA";
                }
                return rrn;
            }
            set
            {
                // Parses through the ToLong extension; a null value leaves ReturnRef unchanged,
                // and any exception is swallowed, also leaving it unchanged.
                try
                {
                    if (value != null)
                    {
                        ReturnRef = value.ToLong();
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Depends on the global X9Settings flag at read time: when exactly true the label is "RRN
        /// " plus the reference string, otherwise the fixed word "Item".
        /// </summary>
        public string DisplayID
        {
            get
            {
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards == true)
                {
                    return "RRN " + RRN;
                }
                return "Item";
            }
            set
            {
            }
        }

        public EReturnClearingStatus? ReturnStatus { get; set; }
        public string ReturnStatusText { get { return ReturnStatus.ToString(); } set { } }
        public bool? IsManualReturnRoutingNum { get; set; }
        public EReturnableResult? ReturnError { get; set; }
        /// <summary>
        /// Null when no return error is set, otherwise the enum name unchanged.
        /// </summary>
        public string ReturnErrorText
        {
            get
            {
                if (this.ReturnError == null)
                {
                    return null;
                }
                return this.ReturnError.ToString();
            }
            set
            {

            }
        }

        public bool? IsInvalidMarkedForReturn { get; set; }

        /// <summary>
        /// Joins folder and file name with Path.Combine; either part being null gives null rather
        /// than a partial path.
        /// </summary>
        public string FullFileName
        {
            get
            {
                if (FileURL == null || FileName == null)
                {
                    return null;
                }

                return Path.Combine(FileURL, FileName);
            }
            set
            {
            }
        }

        /// <summary>
        /// True only when the file is known to exist and to contain an image; the image itself is
        /// not checked.
        /// </summary>
        public bool ImageProbablyExists
        {
            get
            {
                return (FileExists && HasImageInFile);
            }
            set
            {
            }
        }

        /// <summary>
        /// Compact clearing summary of return item ID, match text and the two match IDs; null IDs
        /// format as empty strings.
        /// </summary>
        public string ClearingDetails
        {
            get
            {
                return string.Format("{0} {1},{2},{3}", ReturnItemID, MatchTypeText, MatchItemID, MatchReturnItemID);
            }
            set
            {
            }
        }

        /// <summary>
        /// One-line account summary. A split view is chosen when IsSplit is true, or the current
        /// account differs from the primary, or the current account's amount differs from
        /// ItemAmount; it lists every account. Otherwise the text shows the current account and
        /// match text, adding type and access number only when an access number is present.
        /// </summary>
        public string ItemContext
        {
            get
            {
                // Reads CurrentAccount and PrimaryAccount, which load ItemAccounts; with no
                // accounts both are separate fresh ItemAccountInfo objects, so the comparisons run
                // on their default values.
                if (IsSplit == true || this.CurrentAccount.AccountNum != this.PrimaryAccount.AccountNum || this.CurrentAccount.Amount != this.ItemAmount)
                {
                    StringBuilder sb = new StringBuilder();
                    foreach (ItemAccountInfo a in this.ItemAccounts)
                    {
                        sb.AppendFormat("**Account {0}, {1:C}, {2}-{3}-{4}** ", a.AccountNum, a.DebitAmount, a.SplitCloseStatus, a.AccountType, a.AccessNumber);
                    }
                    // Placeholder {4} (the routing summary) is deliberately placed before {3} (the
                    // per-account list); amounts use the current culture's currency format.
                    return string.Format("Split, {0:C}, Current {1}, Primary {2}, {4}, Splits {3},", this.ItemAmount, this.CurrentAccount.AccountNum, this.PrimaryAccount.AccountNum, sb, RoutingRuleVerboseText);
                }
                else if (string.IsNullOrEmpty(this.CurrentAccount.AccessNumber))
                {
                    return string.Format("Account {1}, {0:C}, {2}", this.ItemAmount, this.CurrentAccount.AccountNum, this.MatchTypeText);
                }
                else
                {
                    return string.Format("Account {1}, {0:C}, {2}-{3}, {4}", this.ItemAmount, this.CurrentAccount.AccountNum, this.CurrentAccount.AccountType, this.CurrentAccount.AccessNumber, this.MatchTypeText);
                }
            }
            set
            {
            }
        }

        public bool? IsTheDuplicate { get; set; }

        public long? ReviewOrder { get; set; }

        public ECloseStatus? CloseStatus { get; set; }

        public int? CloseUserID { get; set; }
        public string CloseUserName { get; set; }
        public DateTime? ClosedDateTime { get; set; }

        /// <summary>
        /// Treats a null close status as NotClosed, takes its display text from
        /// X9Settings.AllCloseStatuses, falls back to the enum name when that lookup yields null,
        /// spaces the result, and appends the closed time in parentheses if set.
        /// </summary>
        public string CloseStatusText
        {
            get
            {
                ECloseStatus closeStatus = CloseStatus == null ? ECloseStatus.NotClosed : CloseStatus.Value;
                StringBuilder sb = new StringBuilder();
                sb.Append(((X9Settings.AllCloseStatuses.GetText((int)closeStatus)) ?? closeStatus.ToString()).InsertSpacesBeforeCaps());
                if (ClosedDateTime != null)
                {
                    sb.AppendFormat(" ({0})", ClosedDateTime);
                }
                return sb.ToString();
            }
            set
            {
            }
        }

        private string _PayeeName;
        /// <summary>
        /// A stored non-empty payee name wins; otherwise the primary account's payee name is used,
        /// which loads ItemAccounts on first use.
        /// </summary>
        public string PayeeName
        {
            get
            {
                if (!string.IsNullOrEmpty(_PayeeName))
                {
                    return _PayeeName;
                }
                return this.PrimaryAccount.PayeeName;
            }
            set
            {
                _PayeeName = value;
            }
        }
        
        public string MakerName { get; set; }

        /// <summary>
        /// Public backing field that starts at 0; NumAccounts maps a null here to 0, so NumAccounts
        /// never returns null.
        /// </summary>
        public int? _NumAccounts = 0;
        public int? NumAccounts
        {
            get
            {
                return _NumAccounts.GetValueOrDefault(0) ;
            }
            set
            {
                _NumAccounts = value;
            }
        }

        public int? NumLetters { get; set; }
        public int? NumPostingNotes { get; set; }
        /// <summary>
        /// Gated on the NumAccounts counter rather than the loaded list, so a count of 0 gives an
        /// empty string without any account query. With exactly one loaded account the primary
        /// account's note text is returned; with any other count every non-empty note of every
        /// account is wrapped as "**NOTE:text**" and concatenated.
        /// </summary>
        public string PostingNoteText
        {
            get
            {
                if (this.NumAccounts > 0)
                {
                    if (this.ItemAccounts.Count == 1)
                    {
                        return this.PrimaryAccount.PostingNoteText;
                    }
                    else
                    {
                        StringBuilder sb = new StringBuilder();

                        foreach (var account in this.ItemAccounts)
                        {
                            foreach (var note in account.Notes)
                            {
                                if (!string.IsNullOrEmpty(note.Note))
                                {
                                    sb.AppendFormat("**NOTE:{0}**", note.Note);
                                }
                            }
                        }
                        return sb.ToString();
                    }
                }
                return "";
            }
            set
            {
            }
        }

        /// <summary>
        /// Same gating as PostingNoteText, but filters on each note's PostingNoteText being
        /// non-blank and returns a deferred LINQ sequence, so the filter runs when the caller
        /// enumerates it.
        /// </summary>
        public IEnumerable<AccountNoteUpdateInfo> PostingNotes
        {
            get
            {
                List<AccountNoteUpdateInfo> postingNotes = new List<AccountNoteUpdateInfo>();
                if (this.NumAccounts > 0)
                {
                    if (this.ItemAccounts.Count == 1)
                    {
                        // With a single loaded account only the primary account's notes are used,
                        // which is the same account since the primary index is 0.
                        return this.PrimaryAccount.Notes.Where(n => !string.IsNullOrWhiteSpace(n.PostingNoteText));
                    }
                    else
                    {
                        return this.ItemAccounts.SelectMany(a => a.Notes.Where(n => !string.IsNullOrWhiteSpace(n.PostingNoteText)));
                    }
                }
                return postingNotes;
            }
            set
            {

            }
        }

        /// <summary>
        /// Joins each last user as "name (last access)" with ", " between entries; reading it
        /// triggers the LastUsers query if not yet cached.
        /// </summary>
        public string LastUserText
        {
            get
            {
                StringBuilder sb = new StringBuilder();

                foreach (var info in this.LastUsers)
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(", ");
                    }
                    sb.AppendFormat("{0} ({1})", info.UserName, info.LastAccess);
                }
                return sb.ToString();
            }
            set
            {
            }
        }

        private List<UserInfo> _LastUsers;
        /// <summary>
        /// Lazily queried once per object; a null result is not cached, so each later read queries
        /// again.
        /// </summary>
        public List<UserInfo> LastUsers
        {
            get
            {
                if (_LastUsers == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _LastUsers = DbItem.GetLastUsers(options, ItemIdentifier);
                }
                return _LastUsers;
            }
            set
            {
            }
        }

        #region parameters from usp_X9_GetVendorData_ItemDetail
        public bool? IsClosed { get; set; }
        public bool? IsActive { get; set; }
        public DateTime? DepositDate { get; set; }
        public ERoutingStatus? RoutingStatus { get; set; }
        /// <summary>
        /// RoutingStatus.ToString() on a null value gives an empty string, so an unset status
        /// yields an empty text.
        /// </summary>
        public string ERoutingStatusText
        {
            get
            {
                return RoutingStatus.ToString().InsertSpacesBeforeCaps();
            }
            set
            {
            }
        }
        public long? MatchItemID { get; set; }
        public long? MatchReturnItemID { get; set; }
        public bool? IsSplitPaymentSuspect { get; set; }
        public string MemberName { get; set; }
        public DateTime? HoldDateTime { get; set; }
        public DateTime? HoldReleaseDateTime { get; set; }
        public DateTime? IrdPrintDateTime { get; set; }
        public int? IrdPrintUserID { get; set; }
        public string IrdPrintUserName { get; set; }
        public DateTime? ProcessedDateTime { get; set; }
        public int? ProcessUserID { get; set; }
        public string ProcessUserName { get; set; }
        public string ProcessUserText 
        {
            get
            {
                return ProcessUserName == null ? "" : ProcessUserName;
            }
            set
            {

            }
        }
        
        public DateTime? AccessedByDateTime { get; set; }
        public int? AccessedByID { get; set; }
        public string AccessedByUserName { get; set; }
        public string AccessedByUserText
        {
            get
            {
                return AccessedByUserName == null ? "" : AccessedByUserName;
            }
            set
            {

            }
        }

        #endregion
        #region parameters with defaults and overrides needed

        /// <summary>
        /// Control which fields will be retrieved with Load
        /// </summary>
        internal List<EItemDetailField> Fields { get; set; }

        public bool? IsSplit { get; set; }
        private List<ItemAccountInfo> _ItemAccounts;
        public List<ItemNoteInfo> _ItemNotes;
        private BillerTraceInfo _BillerTrace;

        /// <summary>
        /// Central account cache: the first read queries DbItemAccount with the current
        /// ItemIdentifier and Fields, and every account-based property reuses the result. The
        /// setter discards its value, so the list can only be changed in place.
        /// </summary>
        public List<ItemAccountInfo> ItemAccounts
        {
            get
            {
                if (_ItemAccounts == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    // A null result leaves the cache empty, so the next read runs the query again,
                    // and callers such as Count would see the null.
                    _ItemAccounts = DbItemAccount.Get(options, ItemIdentifier, Fields);
                }
                return _ItemAccounts;
            }
            set
            {
            }
        }

        /// <summary>
        /// Counts accounts whose split close status is NotClosed; loads ItemAccounts on first use.
        /// </summary>
        public int NumOpenAccounts
        {
            get
            {
                int numOpenAccounts = 0;
                foreach (ItemAccountInfo a in ItemAccounts)
                {
                    if (a.SplitCloseStatus == ECloseStatus.NotClosed)
                    {
                        numOpenAccounts++;
                    }
                }
                return numOpenAccounts;
            }
            set
            {
            }
        }
        /// <summary>
        /// Notes are queried once by ItemIdentifier and cached in the public _ItemNotes field;
        /// assigning that field directly bypasses the query.
        /// </summary>
        public List<ItemNoteInfo> ItemNotes
        {
            get
            {
                if (_ItemNotes == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _ItemNotes = DbItemNote.Get(options, ItemIdentifier);
                }
                return _ItemNotes;
            }
            set
            {
            }
        }
        /// <summary>
        /// Biller trace is fetched on first read and cached; a null result causes a new query on
        /// each read.
        /// </summary>
        public BillerTraceInfo BillerTrace
        {
            get
            {
                if (_BillerTrace == null)
                {
                    SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    _BillerTrace = DbBillerTrace.Get(options, ItemIdentifier);
                }
                return _BillerTrace;
            }
            set
            {
            }
        }

        /// <summary>
        /// The primary account is always the first loaded account, so the database order of
        /// ItemAccounts decides which one it is.
        /// </summary>
        public int PrimaryAccountIndex
        {
            get
            {
                return 0;
            }
            set
            {
            }
        }

        /// <summary>
        /// Index of the first account still NotClosed; when none are open, or no accounts are
        /// loaded, it returns 0. For example, with a closed first account and an open second
        /// account it returns 1.
        /// </summary>
        public int CurrentAccountIndex
        {
            get
            {
                if (this.ItemAccounts.Count > 0)
                {
                    // FindIndex returns -1 when no account matches, which is mapped to 0 below so
                    // the index stays valid whenever the list is non-empty.
                    int index = this.ItemAccounts.FindIndex(a => a.SplitCloseStatus == ECloseStatus.NotClosed);
                    if (index < 0)
                    {
                        index = 0;
                    }
                    return index;
                }
                else
                {
                    return 0;
                }
            }
            set
            {

            }
        }

        /// <summary>
        /// Returns the account at CurrentAccountIndex, or a new empty ItemAccountInfo when none are
        /// loaded; that placeholder is built fresh on each read, so changes to it are not kept.
        /// </summary>
        public ItemAccountInfo CurrentAccount
        {
            get
            {
                if (this.ItemAccounts.Count > 0)
                {
                    return this.ItemAccounts[this.CurrentAccountIndex];
                }
                else
                {
                    return new ItemAccountInfo();
                }
            }
            set
            {
            }
        }

        /// <summary>
        /// First loaded account, or a fresh empty ItemAccountInfo when the list is empty; as with
        /// CurrentAccount, the placeholder is not stored.
        /// </summary>
        public ItemAccountInfo PrimaryAccount
        {
            get
            {
                if (this.ItemAccounts.Count > 0)
                {
                    return this.ItemAccounts[this.PrimaryAccountIndex];
                }
                else
                {
                    return new ItemAccountInfo();
                }
            }
            set
            {
            }
        }
		
        /// <summary>
        /// True when any loaded account has ManualHoldFound set to exactly true; no accounts gives
        /// false.
        /// </summary>
        public bool ManualHoldFound
        {
            get
            {
                bool manualHoldFound = false;
                if (this.ItemAccounts.Count > 0)
                {
                    manualHoldFound = (this.ItemAccounts.Exists(a => a.ManualHoldFound==true));
                }
                return manualHoldFound;
            }
            set
            {
            }
        }

        public bool? IsPaperCapture { get; set; }
        public string PaperCaptureFileName { get; set; }
        public string PaperCaptureSourceGL { get; set; }
        public bool? PaperCaptureGenLetter { get; set; }

        public char? PayorReturnReason { get; set; }
        public int? CarConf { get; set; }
        public int? MicrConf { get; set; }
        public int? PaperCaptureUserID { get; set; }
        public string PaperCaptureUserName { get; set; }

        #endregion

        #region calculated fields

        public string TransactionType
        {
            get
            {
                return "Transaction";
            }
            set
            {
            }
        }

        /// <summary>
        /// Checks TransactionCount first, so an amount of 369 yields "Multi"; an amount of exactly
        /// 13 yields "Draft"; everything else, including a null amount, yields "Check".
        /// </summary>
        public string PaymentType
        {
            get
            {
                const int DraftAmount = 13;
                if (this.TransactionCount > 1)
                {
                    return "Multi";
                }
                else if (this.ItemAmount == DraftAmount)
                {
                    return "Draft";
                }
                else
                {
                    return "Check";
                }
            }
            set
            {
            }
        }
        /// <summary>
        /// Returns 2 only when ItemAmount equals 369 exactly; any other amount, or null, gives 1.
        /// </summary>
        public int TransactionCount
        {
            get
            {
                const int TwoTransactionAmount = 369;
                if (this.ItemAmount == TwoTransactionAmount)
                {
                    return 2;
                }
                else
                {
                    return 1;
                }
            }
            set
            {
            }
        }
        #endregion

        #region Dynamically Generated Fields and GUI helpers

        /// <summary>
        /// CSS class name built from the raw status name, for example WaitingReview gives
        /// "ButtonStatusWaitingReview".
        /// </summary>
        public string ItemStatusCss
        {
            get
            {
                return "ButtonStatus" + ItemStatus.ToString();
            }
            set { }
        }
        /// <summary>
        /// Display colour per status; Presented and any status not listed share black.
        /// </summary>
        public System.Drawing.Color StatusColor
        {
            get
            {
                switch (ItemStatus)
                {
                    case EItemStatus.Presented:
                        return System.Drawing.Color.Black;

                    case EItemStatus.WaitingReview:
                        return System.Drawing.Color.DarkGoldenrod;

                    case EItemStatus.MarkedForReturn:
                        return System.Drawing.Color.ForestGreen;

                    case EItemStatus.InvalidForReturn:
                        return System.Drawing.Color.Maroon;

                    case EItemStatus.Completed:
                        return System.Drawing.Color.DarkSlateBlue;

                    default:
                        return System.Drawing.Color.Black;
                }
            }
            set { }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Sums the debit amounts of all loaded accounts, counting a null debit as 0, and compares
        /// the total with ItemAmount. For example debits of 40.00 and 60.00 against an amount of
        /// 100.00 give true; a null ItemAmount always gives false.
        /// </summary>
        public bool SplitAccountsAreBalanced()
        {
            decimal splitAmountTotal = 0;
            foreach (ItemAccountInfo account in ItemAccounts)
            {
                splitAmountTotal += account.DebitAmount.GetValueOrDefault(0);
            }
            // The decimal-to-nullable comparison is lifted, so equality holds only when ItemAmount
            // has a value equal to the sum.
            return (splitAmountTotal == this.ItemAmount);
        }

        /// <summary>
        /// Orders items by return routing number for sorting: null items sort before non-null ones,
        /// then shorter numbers sort before longer ones, and equal lengths fall back to string
        /// comparison. For example "12345678" sorts before "123456789" on length alone.
        /// </summary>
        public static int CompareReturnRoutingNum(ItemDetail x, ItemDetail y)
        {
            if (x == null)
            {
                if (y == null) { return 0; }
                else { return -1; }
            }
            if (y == null) { return 1; };
            //
            string xRoutingNum = x.ReturnRoutingNum;
            string yRoutingNum = y.ReturnRoutingNum;
            // Comparing lengths first keeps numbers of different widths from being ordered
            // character by character.
            int compare = xRoutingNum.Length.CompareTo(yRoutingNum.Length);
            if (compare != 0) { return compare; }
            return xRoutingNum.CompareTo(yRoutingNum);
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases the cached account data held by this object.
        /// </summary>
        public void Dispose()
        {
            this.DynItemStatus = null;
            this.DynIngestedItemStatus = null;
            // ItemAccounts goes through its lazy getter, so if the accounts were never loaded a
            // query runs here before the list is cleared.
            ItemAccounts.Clear();
        }

        #endregion
    }
}
