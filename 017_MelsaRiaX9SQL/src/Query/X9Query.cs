/*
 * Reads summary and detail data for X9 files, cash letters, bundles, items, addenda, images, logs
 * and routing, mostly by handing each request to a short-lived query or database helper object.
 * Most public methods first store the caller's QueryOptions in the QueryOptions property and build
 * the query object from that property and Conn, so the options from the last call stay on the
 * instance. Summary methods call X9Calc.RecalcItemSummary for the matching grouping before every
 * read of the precalculated summaries. The routing, adjustment, member-account, usage and
 * biller-trace methods skip Conn and build their options through DbCommon.GetOptions instead.
 * ItemImageFileSummary fills its image offsets from a stored procedure in Open, and QueryOptions
 * turns row-limit settings into the top and start values passed to procedures.
 */
using System;
using System.Collections.Generic;
using MelsaRia.X9SQL.Maintain;

namespace MelsaRia.X9SQL.Query
{
    // Public classes in this namespace are
    // 
    //    X9Query: This class can be used to query for summary or detail data 
    //             from the CheX X9SQL data structure
    //    QueryOptions: passed to X9Query functions, also can be used to set additional detail
    //    Query results that implement IX9QuerySummary: result sets from query functions may 
    //           contain instances of this interface type
    //    Query results that implement IX9QueryDetail: result sets from query functions may 
    //           contain instances of this interface type
    //

    #region X9Query class

    public class X9Query
    {
        /// <summary>
        /// A pass-through to Conn.ConnectionString with no storage of its own, so it throws if Conn
        /// has been set to null. Both constructors set Conn, so it can be used as soon as the
        /// object is built.
        /// </summary>
        public string DBConnection {
            get { return Conn.ConnectionString; }
            set { Conn.ConnectionString = value; }
        }
        /// <summary>
        /// Every query object built below is given this same ConnectionInfo. Replacing it changes
        /// where those queries run, but not the methods that build options from
        /// X9Settings.ConnectionString or DbCommon.GetOptions.
        /// </summary>
        public ConnectionInfo Conn { get; set; }
        /// <summary>
        /// Most public methods overwrite this with their options argument. The addendum A, return
        /// addendum, image, file load log and file detail reads that take no options reuse whatever
        /// value an earlier call left here.
        /// </summary>
        public QueryOptions QueryOptions { get; set; }

        public List<string> SelectFieldsRaw
        { get; set; }

        /// <summary>
        /// Neither constructor sets this, so it stays null until a caller assigns it.
        /// </summary>
        public List<EItemDetailField> SelectItemDetailFields 
        { get; set; }

        /// <summary>
        /// Builds a new ConnectionInfo from the string. The other constructor adopts the caller's
        /// object, so a later DBConnection assignment changes that shared instance.
        /// </summary>
        public X9Query(string strConnection)
        {
            QueryOptions = new QueryOptions();
            Conn = new ConnectionInfo(strConnection);
            SelectFieldsRaw = new List<string>();
        }

        public X9Query(ConnectionInfo conn)
        {
            QueryOptions = new QueryOptions();

            Conn = conn;
            SelectFieldsRaw = new List<string>();
        }

        ////////////////////////////////X9 DASHBOARD SUMMARY LEVELS ROUTINES//////////////////////////////////////////

        #region FILE-LEVEL DASHBOARD QUERIES

        public List<ItemSummary> GetItemSummaryByFile(
            QueryOptions o, 
            DateTime? dtFrom, DateTime? dtTo, 
            bool? bReleased, 
            EFileDirection fileDirection, EItemType itemType, bool bAscending)
        {
            // The file-level recalculation runs on every call, before the read, so the summaries
            // it reads reflect data loaded since the previous query.
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);
            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByFile(dtFrom, dtTo, bReleased, fileDirection, itemType, bAscending);
        }
        
