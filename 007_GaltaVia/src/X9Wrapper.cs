/*
 * Wraps an X9 query object with methods that shape requests for item details, item summaries,
 * duplicates, usage and business-queue sub-counts, and return the results to callers. Each public
 * method builds a QueryOptions, a criteria list or a field list and hands it to the lazily created
 * query object behind X9Qy. Several methods read X9Settings, so the same call can choose different
 * item types, statuses or file directions depending on configuration. GetSubQueueCounts reuses the
 * cash-letter, bundle and grand-summary methods, and GetItemCategoryDetails reuses
 * CriteriaForCategory to build its filters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Globalization;


using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public class X9Wrapper
{
    private X9Query _X9Query;
    /// <summary>
    /// Created on first read through Globals.NewX9Query, then reused by every later call on this
    /// instance; the setter lets a different query object be supplied instead.
    /// </summary>
    private X9Query X9Qy
    {
        get
        {
            if (_X9Query == null)
            {
                _X9Query = Globals.NewX9Query();
            }
            return _X9Query;
        }
        set { _X9Query = value; }

    }

    private MelsaRia.X9SQL.Export.X9Queue _X9Export;
    /// <summary>
    /// Built the same lazy way as X9Qy, from Globals.NewX9Export on first read.
    /// </summary>
    private MelsaRia.X9SQL.Export.X9Queue X9Ex
    {
        get
        {
            if (_X9Export == null)
            {
                _X9Export = Globals.NewX9Export();
            }
            return _X9Export;
        }
        set { _X9Export = value; }
    }

    /// <summary>
    /// Stays -1 until ItemCount has run once on this instance.
    /// </summary>
    private Int32 _RowCount = -1;
    public X9Wrapper()
    {
    }
    /// <summary>
    /// Gets the count by fetching every matching row with only the FileID column and taking the
    /// list's Count, so the cost grows with the number of matches. CountItemDetail is also called,
    /// and both figures are logged, but only the row-list count is stored and returned.
    /// </summary>
    public Int32 ItemCount(List<ItemDetailCriteria> criteria, EItemType itemType, bool bIncludeCredits)
    {
        QueryOptions o = new QueryOptions();
        o.QueryRows = EQueryRows.All;
        List<EItemDetailField> fields = new List<EItemDetailField>{ EItemDetailField.FileID };
        o.AuditType = EAuditType.Navigation;
        _RowCount = this.X9Qy.GetItemDetailP(o, criteria, fields, itemType, bIncludeCredits).Count;

        long newCount = this.X9Qy.CountItemDetail(o, criteria, itemType);

        DBLogger logger = new DBLogger();
        logger.LogInformationMessage($"TODO remove. Current Count:{_RowCount} New Count:{newCount}");

        return _RowCount;
    }
    /// <summary>
    /// Returns one page of item details for the criteria. End is StartRow plus MaxRows, so StartRow
    /// 20 and MaxRows 10 ask for rows 20 through 30 as the query layer bounds them.
    /// </summary>
    public List<ItemDetail> ItemList(List<ItemDetailCriteria> criteria , Int32 StartRow , Int32 MaxRows, EItemType itemType, bool bIncludeCredits)
    {
        QueryOptions o = new QueryOptions();
        o.QueryRows = EQueryRows.ByStartEnd;
        o.Start = StartRow;
        o.End = StartRow + MaxRows;
        List<EItemDetailField> fields = new List<EItemDetailField>{
            EItemDetailField.ItemAmount,
            EItemDetailField.ItemAmount,
            EItemDetailField.RecordedDateTime,
            EItemDetailField.PayorRoutingNum,
            EItemDetailField.RoutingNum,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.DepositDate,
            EItemDetailField.BusinessDate,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.MemberName,
            EItemDetailField.RecordedDateTime,
            EItemDetailField.RoutingNum,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.RoutingRule,
            EItemDetailField.AccountNum,
            EItemDetailField.AuxOnUs,
            EItemDetailField.ItemID,
            EItemDetailField.ItemAmount,
            EItemDetailField.ReturnItemID,
            EItemDetailField.HasImageInFile,
            EItemDetailField.ItemStatus,
            EItemDetailField.FileURL,
            EItemDetailField.PayorAddendumCID,
            EItemDetailField.ReturnReason,
            EItemDetailField.BOFDRoutingNum,
            EItemDetailField.ReturnReason,
            EItemDetailField.ItemCategoryID,
            EItemDetailField.PayeeName,
            EItemDetailField.HasImageInFile,
            EItemDetailField.VendorIdentifier
        };
        o.AuditType = EAuditType.Navigation;
        return this.X9Qy.GetItemDetailP(o, criteria , fields, itemType, bIncludeCredits);
    }
    public List<ItemSummary> SummaryByFile(QueryOptions o, DateTime StartDate, DateTime EndDate, bool excludeReturnFiles, bool ascending, bool inReturnsMode)
    {
        // When ReturnDeposits_Routing_InReturns_OutForwards is on, files are never filtered by
        // return status; otherwise excluding return files asks for non-return files only (false),
        // and null leaves that filter off.
        bool? isReturnFile = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? null : (excludeReturnFiles ? (bool?)false : null);
        // Returns mode always asks for incoming return items; otherwise, excluding returns narrows
        // the query to incoming credit items, and not excluding them asks for all directions and
        // all types.
        if (inReturnsMode)
            return this.X9Qy.GetItemSummaryByFile(o, StartDate, EndDate, isReturnFile, EFileDirection.Incoming, EItemType.ReturnItem, ascending);
        return this.X9Qy.GetItemSummaryByFile(o, StartDate, EndDate, isReturnFile, excludeReturnFiles ? EFileDirection.Incoming : EFileDirection.All, excludeReturnFiles ? EItemType.CreditItem : EItemType.All, ascending);
    }
    /// <summary>Items and amounts per vendor of the files received in the range (the vendor report's data source).</summary>
    public List<ItemSummary> SummaryByVendor(QueryOptions o, DateTime StartDate, DateTime EndDate)
    {
        return this.X9Qy.GetItemSummaryByVendor(o, StartDate, EndDate, false, true);
    }
    public List<ItemSummary> SummaryByDay(QueryOptions o, DateTime StartDate , DateTime EndDate, bool ascending, EItemType itemType, EFileDirection fileDir)
    {
        return this.X9Qy.GetItemSummaryByDay(o, StartDate, EndDate, ascending, itemType, fileDir);
    }

    public List<ItemSummary> SummaryByCashLetter(QueryOptions o, int? FileID, bool activeOnly)
    {
        // Sets Top on the caller's own QueryOptions object, so the caller sees MaxTop there after
        // the call.
        o.Top = o.MaxTop;
        return this.X9Qy.GetItemSummaryByCashLetter(o, FileID, activeOnly);
    }

    /// <summary>
    /// Splits the cash-letter summaries into date pages, newest first, and returns the one at
    /// pageNumber. pageCount is set only when at least one page exists and stays 0 on an empty
    /// result.
    /// </summary>
    public IEnumerable<ItemSummary> SummaryByCashLetter(QueryOptions o, int? fileID, bool activeOnly, int pageNumber, out int pageCount)
    {
        pageCount = 0;
        if (pageNumber < 0)
            pageNumber = 0;
        o.Top = o.MaxTop;
        List<ItemSummary> summaries =  this.X9Qy.GetItemSummaryByCashLetter(o, fileID, activeOnly);
        if (!summaries.Any())  return new List<ItemSummary>();

        // Moves today to the culture's first day of the week by the difference of the DayOfWeek
        // numbers. With Sunday first and today Wednesday this is 0 - 3 = -3, the Sunday just past;
        // with Monday first and today Sunday it is 1 - 0 = +1, a later date.
        int daysToFirstDayOfWeek = (int)CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek - (int)DateTime.Today.DayOfWeek;
        DateTime firstDayOfPage = DateTime.Today.AddDays(daysToFirstDayOfWeek).Date;

        List<IEnumerable<ItemSummary>> pages = new List<IEnumerable<ItemSummary>>();
        int pagesInSlidingWindow = 10;
        int maximumPages = 100; //just in case.
        int loopSafe = 0;
        // Each pass takes every remaining summary dated on or after firstDayOfPage as one page,
        // then steps the boundary back five days. Passes that find nothing add no page but still
        // move the boundary, so the loop ends after ten pages, when no summaries remain, or after
        // 100 passes.
        while (true)
        {
            loopSafe++;
            if (loopSafe > maximumPages)
                break;
            //get all summaries that are from within the week of the first day of the page
            List<ItemSummary> pageRecords = summaries.Where(s => s.RecordedDateTime.GetValueOrDefault().Date >= firstDayOfPage).ToList();
            //if there are any, add them to the pages, and the remove them from the summaries.
            if (pageRecords.Any())
            {
                // Removing the paged records keeps later, older pages from repeating them.
                summaries = summaries.Except(pageRecords).ToList();
                pages.Add(pageRecords);
            }
            //if there are more than 0 summaries left, and the page count is less than PAGES_IN_SLIDING_WINDOW
            if (!(summaries.Any() && pages.Count < pagesInSlidingWindow ))
                break;

            //move the firstDayOfpage back a week, and let it loop again, but with different summaries.
            firstDayOfPage = firstDayOfPage.AddDays(-5);//grab 5 days, to account for holidays and weekends.
        }

        if (!pages.Any())
            return new List<ItemSummary>();
        // A pageNumber past the end is clamped to the oldest page; negative values were already
        // raised to 0.
        if (pageNumber >= pages.Count)
            pageNumber = pages.Count - 1;
        pageCount = pages.Count;
        return pages[pageNumber];
    }
    /// <summary>
    /// Used by GetSubQueueCounts with a null file ID to summarize one cash letter; the last
    /// argument is passed as true.
    /// </summary>
    public List<ItemSummary> SummaryByCashLetter(QueryOptions o, long? nFileID, long? nCLID)
    {
        return this.X9Qy.GetItemSummaryByCashLetter(o, nFileID, nCLID, true);
    }

    /// <summary>
    /// Wraps the single grand summary in a list so GetSubQueueCounts can treat it like the
    /// per-cash-letter and per-bundle results.
    /// </summary>
    public List<ItemSummary> GetActiveCashLettersGrandItemSummary()
    {
        ItemSummary activeCls = this.X9Qy.GetGrandItemSummary(new QueryOptions(), null, null, false, true);
        return new List<ItemSummary> { activeCls };
    }

    public List<ItemSummary> SummaryByBundle(QueryOptions o, int? CLID)
    {
        return this.X9Qy.GetItemSummaryByBundle(o, CLID);
    }

    public List<ItemSummary> SummaryByBundle(QueryOptions o, long fileID, String X9BundleID)
    {
        return this.X9Qy.GetItemSummaryByBundle(o, fileID, X9BundleID);
    }

    public List<UsageInfo> UsageByQuarter(DateTime? StartDate)
    {
        return this.X9Qy.GetUsageByQuarter(StartDate);
    }
    /// <summary>
    /// Only the Day level passes the day argument; the File, CashLetter and Bundle levels pass null
    /// for it. Any other level returns an empty list without querying.
    /// </summary>
    public List<ItemDetail> DuplicatesList(QueryOptions o, BrowseEventArgs.BrowseLevel Level, Int64? ID, DateTime? day)
    {
        switch (Level)
        {
            case BrowseEventArgs.BrowseLevel.File:
                return this.X9Qy.GetDuplicateItemDetail(o, EByID.FileID, ID, false, null);
            case BrowseEventArgs.BrowseLevel.CashLetter:
                return this.X9Qy.GetDuplicateItemDetail(o, EByID.CLID, ID, false, null);
            case BrowseEventArgs.BrowseLevel.Bundle:
                return this.X9Qy.GetDuplicateItemDetail(o, EByID.BundleID, ID, false, null);
            case BrowseEventArgs.BrowseLevel.Day:
                return this.X9Qy.GetDuplicateItemDetail(o, EByID.DayDate, ID, false, day);
            default:
                return new List<ItemDetail>();
        }
    }

    /// <summary>
    /// Has no Day case, so a Day level, like any level not listed, returns 0 without querying.
    /// </summary>
    public Int64 DuplicatesListCount(QueryOptions o, BrowseEventArgs.BrowseLevel Level, Int64? ID)
    {
        switch (Level)
        {
            case BrowseEventArgs.BrowseLevel.File:
                return this.X9Qy.CountDuplicateItemDetail(o, EByID.FileID, ID, null);
            case BrowseEventArgs.BrowseLevel.CashLetter:
                return this.X9Qy.CountDuplicateItemDetail(o, EByID.CLID, ID, null);
            case BrowseEventArgs.BrowseLevel.Bundle:
                return this.X9Qy.CountDuplicateItemDetail(o, EByID.BundleID, ID, null);
            default:
                return 0;
        }
    }
    /// <summary>
    /// Chooses the source summaries by level: no level gives the active cash letters' grand
    /// summary, CashLetter gives that cash letter's summary, and Bundle keeps the bundles of clid
    /// whose BundleID equals bundleId, where two nulls count as equal. Any other level throws
    /// NotSupportedException.
    /// </summary>
    public List<SubCount> GetSubQueueCounts(BrowseEventArgs.BrowseLevel ? browseLevel, int? clid, int? bundleId, int itemCategoryId)
    {
        List<ItemSummary> summaries = new List<ItemSummary>();
        if (browseLevel.HasValue)
        { switch (browseLevel.Value)
            {
                case (BrowseEventArgs.BrowseLevel.CashLetter):
                    summaries = SummaryByCashLetter(new QueryOptions(), null, clid);
                    break;
                case (BrowseEventArgs.BrowseLevel.Bundle):
                    var similarBundles =  SummaryByBundle(new QueryOptions(), clid);
                    summaries = similarBundles.Where(sum => {
                        var x = sum.BundleID;
                        var y = bundleId;
                        return x.GetValueOrDefault() == y.GetValueOrDefault() && x.HasValue == y.HasValue;
                    }).ToList();
                    break;
                default:
                    throw new NotSupportedException();
            }
        }
        else
        {
            summaries = GetActiveCashLettersGrandItemSummary();
        }
        List<SubCount> subCounts = new List<SubCount>();

        EItemStatus? status = null;
        // status only marks whether the category is the Complete or the RedepositOrReturn one; its
        // value itself is not used below.
        if (itemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID)
        { status = EItemStatus.Completed; }
        else if (itemCategoryId == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
        { status = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? EItemStatus.Redeposits : EItemStatus.Returned; }

        if (status != null)
        {
            if (summaries.Count > 0 && summaries[0].TotalItemCategories.Count > 0)
            {
                // When Complete or RedepositOrReturn, use the ItemCategory(RedepositOrReturnItemCategory) and SQC's to get the Counts for (Complete,ForwardToVault,ClassicIRDStorage)
                var allSubCounts = summaries.SelectMany(s => s.TotalItemCategories).SelectMany(c => c.SubCounts);
                // Sums Count and Amount per item-status id across every category of every summary;
                // a null status id is grouped under 0.
                subCounts = allSubCounts.GroupBy(sqc => sqc.ItemStatus.id)
                .Select(g => new SubCount(new DynItemStatus(g.Key.GetValueOrDefault()),
                    g.Sum(sqc => sqc.Count),
                    g.Sum(sqc => sqc.Amount))).ToList();

                // Update the amount for the (Complete || RedepositOrReturn)
                if (subCounts.Count > 0 && summaries.Count > 0 && summaries[0].TotalItemCategories.Count > 0)
                {
                    // The first group's Amount is replaced by the first summary's first category
                    // total, or 0 when that total is null.
                    var itemCat = summaries[0].TotalItemCategories[0];
                    subCounts[0].Amount = itemCat.TotalAmount == null ? 0 : itemCat.TotalAmount.Value;
                }
            }
        }
        else
        { 
            // For other categories only the sub-counts of the matching category ID are grouped and
            // summed.
            var allItemCategories = summaries.SelectMany(s => s.TotalItemCategories).Where(c => c.ItemCategoryID == itemCategoryId).SelectMany(c => c.SubCounts);
            subCounts = allItemCategories.GroupBy(sqc => sqc.ItemStatus.id)
            .Select(g => new SubCount(new DynItemStatus(g.Key.GetValueOrDefault()),
                g.Sum(sqc => sqc.Count),
                g.Sum(sqc => sqc.Amount))).ToList();
        }
        return subCounts;
    }
    /// <summary>
    /// Appends to the caller's list rather than replacing it. The Complete and RedepositOrReturn
    /// categories filter by item status alone and the Waiting category by category ID alone; when
    /// RoutingRules is null, every ID takes the final branch, which adds a status filter and then
    /// the category filter.
    /// </summary>
    public static void CriteriaForCategory(int itemCategoryId, int? defaultSubQueueID, bool usingSubQueues, ref List<ItemDetailCriteria> criteria)
    {
        if (X9Settings.RoutingRules != null && itemCategoryId == X9Settings.RoutingRules.CompleteItemCategoryID)
        {
            criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((Int32)EItemStatus.Completed).ToString()));
        }
        else if (X9Settings.RoutingRules != null && itemCategoryId == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
        {
            // Redeposits is used when ReturnDeposits_Routing_InReturns_OutForwards is on, Returned
            // otherwise, matching the status chosen in GetSubQueueCounts.
            criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((Int32)(X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? EItemStatus.Redeposits : EItemStatus.Returned)).ToString()));       
        }
        else if (X9Settings.RoutingRules != null && itemCategoryId == X9Settings.RoutingRules.WaitingItemCategoryID)
        {
            criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemCategoryID, itemCategoryId.ToString()));
        }
        else
        {
            if (usingSubQueues)
            {
                // With sub queues, the given sub-queue ID is used as the status value, and
                // Exceptions is the status when none is given.
                if (defaultSubQueueID != null)
                {
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, defaultSubQueueID.ToString()));
                }
                else
                {
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((Int32)EItemStatus.Exceptions).ToString()));
                }
            }
            else
            {  
                // Without sub queues, one criterion matches any status in this list.
                List<string> statuses = new List<String>();
                statuses.Add(((Int32)EItemStatus.Hold).ToString());
                statuses.Add(((Int32)EItemStatus.Completed).ToString());
                statuses.Add(((Int32)EItemStatus.Exceptions).ToString());
                statuses.Add(((Int32)EItemStatus.Exceptions).ToString());
                criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, statuses, EFieldOrder.NoOrder)); 
        
            }
            criteria.Add(new ItemDetailCriteria(EItemDetailField.ItemCategoryID, itemCategoryId.ToString()));
      
        }
    }

  
    /// <summary>
    /// Returns one page of items for a business-queue category, restricted to exported files,
    /// optionally sorted, and narrowed to a file, cash letter or bundle when a level is given.
    /// Levels other than those three add no record filter.
    /// </summary>
    public List<ItemDetail> GetItemCategoryDetails(BrowseEventArgs.BrowseLevel? browseLevel, int? recordId,
        int itemCategoryId, int? subQueueId, int startRow, int numRows, ItemDetailCriteria sortCriteria)
    {
        List<ItemDetailCriteria> criteria = new List<ItemDetailCriteria>{
                new ItemDetailCriteria(EItemDetailField.FileExported , "1") // only transmitted files
            };

        if (sortCriteria != null)
        {
            criteria.Add(sortCriteria);
        }

        // Always passes usingSubQueues as true, so an unlisted category is filtered by subQueueId,
        // or by Exceptions when subQueueId is null.
        CriteriaForCategory(itemCategoryId, subQueueId, true, ref criteria);


        if (browseLevel != null)
        {
            switch (browseLevel.Value)
            {
                case BrowseEventArgs.BrowseLevel.File:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.FileID, recordId.ToString()));
                    break;
                case BrowseEventArgs.BrowseLevel.CashLetter:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.CLID, recordId.ToString()));
                    break;
                case BrowseEventArgs.BrowseLevel.Bundle:
                    criteria.Add(new ItemDetailCriteria(EItemDetailField.BundleID, recordId.ToString()));
                    break;
                default:
                    break;
            }
        }
        QueryOptions o = new QueryOptions();

        // Start and End bound the page as in ItemList, with End at startRow plus numRows.
        o.QueryRows = EQueryRows.ByStartEnd;
        o.Start = startRow;
        o.End = startRow + numRows;

        List<EItemDetailField> fields = new List<EItemDetailField>{
            EItemDetailField.ItemAmount,
            EItemDetailField.FileExported,
            EItemDetailField.ItemAmount,
            EItemDetailField.RecordedDateTime,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.BundleID,
            EItemDetailField.PayorAddendumCID,
            EItemDetailField.IsIncoming,
            EItemDetailField.ItemID,
            EItemDetailField.BusinessDate,
            EItemDetailField.ItemCategoryID,
            EItemDetailField.RoutingNum,
            EItemDetailField.ItemAmount,
            EItemDetailField.MemberName,
            EItemDetailField.ItemStatus,
            EItemDetailField.FileURL,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.VendorIdentifier,
            EItemDetailField.PayeeName,
            EItemDetailField.RoutingNum,
            // the keys and columns of the business queue's grid
            EItemDetailField.ReturnItemID,
            EItemDetailField.CreditItemID,
            EItemDetailField.AccountNum,
            EItemDetailField.CheckNum,
            EItemDetailField.SequenceNum,
            EItemDetailField.PayorSequenceNum,
            EItemDetailField.ReservedUserName
        };
        o.AuditType = EAuditType.Navigation;
        // Queries return items when ReturnDeposits_Routing_InReturns_OutForwards is on and credit
        // items otherwise, passing false for the include-credits flag.
        return this.X9Qy.GetItemDetailP(o, criteria, fields,  MelsaRia.X9SQL.X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? EItemType.ReturnItem : EItemType.CreditItem, false);
    }
}
