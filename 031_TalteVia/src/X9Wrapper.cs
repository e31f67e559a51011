/*
 * Wraps a lazily created X9Query to serve a browsing screen with item counts, paged item detail
 * lists, summaries by file, cash letter and bundle, duplicate lists and per-category sub-queue
 * counts. Most methods build QueryOptions, a field list and criteria, then hand them to X9Qy. The
 * query object is created on first use and reused by every later call on the same instance.
 * GetSubQueueCounts is built on the summary methods. GetItemCategoryDetails uses the static
 * CriteriaForCategory to turn an item category into status and category filters before it queries
 * check detail rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;


using System.Data.SqlClient;
using MelsaRia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using Q = MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Export;
using GaltaVia;

public class X9Wrapper
{

    /// <summary>
    /// Backing field for X9Qy; stays null until the first read, and the setter can replace it, for
    /// example with a prepared query object.
    /// </summary>
    private X9Query _X9Query;
    X9Query X9Qy
    {
        get
        {
            if (_X9Query == null)
                _X9Query = Globals.NewX9Query();
            return _X9Query;
        }
        set { _X9Query = value; }

    }


    /// <summary>
    /// Same lazy pattern as the query object: Globals.NewX9Export is called on the first read of
    /// X9Ex, and that instance is reused afterwards.
    /// </summary>
    private X9Export _X9Export = null;
    X9Export X9Ex
    {
        get
        {
            if (_X9Export == null)
                _X9Export = Globals.NewX9Export();
            return _X9Export;
        }
        set { _X9Export = value; }
    }

    /// <summary>
    /// Holds -1 until ItemCount runs, then the last count it returned.
    /// </summary>
    private int _RowCount = -1;
    public X9Wrapper()
    {
    }


    /// <summary>
    /// Counts by fetching only row IDs with the single FileID field and taking the length of the
    /// returned list, so the count matches the rows ItemList would page through for the same
    /// criteria, item type and credit flag.
    /// </summary>
    public int ItemCount(List<ItemDetailCriteriaP> criteria, EItemType itemType, bool bIncludeCredits)
    {
        QueryOptions o = new QueryOptions()
        {
            QueryRows = EQueryRows.RetrieveIDsOnly
        };
        var fields = new List<EItemDetailField>()
                    {
                        EItemDetailField.FileID
                    };
        o.AuditType = EAuditType.ItemsByBundle;
        _RowCount = X9Qy.GetItemDetailP(o, criteria, fields, itemType, bIncludeCredits).Count;
        return _RowCount;
    }
    /// <summary>
    /// Returns one page of items: Start is StartRow and End is StartRow + MaxRows, so StartRow 40
    /// with MaxRows 20 asks for the range 40 to 60.
    /// </summary>
    public List<ItemDetail> ItemList(List<ItemDetailCriteriaP> criteria, int StartRow, int MaxRows, EItemType itemType, bool bIncludeCredits)
    {
        QueryOptions o = new QueryOptions()
        {
            QueryRows = EQueryRows.ItemsOnly,
            Start = StartRow,
            End = StartRow + MaxRows
        };

        var fields = new List<EItemDetailField>()
                    {
                        EItemDetailField.BankID  ,
                        EItemDetailField.RoutingNumber ,
                        EItemDetailField.OnUsCleaned  ,
                        EItemDetailField.ExternalProcessingCode , 
                        EItemDetailField.PayorBankRoutingNumber ,
                        EItemDetailField.CorroborationDetail ,
                        EItemDetailField.EmailAddress ,
                        EItemDetailField.DocumentationTypeIndicator,
                        EItemDetailField.ExternalProcessingCode ,
                        EItemDetailField.PayorBankRoutingNumber ,
                        EItemDetailField.OnUsCleaned  ,
                        EItemDetailField.CheckDetailMICRValid ,
                        EItemDetailField.CheckDetailOwner  ,
                        EItemDetailField.CheckDetailOwnerProcessing  ,
                        EItemDetailField.RemitterName ,
                        EItemDetailField.PayeeName  ,                       
                        EItemDetailField.SubmissionID  ,
                        EItemDetailField.DepositAccountNumber  ,
                        EItemDetailField.SerialNumber ,
                        EItemDetailField.SecondaryAmount  ,
                        EItemDetailField.ItemStatus  ,
                        EItemDetailField.Amount  ,
                        EItemDetailField.ICLAvailableDate,
                        EItemDetailField.X9ReviewKey ,
                    };
        o.AuditType = EAuditType.ItemsByBundle;
        return X9Qy.GetItemDetailP(o, criteria, fields, itemType, bIncludeCredits);
    }
    /// <summary>
    /// bReturn is set to false only when the setting ReturnDepositMode is off and
    /// excludeReturnFiles is true; in every other case it is passed as null. excludeReturnFiles
    /// also selects both the direction (Return or Deposit) and the item type passed to the query.
    /// </summary>
    public List<ItemSummary> SummaryByFile(QueryOptions o, DateTime StartDate, DateTime EndDate, bool excludeReturnFiles, bool ascending)
    {
        bool? bReturn = null;
        if (!X9Settings.ReturnDepositMode && excludeReturnFiles)
            bReturn = false;
        var rtn = X9Qy.GetItemSummaryByFile(o, StartDate, EndDate, bReturn
                                    , excludeReturnFiles == true ? EFileDirection.Return : EFileDirection.Deposit
                                    , excludeReturnFiles == true ? EItemType.nonX937DstRtPaymentRecord : EItemType.Item
                                    , ascending);
        return rtn;

    }

    /// <summary>
    /// Overwrites o.Top with o.MaxTop on the caller's options object, so the caller sees the
    /// changed Top after the call.
    /// </summary>
    public List<ItemSummary> SummaryByCashLetter(QueryOptions o, int? FileID, bool activeOnly)
    {
        o.Top = o.MaxTop;
        var CLs = X9Qy.GetItemSummaryByCashLetter(o, FileID, activeOnly);

        return CLs;
    }

    /// <summary>
    /// Splits all cash letters into date pages, newest first. Page 0 holds those recorded on or
    /// after the start of the current week. Each later page starts 5 days before the previous one.
    /// Collection stops once every cash letter is placed, 10 pages exist, or 100 passes have run.
    /// Cash letters older than the last boundary reached do not appear on any page. pageCount is
    /// the number of pages built, and it is 0 when nothing is found.
    /// </summary>
    public IEnumerable<ItemSummary> SummaryByCashLetter(QueryOptions o, int? fileID, bool activeOnly, int pageNumber, out int pageCount)
    {
        pageCount = 0;
        if (pageNumber < 0)
            pageNumber = 0;

        o.Top = o.MaxTop;
        var AllCashLetters = X9Qy.GetItemSummaryByCashLetter(o, fileID, activeOnly);

        if (!AllCashLetters.Any())
        {
            return new List<ItemSummary>();
        }

        // Example: if the culture's week starts on Sunday (0) and today is Wednesday (3), the
        // offset is -3 and the first page starts on the most recent Sunday.
        var firstDayOfWeekOffset = (int)(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek - DateTime.Today.DayOfWeek);
        var firstDayOfPage = DateTime.Today.AddDays(firstDayOfWeekOffset).Date;

        var pages = new List<IEnumerable<ItemSummary>>();
        var minPages = 10;
        var maxTries = 100;

        for (int i = 1; ; i++)
        {
            if (i > maxTries)
            {
                break;
            }

            // A null RecordedDateTime becomes DateTime.MinValue here, which is never on or after a
            // boundary, so such cash letters never land on a page.
            var pageFromFirstDay = AllCashLetters.Where(s => s.RecordedDateTime.GetValueOrDefault().Date >= firstDayOfPage).ToList();
            if (pageFromFirstDay.Any())
            {
                // Removing the matched rows keeps each cash letter on exactly one page, because
                // later pages reuse a ">= boundary" test with earlier boundaries.
                AllCashLetters = AllCashLetters.Except(pageFromFirstDay).ToList();
                pages.Add(pageFromFirstDay);
            }
            if (!AllCashLetters.Any() || pages.Count >= minPages)
            {
                break;
            }

            firstDayOfPage = firstDayOfPage.AddDays(-1 * 5);
        }

        if (!pages.Any())
        {
            return new List<ItemSummary>();
        }


        // An out-of-range page number is clamped to the last page; negative values were already
        // raised to 0 above.
        if (pageNumber >= pages.Count)
            pageNumber = pages.Count - 1;

        pageCount = pages.Count;
        return pages[pageNumber];

    }

    public List<ItemSummary> SummaryByCashLetter(QueryOptions o, long? nFileID, long? nCLID)
    {
        // Looks up summaries by file ID and cash letter ID; either may be null, as
        // GetSubQueueCounts passes a null file ID.
        var CLs = X9Qy.GetItemSummaryByCashLetter(o, nFileID, nCLID, true);
        return CLs;
    }

    /// <summary>
    /// Wraps the single grand summary over active cash letters in a one-element list, so callers
    /// such as GetSubQueueCounts can treat it like the other summary lists.
    /// </summary>
    public List<ItemSummary> GetActiveCashLettersGrandItemSummary()
    {
        var oneFile = X9Qy.GetGrandItemSummary(new QueryOptions(), null, null, false, true);

        return new List<ItemSummary> { oneFile };
    }

    public List<ItemSummary> SummaryByBundle(QueryOptions o, int? CLID)
    {

        var CLs = X9Qy.GetItemSummaryByBundle(o, CLID);
        return CLs;
    }



    /// <summary>
    /// Maps the browse level to the matching ID kind (file, cash letter or bundle). Any other level
    /// returns an empty list without querying.
    /// </summary>
    public List<ItemDetail> DuplicatesList(QueryOptions o, BrowseEventArgs.BrowseLevel Level, long? ID)
    {
        switch (Level)
        {
            case BrowseEventArgs.BrowseLevel.File:
                return X9Qy.GetDuplicateItemDetail(o, EByID.ID, ID, false);
            case BrowseEventArgs.BrowseLevel.CashLetter:
                return X9Qy.GetDuplicateItemDetail(o, EByID.ClID, ID, false);
            case BrowseEventArgs.BrowseLevel.Bundle:
                return X9Qy.GetDuplicateItemDetail(o, EByID.BundleID, ID, false);
            default:
                return new List<ItemDetail>();
        }
    }

    /// <summary>
    /// Uses the same level-to-ID mapping as DuplicatesList so that count and list agree. Unmatched
    /// levels return 0.
    /// </summary>
    public Int64 DuplicatesListCount(QueryOptions o, BrowseEventArgs.BrowseLevel Level, long? ID)
    {

        switch (Level)
        {
            case BrowseEventArgs.BrowseLevel.File:
                return X9Qy.CountDuplicateItemDetail(o, EByID.ID, ID);
            case BrowseEventArgs.BrowseLevel.CashLetter:
                return X9Qy.CountDuplicateItemDetail(o, EByID.ClID, ID);
            case BrowseEventArgs.BrowseLevel.Bundle:

                return X9Qy.CountDuplicateItemDetail(o, EByID.BundleID, ID);
            default:
                return 0;
        }
    }

    /// <summary>
    /// Picks the summary source from the browse level. A null level uses the grand summary of
    /// active cash letters. CashLetter uses the summary for clid. Bundle takes the bundle summaries
    /// of cash letter clid and keeps only bundleId. Any other level, including File, throws
    /// ArgumentOutOfRangeException.
    /// </summary>
    public List<SubCount> GetSubQueueCounts(BrowseEventArgs.BrowseLevel? browseLevel, int? clid, int? bundleId, int itemCategoryId)
    {
        List<ItemSummary> summaryList;
        if (browseLevel == null)
        {
            summaryList = GetActiveCashLettersGrandItemSummary();
        }
        else
        {
            switch (browseLevel)
            {
                case BrowseEventArgs.BrowseLevel.CashLetter:
                    summaryList = SummaryByCashLetter(new QueryOptions(), null, clid);
                    break;
                case BrowseEventArgs.BrowseLevel.Bundle:
                    summaryList = SummaryByBundle(new QueryOptions(), clid)
                        .Where(sum => sum.BundleID == bundleId)
                        .ToList();
                    break;
                default:
                    throw new ArgumentOutOfRangeException("browseLevel");
            }
        }

        var subCounts = new List<SubCount>();
        // Only HasValue is used below: it marks the Complete and Redeposit categories, whose
        // counts come from every category's sub-counts instead of one category's.
        EItemStatus? specialSubCountStatus = null;
        if (itemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID)
        {
            specialSubCountStatus = EItemStatus.POSTED;
        }
        else if (itemCategoryId == X9Settings.RoutingRules.RedepositItemCategoryID)
        {
            specialSubCountStatus = EItemStatus.REDEPOSIT;
        }

        if (specialSubCountStatus.HasValue)
        {
            // If the list is empty or its first summary has no categories, subCounts stays empty.
            if (summaryList.Count > 0 && summaryList[0].TotalItemCategories.Count > 0)
            {
                // Groups sub-counts from all summaries and categories by status id, with a null id
                // grouped as 0. Each group's counts and amounts are summed, so two rows of status
                // 5 with counts 2 and 3 become one row with count 5.
                subCounts = summaryList.SelectMany(s => s.TotalItemCategories)
                    .SelectMany(c => c.SubCounts)
                    .GroupBy(sqc => sqc.ItemStatus.id)
                    .Select(g => new SubCount(
                        new DynItemStatus((g.Key ?? 0)),
                        g.Sum(sqc => sqc.Count),
                        g.Sum(sqc => sqc.Amount)
                    )).ToList();

                if (subCounts.Count > 0 && summaryList.Count > 0 && summaryList[0].TotalItemCategories.Count > 0)
                {
                    var th1 = summaryList[0].TotalItemCategories[0];
                    // Replaces the amount of the first grouped row with the first category's
                    // TotalAmount from the first summary, or 0 when that total is null.
                    subCounts[0].Amount = th1.TotalAmount.HasValue ? th1.TotalAmount.Value : 0M;
                }
            }
        }
        else
        {
            // For ordinary categories, only sub-counts of the requested category are grouped and
            // summed by status.
            subCounts = summaryList.SelectMany(s => s.TotalItemCategories)
                .Where(c => c.ItemCategoryID == itemCategoryId)
                .SelectMany(c => c.SubCounts)
                .GroupBy(sqc => sqc.ItemStatus.id)
                .Select(g => new SubCount(
                        new DynItemStatus((g.Key ?? 0)),
                        g.Sum(sqc => sqc.Count),
                        g.Sum(sqc => sqc.Amount)
                    )).ToList();
        }

        return subCounts;
    }

    /// <summary>
    /// Appends filters for one item category to the given list, which must not be null. The
    /// category checks run in order Complete, Redeposit, Waiting, so the first matching setting
    /// wins. Complete and Redeposit filter only on status POSTED or REDEPOSIT, and Waiting only on
    /// category. Other categories add a status filter and then a category filter.
    /// </summary>
    public static void CriteriaForCategory(int itemCategoryId, int? defaultSubQueueID, bool usingSubQueues, ref List<ItemDetailCriteriaP> criteria)
    {
        if (itemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID)
        {
            criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, ((int)EItemStatus.POSTED).ToString(), EFieldOrder.None));
        }
        else if (itemCategoryId == X9Settings.RoutingRules.RedepositItemCategoryID)
        {
            criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, ((int)EItemStatus.REDEPOSIT).ToString(), EFieldOrder.None));
        }
        else if (itemCategoryId == X9Settings.RoutingRules.WaitingItemCategoryID)
        {
            criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemCategory, itemCategoryId.ToString(), EFieldOrder.None));
        }
        else
        {
            // With sub-queues on, the status is the given sub-queue ID, or LEGACY when none is
            // given. With sub-queues off, the status filter is the set MATCH, SUBMIT, LEGACY, OK.
            if (usingSubQueues)
            {
                if (defaultSubQueueID != null)
                {
                    criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, defaultSubQueueID.ToString(), EFieldOrder.None));
                }
                else
                {
                    criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, ((int)EItemStatus.LEGACY).ToString(), EFieldOrder.None));
                }
            }
            else
            {

                var stati = new List<string>();
                stati.Add(((int)EItemStatus.MATCH).ToString());
                stati.Add(((int)EItemStatus.SUBMIT).ToString());
                stati.Add(((int)EItemStatus.LEGACY).ToString());
                stati.Add(((int)EItemStatus.OK).ToString());
                criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemStatus, stati, EFieldOrder.None));

            }
            criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ItemCategory, itemCategoryId.ToString(), EFieldOrder.None));

        }
    }

    /// <summary>
    /// Returns one page of check detail rows (RCKCheckDetail, credits excluded) for a category. The
    /// list starts with an ItemDetailDeleted criterion and then the optional sort criterion, ahead
    /// of the category filters. Sub-queues are always on, so a regular category with no subQueueId
    /// is filtered to LEGACY.
    /// </summary>
    public List<ItemDetail> GetItemCategoryDetails(BrowseEventArgs.BrowseLevel? browseLevel, int? recordId, int itemCategoryId, int? subQueueId, int startRow, int numRows, ItemDetailCriteriaP sortCriteria)
    {
        var criteria = new List<ItemDetailCriteriaP>() {
                        new ItemDetailCriteriaP(EItemDetailField.ItemDetailDeleted, "1", EFieldOrder.None) };
        if (sortCriteria != null)
        {
            criteria.Add(sortCriteria);
        }
        CriteriaForCategory(itemCategoryId, subQueueId, true, ref criteria);

        // A browse level limits rows to the file, cash letter or bundle identified by recordId;
        // with a null level, no record filter is added.
        if (browseLevel != null)
        {
            switch (browseLevel)
            {
                case BrowseEventArgs.BrowseLevel.File:
                    criteria.Add(new ItemDetailCriteriaP(EItemDetailField.FileID, recordId.ToString(), EFieldOrder.None));
                    break;
                case BrowseEventArgs.BrowseLevel.CashLetter:
                    criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ClID, recordId.ToString(), EFieldOrder.None));
                    break;
                case BrowseEventArgs.BrowseLevel.Bundle:
                    criteria.Add(new ItemDetailCriteriaP(EItemDetailField.BundleID, recordId.ToString(), EFieldOrder.None));
                    break;
            }
        }

        // Same paging rule as ItemList: End is startRow + numRows.
        var options = new QueryOptions()
        {
            QueryRows = EQueryRows.ItemsOnly,
            Start = startRow,
            End = startRow + numRows
        };

        var fields = new List<EItemDetailField>()
                    {
                        EItemDetailField.BankID  ,
                        EItemDetailField.ItemDetailDeleted,
                        EItemDetailField.RoutingNumber,
                        EItemDetailField.OnUsCleaned ,
                        EItemDetailField.AbaVerified,
                        EItemDetailField.RT54,
                        EItemDetailField.X9CycleControlDay,
                        EItemDetailField.FileCreationDate,
                        EItemDetailField.SubmissionID,
                        EItemDetailField.CorroborationDetail,
                        EItemDetailField.CaptureSequence,
                        EItemDetailField.CheckDetailMICRValid,
                        EItemDetailField.DepositAccountNumber,
                        EItemDetailField.ItemStatus,
                        EItemDetailField.Amount,
                        EItemDetailField.PositivePayStatus,
                        EItemDetailField.DuplicateOriginalDetailID
                    };
        options.AuditType = EAuditType.ItemsByBundle;
        return X9Qy.GetItemDetailP(options, criteria, fields, EItemType.RCKCheckDetail, false);
    }
}