        /// <summary>
        /// Unlike the list overloads, this passes true and the file ID to the recalculation. It
        /// also gives the query fresh default options, leaving the QueryOptions property as it was.
        /// </summary>
        public ItemSummary GetItemSummaryByFile(long nFileID)
        {
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, true, nFileID);
            return new ItemSummaryPreCalcQuery() { QueryOptions = new QueryOptions(), Conn = Conn }.GetItemSummaryByFile(nFileID);
        }

        public ItemSummary GetItemSummaryByFileRef(long nFileRef)
        {
            // Same true flag as the single-file overload, but no file ID is passed, because only
            // the file ref is known here.
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, true);
            return new ItemSummaryPreCalcQuery() { QueryOptions = new QueryOptions(), Conn = Conn }.GetItemSummaryByFileRef(nFileRef);
        }

        public List<ItemSummary> GetItemSummaryByDay(
            QueryOptions o, 
            DateTime? dtFrom, DateTime? dtTo, bool bAscending, 
            EItemType itemType, EFileDirection fileDir)
        {
            QueryOptions = o;
            // Day totals use the same file-grouped recalculation as the file overloads; no
            // separate day grouping is requested.
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);
            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByDay(dtFrom, dtTo, bAscending, itemType, fileDir);
        }

        public List<ItemSummary> GetItemSummaryByVendor(
            QueryOptions o, 
            DateTime? dtFrom, DateTime? dtTo,
            bool bIncomingFilesOnly,
            bool bAscending)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);
            // bIncomingFilesOnly is not forwarded: the vendor sub-selects always take incoming
            // files only. The sort order is forwarded.
            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByVendor(dtFrom, dtTo, false, bAscending);
        }

        public List<ItemSummary> GetItemSummaryByVendor(
            QueryOptions o,
            long nFileID)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);

            // Looks up vendor rows for one file. It runs the same file-level recalculation first
            // and passes false as the second argument.
            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByVendor(nFileID, false);
        }

        /// <summary>
        /// Passes null for both date bounds to the same query the dated overload uses, so the grand
        /// total covers all dates.
        /// </summary>
        public ItemSummary GetGrandItemSummary(
            QueryOptions o, 
            bool? bReleased
            , bool? bActiveOnly)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);

            ItemSummary _GrandItemSummary = new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetGrandItemSummary(null, null, bReleased, bActiveOnly);
            // NumReturnFiles is forced to 0 when unset, so callers can read it without a null
            // check. A missing summary becomes an empty ItemSummary, as in the date-range
            // overload below.
            if (_GrandItemSummary == null)
                _GrandItemSummary = new ItemSummary();
            if (!_GrandItemSummary.NumReturnFiles.HasValue)
                _GrandItemSummary.NumReturnFiles = 0;
            return _GrandItemSummary;
        }

        /// <summary>
        /// Behaves like the undated overload except that dtFrom and dtTo are forwarded. Its results
        /// get the same empty-summary and NumReturnFiles defaults.
        /// </summary>
        public ItemSummary GetGrandItemSummary(
            QueryOptions o, 
            DateTime? dtFrom, DateTime? dtTo, 
            bool? bReleased
            , bool? bActiveOnly
            )
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByFile, false, false);

            ItemSummary _GrandItemSummary = new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetGrandItemSummary(dtFrom, dtTo, bReleased, bActiveOnly);
            if (_GrandItemSummary == null)
                _GrandItemSummary = new ItemSummary();
            
            if (!_GrandItemSummary.NumReturnFiles.HasValue)
                _GrandItemSummary.NumReturnFiles = 0;
            return _GrandItemSummary;
        }

        #endregion
        #region BUNDLE-LEVEL DASHBOARD QUERIES

        /// <summary>
        /// Reads nothing from QueryOptions and runs no recalculation. It is the only method here
        /// whose SqlOptions are built from Conn, and it carries a logger named after the method.
        /// </summary>
        public DateTime? SuggestFromDate(int nNumLinesOnUIPage)
        {
            DBLogger Log = new DBLogger("SuggestFromDate");
            SqlOptions o = new SqlOptions(Conn) { Log = Log};
            return DbItemSummary.SuggestFromDate(o, nNumLinesOnUIPage);
        }
        public List<ItemSummary> GetItemSummaryByBundle(QueryOptions o, long? nCLID)
        {
            QueryOptions = o;
            // Bundle queries ask for the bundle-grouped recalculation. The connection string and
            // options are also passed directly to the query method, not only through its
            // properties.
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByBundle, false, false);

            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByBundle(DBConnection, o, nCLID);
        }

        /// <summary>
        /// Narrows the bundle summaries to one file and one X9 bundle identifier as it appears in
        /// the file.
        /// </summary>
        public List<ItemSummary> GetItemSummaryByBundle(QueryOptions o, long fileID, string X9BundleID)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByBundle, false, false);

            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByBundle(DBConnection, o, fileID, X9BundleID);
        }

        #endregion
        #region CASH LETTER-LEVEL DASHBOARD QUERIES

        public List<ItemSummary> GetItemSummaryByCashLetter(
            QueryOptions o, 
            long? nFileID, bool bActiveOnly)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByCashLetter, false, false);

            // This overload always passes null for the cash letter ID, so it returns every cash
            // letter of nFileID. bActiveOnly cannot be null here.
            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByCashLetter(nFileID, null, bActiveOnly, false);
        }

        /// <summary>
        /// Both the cash letter ID and bActiveOnly may be null here. Both overloads pass false as
        /// the last argument.
        /// </summary>
        public List<ItemSummary> GetItemSummaryByCashLetter(
            QueryOptions o, 
            long? nFileID, long? nCLID, bool? bActiveOnly)
        {
            QueryOptions = o;
            X9Calc.RecalcItemSummary(DBConnection, EGroupBy.ByCashLetter, false, false);

            return new ItemSummaryPreCalcQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetItemSummaryByCashLetter(nFileID, nCLID, bActiveOnly, false);
        }

        #endregion
        ////////////////////////////////X9 DETAIL LEVEL ROUTINES//////////////////////////////////////////
        
        #region DUPLICATES
        public List<ItemDetail> GetDuplicateItemDetail(QueryOptions o, EByID eBy, long? nID, bool bRequireReservation = false, DateTime? day = null)
        {
            QueryOptions = o;
            // The detail query is given a fixed column set: keys, amounts and MICR fields, the
            // duplicate flags, the reservation columns and the file, cash letter and bundle
            // labels. Rows are matched by eBy and nID, optionally limited to one day.
            ItemDetailQuery Query = new ItemDetailQuery()
            {
                QueryOptions = QueryOptions,
                Conn = Conn,
                Fields = new List<EItemDetailField> 
                    { EItemDetailField.ItemID,
                      EItemDetailField.FileID,
                      EItemDetailField.CLID,
                      EItemDetailField.BundleID,
                      EItemDetailField.ReturnItemID,
                      EItemDetailField.FlagForDeletion,
                      EItemDetailField.AccountNum,
                      EItemDetailField.ItemAmount,
                      EItemDetailField.CheckNum,
                      EItemDetailField.RoutingNum,
                      EItemDetailField.SequenceNum,
                      EItemDetailField.DuplicateItemID,
                      EItemDetailField.IsTheDuplicate,
                      EItemDetailField.ItemStatus,
                      EItemDetailField.PayorSequenceNum,
                      EItemDetailField.ReturnRoutingNum,
                      EItemDetailField.IngestedAsDuplicate,
                      EItemDetailField.IsMicrDuplicate,
                      EItemDetailField.IsImageDuplicate,
                      EItemDetailField.IsTheDuplicate,
                      EItemDetailField.BusinessDate,
                      EItemDetailField.ReturnReasonChar,
                      EItemDetailField.X9BundleID,
                      EItemDetailField.X9CashLetterID,
                      EItemDetailField.FileName,
                      EItemDetailField.PayorRoutingNum,
                      EItemDetailField.AuxOnUs,
                      EItemDetailField.OnUs,
                      EItemDetailField.ReservedUserID,
                      EItemDetailField.UserID,
                      EItemDetailField.IsReserved,
                      EItemDetailField.ItemCategoryID,
                      EItemDetailField.IsIncoming
                    }
            };

            return Query.GetDuplicateItemDetail(eBy, nID, day);
        }

        public long CountDuplicateItemDetail(QueryOptions o, EByID eBy, long? nID, DateTime? day = null)
        {
            QueryOptions = o;
            // Only the key columns are supplied, because this path returns a count rather than
            // rows.
            ItemDetailQuery Query = new ItemDetailQuery()
            {
                QueryOptions = QueryOptions,
                Conn = Conn,
                Fields = new List<EItemDetailField> 
                    { EItemDetailField.ItemID,
                      EItemDetailField.FileID,
                      EItemDetailField.CLID,
                      EItemDetailField.BundleID,
                      EItemDetailField.ReturnItemID,
                    }
            };

            return Query.CountDuplicateItemDetail(eBy, nID, day);
        }

        #endregion
        #region COUNT

        public long CountItemDetail(
            QueryOptions o, 
            List<ItemDetailCriteria> criteria, EItemType eItemType)
        {
            QueryOptions = o;
            // The file, cash letter and bundle keys are always supplied. The item key column is
            // appended below according to the item type.
            ItemDetailQuery Query = new ItemDetailQuery()
            {
                QueryOptions = QueryOptions,
                Conn = Conn,
                Fields = new List<EItemDetailField> 
                    { EItemDetailField.FileID,
                      EItemDetailField.CLID,
                      EItemDetailField.BundleID,
                    }
            };

            // The item key column depends on the item type: ItemID for forward items, ReturnItemID
            // (the column ItemDetailQuery.CountItemDetail counts) for every other type.
            if(eItemType == EItemType.ForwardItem)
                Query.Fields.Add(EItemDetailField.ItemID);
            else
                Query.Fields.Add(EItemDetailField.ReturnItemID);

            // Conn and o are passed again as arguments, as well as through the query's properties.
            // The last argument is false.
            return Query.CountItemDetail(Conn, o, criteria, eItemType, false);
        }

        #endregion
        #region GET
        /// <summary>
        /// Fetches history rows for an item and gives each one a clearing-history label. Any
        /// exception is logged and the list built so far is returned, so a failed fetch returns the
        /// same empty list as an item with no history.
        /// </summary>
        public List<ItemHistoryInfo> GetClearingHistory(QueryOptions o, EByID eBy, long? nID, string endorsingRoutingNum, bool includeEarlyWarning, bool forceRedo)
        {
            DBLogger log = new DBLogger();
            
            List<ItemHistoryInfo> itemHistoryInfos = new List<ItemHistoryInfo>();

            try
            {
                QueryOptions = o;
                // Sets the timeout to 200 on the caller's own options object, so o keeps this
                // value after the call returns.
                o.CommandTimeout = 200;
                // These SqlOptions are built without Conn, so the instance's connection is not
                // handed to DbItemHistory.Get.
                SqlOptions sqlOptions = new SqlOptions()
                {
                    CommandTimeout = o.CommandTimeout,
                    Log = log
                };

                itemHistoryInfos = DbItemHistory.Get(sqlOptions, nID, endorsingRoutingNum, includeEarlyWarning, forceRedo);

                int i = itemHistoryInfos.Count;
                bool bFirstDeposit = true;
                bool bFirstReturn = true;
                string strHistory = "";
                // The loop walks from the last row to the first, so the "first" deposit or return
                // is the one at the end of the list. For example, three deposit rows with
                // BOFDAddendCount 1 give index 2 "Deposit" and indexes 1 and 0 "Redeposit".
                i = (itemHistoryInfos.Count - 1);
                while (i > -1)
                {
                    strHistory = "";
                    ItemHistoryInfo ii = itemHistoryInfos[i];
                    // A row counts as a deposit when MatchItemID is not -1. A row that matches
                    // neither an item nor a return item keeps the empty label.
                    if(ii.MatchItemID != -1)
                        if (bFirstDeposit)
                        {
                            // A first deposit that already has more than one BOFD addendum is
                            // labelled a redeposit.
                            if(ii.BOFDAddendCount > 1)
                                strHistory = "Redeposit";
                            else
                                strHistory = "Deposit";
                            bFirstDeposit = false;
                        }
                        else
                        {
                            strHistory = "Redeposit";
                        }

                    // The return check runs after the deposit check. A row that matches both an
                    // item and a return item therefore ends up with the return label, and it also
                    // uses up the first-deposit slot.
                    if(ii.MatchReturnItemID != -1)
                        if (bFirstReturn)
                        {
                            strHistory = "Return";
                            bFirstReturn = false;
                        }
                        else
                        {
                            strHistory = "Second Return";
                        }
                    
                    // Marks the row whose matched return item is the requested ID. For example,
                    // with nID 42 a row labelled "Return" whose MatchReturnItemID is 42 becomes
                    // "Return*".
                    if(ii.MatchReturnItemID == nID)
                        strHistory = strHistory + "*";
                    
                    itemHistoryInfos[i].ClearingHistory = strHistory;
                    i--;
                }
            }
            catch (Exception e)
            {
                log.LogErrorMessage(e, "Error getting item history");
            }
            return itemHistoryInfos;
        }

        public List<ItemDetail> GetItemDetailP(
            QueryOptions o, 
            List<ItemDetailCriteria> criteria, List<EItemDetailField> fields, EItemType eItemType, bool bIncludeCredits = false)
        {
            // convert to object-oriented parameters
            QueryOptions = o;

            // The caller chooses the columns. Credits are left out unless bIncludeCredits is true.
            return new ItemDetailQuery() { Conn = Conn, QueryOptions = o, Fields = fields }.GetItemDetail(Conn, o, criteria, eItemType, bIncludeCredits);
        }

        #endregion
        #region ADDENDUM DETAIL

        /// <summary>
        /// Unlike the other addendum reads, this one gives its query fresh default options (top
        /// 1000, timeout 120) instead of the options stored by earlier calls.
        /// </summary>
        public List<AddendumCDetail> GetAddendumCDetail(long? nItemID)
        {
            // convert to object-oriented parameters
            return new AddendumCDetailQuery() { Conn = Conn, QueryOptions = new QueryOptions() }.GetAddendumCDetail(nItemID);
        }

        public List<AddendumADetail> GetAddendumADetail(long? nItemID)
        {
            // convert to object-oriented parameters
            return new AddendumADetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetAddendumADetail(nItemID);
        }

        public List<ReturnAddendumDDetail> GetReturnAddendumDDetail(long? nReturnItemID)
        {
            // Uses the options left by the most recent call that set QueryOptions, or the
            // constructor defaults if none has.
            return new ReturnAddendumDDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetReturnAddendumDDetail(nReturnItemID);
        }

        public List<ReturnAddendumADetail> GetReturnAddendumADetail(long? nReturnItemID)
        {
            // convert to object-oriented parameters
            return new ReturnAddendumADetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetReturnAddendumADetail(DBConnection, nReturnItemID);
        }
        
        #endregion
        #region IMAGE DETAIL

        public ImageDetail GetImageDetail(long nItemID, long nReturnItemID, long nCreditItemID)
        {
            // Passes all three IDs, so the caller chooses between the item, return item and credit
            // item paths by which IDs it supplies.
            return new ImageDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetImageDetail(DBConnection, nItemID, nReturnItemID, nCreditItemID);
        }

        #endregion
        #region X9 LOG ENTRY
        
        public List<LogEntry> GetLogEntries(QueryOptions o, List<LogEntryCriteria> criteria)
        {
            // convert to object-oriented parameters
            QueryOptions = o;
            // query.QueryOptions, o and the stored property are one and the same object.
            LogEntryQuery query = new LogEntryQuery() { QueryOptions = QueryOptions, Conn = Conn };

            // Because of that shared object, the caller's o comes back with AllowTrace turned off.
            query.QueryOptions.AllowTrace = false;

            return query.GetLogEntries(DBConnection, o, criteria);
        }

        public long CountLogEnties(
            QueryOptions o, 
            List<LogEntryCriteria> criteria)
        {
            // convert to object-oriented parameters
            QueryOptions = o;
            LogEntryQuery query = new LogEntryQuery() { QueryOptions = QueryOptions, Conn = Conn };

            // Turns tracing off on the caller's options object, as GetLogEntries does.
            query.QueryOptions.AllowTrace = false;

            return query.CountLogEntries(DBConnection, o, criteria);
        }
        
        #endregion

        #region FILE LOAD LOG ENTRY

        public FileLoadLogEntry GetFileLoadLogEntry(long? nFileID)
        {
            // Reuses the stored options; no options argument is taken.
            return new FileLoadLogEntryQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFileLoadLogEntry(DBConnection, nFileID);
        }

        #endregion
        #region X9FILE DETAIL
         
        public List<FileDetail> GetFiles(
            QueryOptions o,
            EFileDirection fileDirection, EItemType itemType, bool bAscending)
        {
            QueryOptions = o;
            // Files are filtered by direction and item type, and sorted ascending or descending by
            // bAscending.
            return new FileDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFiles(fileDirection, itemType, bAscending);
        }

        public List<long> GetCLIDs(
            QueryOptions o,
            long fileID)
        {
            QueryOptions = o;
            return new FileDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetCLIDs(fileID);
        }

        public List<FileDetail> GetFiles(QueryOptions o, DateTime dtCashLetter, bool bFileExported)
        {
            QueryOptions = o;
            // Selects files by cash letter date and by whether they have been exported.
            return new FileDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFiles(dtCashLetter, bFileExported);
        }

        public List<DateTime> GetExportedCashLetterDates()
        {
            // Resets the stored options to defaults, discarding those left by earlier calls. The
            // file check list methods below do the same.
            QueryOptions = new QueryOptions();
            return new FileDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetExportedCashLetterDates();
        }

        public string GetDBVersion()
        {
            // Returns the value held in X9Settings.Version; no database query is made here.
            return X9Settings.Version;
        }

        public string GetVersions()
        {
            string fileVer;
            System.Diagnostics.FileVersionInfo so = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);
            fileVer = so.FileVersion;
            return string.Format("X9SQL:{0} Database:{1}", fileVer, GetDBVersion());
        }

        public bool IsReturnFile(long FileID)
        {
            QueryOptions = new QueryOptions();
            return new FileDetailQuery() { QueryOptions = QueryOptions, Conn = Conn }.IsReturnFile(FileID);
        }

        public FileCheckList GetFileCheckList(long nFileRef)
        {
            QueryOptions = new QueryOptions();
            return new FileCheckListQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFileCheckList(nFileRef);
        }

        public List<FileCheckList> GetFileCheckList()
        {
            QueryOptions = new QueryOptions();
            // The list-wide check list reads turn tracing off on their fresh options, while the
            // single-file read and the update leave it on.
            QueryOptions.AllowTrace = false;
            return new FileCheckListQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFileCheckList();
        }

        public List<FileCheckList> GetFilesStillRouting()
        {
            QueryOptions = new QueryOptions();
            QueryOptions.AllowTrace = false;
            return new FileCheckListQuery() { QueryOptions = QueryOptions, Conn = Conn }.GetFilesStillRouting();
        }

        public ResultCode UpdateFileCheckList(FileCheckList fcli)
        {
            QueryOptions = new QueryOptions();
            return new FileCheckListQuery() { QueryOptions = QueryOptions, Conn = Conn }.UpdateFileCheckList(fcli);
        }

        public bool AlreadyInFileCheckList(string filename, int nStaleMins)
        {
            QueryOptions = new QueryOptions();
            // nStaleMins is passed through to the check-list query with the file name.
            return new FileCheckListQuery() { QueryOptions = QueryOptions, Conn = Conn }.AlreadyInFileCheckList(filename, nStaleMins);
        }

        public long? GetFileRef(long? nFileID)
        {
            return null;
        }

        public long? GetFileID(long? _FileRef)
        {
            // Uses X9Settings.ConnectionString rather than this instance's Conn.
            return DbFile.GetFileID(DbCommon.GetOptions(X9Settings.ConnectionString), _FileRef);
        }
        #endregion

        #region ITEM ROUTING INFO
        public List<ItemRoutingInfo> GetRoutingItems(long? fileID, long? returnItemID, bool reRouting)
        {
            try
            {
                // Routing and adjustment reads build options from the global connection string and
                // limit them to one try.
                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                // Only an X9Exception is turned into an empty list; any other exception reaches
                // the caller.
                return DbItem.GetRoutingItems(sqlOptions, fileID, returnItemID, null);
            }
            catch (X9Exception)
            {
                return new List<ItemRoutingInfo>();
            }
        }

        public List<ItemRoutingInfo> GetRoutingForwardItems(long? fileID = null, long? itemID = null)
        {
            try
            {
                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                return DbItem.GetRoutingForwardItems(sqlOptions, fileID, itemID);
            }
            catch (X9Exception)
            {
                return new List<ItemRoutingInfo>();
            }
        }

        public List<ItemRoutingInfo> GetItemsForFileByStatus(long? fileID, EItemStatus status)
        {
            try
            {
                // This plain Exception is not an X9Exception, so it escapes the catch below and
                // reaches the caller instead of producing an empty list.
                if (fileID == null)
                    throw new Exception("FileID not set");

                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                // The file ID is narrowed from long to int for the helper.
                return DbItem.GetItemsForFileByStatus(sqlOptions, (int)fileID.Value, status);
            }
            catch (X9Exception)
            {
                return new List<ItemRoutingInfo>();
            }
        }

        public List<ItemRoutingInfo> GetItemsForReVerify(long? fileID)
        {
            try
            {
                // As in GetItemsForFileByStatus, a missing file ID raises an exception that the
                // X9Exception catch does not handle.
                if (fileID == null)
                    throw new Exception("FileID not set");

                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                return DbItem.GetItemsForReVerify(sqlOptions, (int)fileID.Value);
            }
            catch (X9Exception)
            {
                return new List<ItemRoutingInfo>();
            }
        }
        #endregion

        #region ITEM ADJUSTMENT INFO
        public List<ItemAdjustmentInfo> GetItemAdjustments(ItemAdjustmentCriteria iac)
        {
            try
            {
                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                return DbItemAdjustment.GetItemAdjustments(sqlOptions, iac);
            }
            catch (X9Exception)
            {
                return new List<ItemAdjustmentInfo>();
            }
        }

        public bool HasItemAdjustments(ItemAdjustmentCriteria iac)
        {
            try
            {
                SqlOptions sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
                sqlOptions.NumberOfTries = 1;

                // On an X9Exception this returns false, the same answer as when no adjustment
                // exists.
                return DbItemAdjustment.Exists(sqlOptions, iac);
            }
            catch (X9Exception)
            {
                return false;
            }
        }

        #endregion
    
        #region ITEM MEMBER ACCOUNT INFO
        public List<ItemMemberAccountInfo> GetItemMemberAccounts(ItemIdentifier iid)
        {
            // No try/catch here, so exceptions from the helper reach the caller. Options come from
            // DbCommon.GetOptions with no connection string argument.
            return DbItemMemberAccount.Get(DbCommon.GetOptions(), iid);
        }
        #endregion
    
        #region USAGE INFO
        public List<UsageInfo> GetUsageByQuarter(DateTime? dtFrom)
        {
            // dtFrom may be null and is passed through unchanged.
            return DbUsage.GetUsageByQuarter(DbCommon.GetOptions(), dtFrom);
        }
        #endregion
    
        #region BILLER TRACE
        public BillerTraceInfo GetBillerTrace(ItemIdentifier iid)
        {
            return DbBillerTrace.Get(DbCommon.GetOptions(), iid);
        }
        #endregion
    }
    #endregion

    #region ItemImageFileSummary
    /// <summary>
    /// Holds where an item's front and rear images sit inside an image file, along with the file,
    /// cash letter and bundle IDs. Only the constructor and Open set fields, so before a successful
    /// Open every property except ID and RecordType returns zero or null.
    /// </summary>
    internal class ItemImageFileSummary
    {
        // The image file summary has properties from the Item Image File. 

        long m_nID;							// Item Image primary key
        string m_strRecordType;				// Item Image key
        int m_nFrontImageDataIndex;			// Front Image data index
        int m_nFrontImageDataLength;		// Front Image data length
        int m_nRearImageDataIndex;			// Rear Image data index
        int m_nRearImageDataLength;			// Rear Image data length
        string m_strFileURL;				// Image File path and file name
        string m_strFileName;				// Image File name
        long m_nFileID;						// Image File ID
        long m_nCLID;						// Image File Cash Letter ID
        long m_nBundleID;					// Image Summary Bundle ID

        /// <summary>
        /// constructor for the Item Image File summary object
        /// </summary> 
        /// <param name="nID">Item ID or Return Item ID or Adjust Item ID</param> 
        /// <param name="strRecordType">Record Type flag or N(ormal), R(eturn) or S(econd Return)</param> 
        public ItemImageFileSummary(long nID, string strRecordType)
        {
            m_nID = nID;
            m_strRecordType = strRecordType;
        }

        #region Properties
        /// <summary>
        /// property to access the Item ID or Return Item ID or Adjust Item ID into the Item Image File
        /// </summary>
        public long ID
        {
            get { return m_nID; }
        }

        /// <summary>
        /// property to access the Record Type flag
        /// </summary>
        public string RecordType
        {
            get { return m_strRecordType; }
        }

        /// <summary>
        /// property to access the front image data index as part of the Item Image File
        /// </summary>
        public int FrontImageDataIndex
        {
            get { return m_nFrontImageDataIndex; }
        }

        /// <summary>
        /// property to access the Front Image Data length as part of the Item Image File
        /// </summary>
        public int FrontImageDataLength
        {
            get { return m_nFrontImageDataLength; }
        }

        /// <summary>
        /// property to access the Rear Image Data index as part of the Item Image File
        /// </summary>
        public int RearImageDataIndex
        {
            get { return m_nRearImageDataIndex; }
        }

        /// <summary>
        /// property to access the Rear Image Data length as part of the Item Image File
        /// </summary>
        public int RearImageDataLength
        {
            get { return m_nRearImageDataLength; }
        }

        /// <summary>
        /// property to access the full file and path name of the X9 File associated with the Item Image File
        /// </summary>
        public string FileURL
        {
            get { return m_strFileURL; }
        }

        /// <summary>
        /// property to access the name of the X9 File associated with the Item Image File
        /// </summary>
        public string FileName
        {
            get { return m_strFileName; }
        }

        /// <summary>
        /// property to access the ID of the X9 File associated with the Item Image File
        /// </summary>
        public long FileID
        {
            get { return m_nFileID; }
        } // property

        /// <summary>
        /// property to access the ID of the X9 Cash Letter associated with the Item Image File
        /// </summary>
        public long CLID
        {
            get { return m_nCLID; }
        }

        /// <summary>
        /// property to access the ID of the X9 Bundle associated with the Item Image File
        /// </summary>
        public long BundleID
        {
            get { return m_nBundleID; }
        }
        #endregion

        #region open and read the image file summary

        /// <summary>
        /// Open and read the Item Image File
        /// </summary> 
        /// <param name="strDBConnection">database connection string</param> 
        public bool Open(string strDBConnection)
        {
            // Returns true only when a row was read. It returns false when a guard fails, when no
            // row comes back, or when any exception is thrown.
            bool bReturn = false;
            ConnectionInfo sqlConn = new ConnectionInfo(strDBConnection);

            // An empty connection string, an ID of zero or less, or an empty record type returns
            // false without touching the database.
            if (strDBConnection != string.Empty &&      // if the database connection string is not empty and 
                m_nID > 0 &&                            // if the item ID is provided and is greater than zero and
                m_strRecordType != string.Empty)        //    the item type is provided
            {
                try
                {
                    System.Data.SqlClient.SqlDataReader reader = null;

                    List<System.Data.SqlClient.SqlParameter> sqlParams = new List<System.Data.SqlClient.SqlParameter>(2);

                    // setup up the parameters
                    sqlParams.Add(new System.Data.SqlClient.SqlParameter("@ID", m_nID));
                    sqlParams.Add(new System.Data.SqlClient.SqlParameter("@RecordType", m_strRecordType));

                    // execute the procedure passing in the ID
                    reader = DBHelper.GetReader(sqlConn, "_X937_GetItemImageAndFileDetail", System.Data.CommandType.StoredProcedure, sqlParams);

                    if (reader != null &&                               // if we have a reader object
                        reader.Read())                                  // and we are able to read the results
                    {
                        // setup the Image File Summary values
                        m_nID = Convert.ToInt32(reader["ID"]);
                        m_strRecordType = Convert.ToString(reader["RecordType"]);
                        m_nFrontImageDataIndex = Convert.ToInt32(reader["FrontImageDataIndex"]);
                        m_nFrontImageDataLength = Convert.ToInt32(reader["FrontImageDataLength"]);
                        m_nRearImageDataIndex = Convert.ToInt32(reader["RearImageDataIndex"]);
                        m_nRearImageDataLength = Convert.ToInt32(reader["RearImageDataLength"]);
                        m_strFileURL = Convert.ToString(reader["FileURL"]);
                        m_strFileName = Convert.ToString(reader["FileName"]);
                        m_nFileID = Convert.ToInt32(reader["FileID"]);
                        m_nCLID = Convert.ToInt32(reader["CLID"]);
                        m_nBundleID = Convert.ToInt32(reader["BundleID"]);

                        bReturn = true;
                    }// if

                    // close the reader and clear out the parameters
                    reader.Close();
                    sqlParams.Clear();
                }
                catch (Exception)
                {
                    // eat the exception if there are any issues
                }
            }

            return bReturn;
        }
        #endregion


    }// class
    #endregion
}


namespace MelsaRia.X9SQL.Query
{
    #region QueryOptions class

    /// <summary>
    /// Carries the row limit, timeout, trace and audit settings given to query objects. ProcTop and
    /// ProcStart turn QueryRows, Top, Start and End into the two values passed to stored
    /// procedures.
    /// </summary>
    public class QueryOptions
    {
        /// <summary>
        /// ProcTop falls back to this when QueryRows is neither ByTop nor ByStartEnd.
        /// </summary>
        private const int m_nMaxTop = 999999999;  // maximum number of retrievable rows for top/limit queries

        public EQueryRows QueryRows { get; set; }
        public int Top { get; set; }
        public int Start { get; set; }
        public int End { get; set; }
        public int CommandTimeout { get; set; }
        
        public bool AllowTrace { get; set; }
        public EAuditType AuditType { get; set; }
        
        public int MaxTop { get { return m_nMaxTop; } }

        public int MaxCount { get; set; }
        
        #region Constructors
        /// <summary>
        /// The defaults return the first 1000 rows by top. Start and End already span rows 1 to
        /// 1000 in case the mode is switched to ByStartEnd. Tracing is on, the timeout is 120 and
        /// MaxCount is -1.
        /// </summary>
        public QueryOptions()
        {
            QueryRows = EQueryRows.ByTop;
            Top = 1000;
            Start = 1;
            End = 1000;
            CommandTimeout = 120;
            AllowTrace = true;
            AuditType = EAuditType.General;
            MaxCount = -1;
        }
        #endregion
                
        #region Stored Procedure parameters
        // procedure parameters
        internal int ProcTop
        {
            // ByTop gives Top, and ByStartEnd gives End rather than the page size. For example,
            // ByStartEnd with Start 101 and End 200 gives ProcTop 200 and ProcStart 101. Any other
            // mode gives 999999999.
            get
            {
                int nTop = m_nMaxTop;
                if (QueryRows == EQueryRows.ByTop)
                {
                    nTop = Top;
                }
                if (QueryRows == EQueryRows.ByStartEnd)
                {
                    nTop = End;
                }
                return nTop;
            }
        }
        internal int ProcStart
        {
            get
            {
                // Start is used only in ByStartEnd mode; in every other mode the start is 1.
                int nStart = 1;
                if (QueryRows == EQueryRows.ByStartEnd)
                {
                    nStart = Start;
                }
                return nStart;
            }
        }
        #endregion
    }
    #endregion
}
