/*
 * Builds SQL text and runs queries over suspect items awaiting review, over the X937 file, cash
 * letter, bundle and item tables, and over the file load log. ItemSuspectDetailQuery puts together
 * a select list, a FROM clause and a WHERE clause from m_SQL helper fragments, steered by a
 * private Parms object, and hands the finished text to ExecuteQuery to map rows to
 * ItemSuspectDetail. FileDetailQuery lists files in two ways: through the item summary query, or
 * through a parameterized cash letter date query. It also works out where a file falls in order
 * among files with the same business date, using a nested raw SQL count. FileLoadLogEntryQuery
 * projects one load log row through a LINQ to SQL data context. ReserveNextItemForReview sets Top
 * on the instance's QueryOptions before building its select clause, so that object must exist
 * before any reservation runs.
 */
using System;
using System.Collections.Generic;
using MelsaRia.Internal;
using System.Linq;
using System.Text;
using System.Data.Linq;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Query
{
    #region FileDetailQuery

    /// <summary>
    /// Builds suspect item queries in two shapes: a full detail row joined up through bundle, cash
    /// letter and file, or an ID-only row used to reserve items for review under row locks.
    /// </summary>
    class ItemSuspectDetailQuery : BaseQueryWithCriteria<ItemSuspectDetail, EmptyFieldTag>
    {
        /// <summary>
        /// Options passed as the untyped object argument of GetSelectFields. eType null means no
        /// type was given, which is different from ESuspectType.All. By default the query reads
        /// items rather than return items and selects full detail rather than IDs only.
        /// </summary>
        private class Parms
        {
            public ESuspectType? eType { get; set; }
            public bool IsForReturns { get; set; }
            public bool SelectIDsOnly { get; set; }

            public Parms()
            {
                IsForReturns = false;
                SelectIDsOnly = false;
            }
        }
        public ItemSuspectDetailQuery()
        {
            // ReserveNextItemForReview writes Top into this object, so it has to exist before any
            // reservation is made.
            QueryOptions = new QueryOptions();
        }

        protected override bool IsGrouped
        {
            get
            {
                return false;
            }
        }

        protected override bool IsDistinct
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Adds status, user ID and date-time columns for one suspect type, but only when that type
        /// was requested or All was. Iqa and Micr also add a raw fields column. Aliases are
        /// prefixed with the enum name. For example, with Bofd requested, the Amount call adds
        /// nothing and the Bofd call adds BofdSuspectStatus, BofdUserID and BofdDateTime.
        /// </summary>
        private void AppendSuspectFields(Parms parms, ESuspectType eType, ref System.Text.StringBuilder sb)
        {
            m_SQL.ItemSuspectTableAlias((ESuspectType)parms.eType);
            string prefix = eType.ToString();
            if (parms.eType == eType || parms.eType == ESuspectType.All)
            {
                m_SQL.AppendWithComma(string.Format("CAST({0} AS INT) AS {1}SuspectStatus",
                    m_SQL.GetSuspectStatusField(eType), prefix), ref sb);
                m_SQL.AppendWithComma(string.Format("{0} AS {1}UserID",
                    m_SQL.GetSuspectUserIDField(eType), prefix), ref sb);
                m_SQL.AppendWithComma(string.Format("{0} AS {1}DateTime",
                    m_SQL.GetSuspectDateTimeField(eType), prefix), ref sb);
                if (eType == ESuspectType.Iqa || eType == ESuspectType.Micr)
                {
                    m_SQL.AppendWithComma(string.Format("{0} AS {1}FieldsRaw",
                        m_SQL.GetSuspectFieldsField(eType), prefix), ref sb);
                }
            }
        }

        /// <summary>
        /// Returns one of two column lists. The ID-only list comes from the suspect table alias
        /// plus the channel priority, and it matches the ID-only FROM clause that joins CH. The
        /// full list comes from the item, bundle, cash letter and file joins.
        /// </summary>
        protected override string GetSelectFields(object options)
        {
            Parms parms = (Parms)options;
            StringBuilder sb = new StringBuilder();
            if (parms.SelectIDsOnly)
            {
                String alias2 = m_SQL.ItemSuspectTableAlias((ESuspectType)parms.eType);
                m_SQL.AppendWithComma(string.Format("{0}.ItemID", alias2), ref sb);
                m_SQL.AppendWithComma(string.Format("{0}.ReturnItemID", alias2), ref sb);
                m_SQL.AppendWithComma(string.Format("{0}.BundleID", alias2), ref sb);
                m_SQL.AppendWithComma(string.Format("{0}.CLID", alias2), ref sb);
                m_SQL.AppendWithComma(string.Format("{0}.FileID", alias2), ref sb);
                // COALESCE reports a missing channel priority as 1 in the returned row.
                m_SQL.AppendWithNoComma("COALESCE(CH.Priority, 1) AS Priority", ref sb);
                return sb.ToString();
            }
            
            // Both ItemID and ReturnItemID columns are always selected. The side that is not being
            // queried is filled with -1 cast to bigint, so the row shape is the same for items and
            // return items. For example, a return item query yields ItemID -1 and the real
            // ReturnItemID.
            if (parms.IsForReturns)
            {
                m_SQL.AppendWithComma("CAST(-1 as bigint) AS ItemID", ref sb);
            }
            else
            {
                m_SQL.AppendWithComma("I.ItemID", ref sb);
            }

            if (parms.IsForReturns)
            {
                m_SQL.AppendWithComma("I.ReturnItemID AS ReturnItemID", ref sb);
            }
            else
            {
                m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnItemID", ref sb);
            }

            m_SQL.AppendWithComma("B.BundleID", ref sb);
            m_SQL.AppendWithComma("C.CLID", ref sb);
            m_SQL.AppendWithComma("F.FileID", ref sb);
            // These columns are left unqualified. Each must resolve to exactly one of the joined
            // tables, or SQL Server rejects the query as ambiguous.
            m_SQL.AppendWithComma("X937BundleID AS X9BundleID", ref sb);
            m_SQL.AppendWithComma("CashLetterID AS X9CashLetterID", ref sb);
            m_SQL.AppendWithComma("F.FileURL", ref sb);
            m_SQL.AppendWithComma("FileName", ref sb);
            m_SQL.AppendWithComma("FrontImageDataIndex", ref sb);
            m_SQL.AppendWithComma("FrontImageDataLength", ref sb);
            m_SQL.AppendWithComma("RearImageDataIndex", ref sb);
            m_SQL.AppendWithComma("RearImageDataLength", ref sb);
            // Each call adds columns only when its type matches the request, so a single-type
            // query carries one suspect block and All carries all five.
            AppendSuspectFields(parms, ESuspectType.Amount, ref sb);
            AppendSuspectFields(parms, ESuspectType.Bofd, ref sb);
            AppendSuspectFields(parms, ESuspectType.Duplicate, ref sb);
            AppendSuspectFields(parms, ESuspectType.Iqa, ref sb);
            AppendSuspectFields(parms, ESuspectType.Micr, ref sb);
            m_SQL.AppendWithComma("I.ItemAmt AS IngestedAmount", ref sb);
            m_SQL.AppendWithComma("I.RoutingNum AS IngestedRoutingNum", ref sb);
            m_SQL.AppendWithComma("I.AccountNum AS IngestedAccount", ref sb);
            // The last column is appended with AppendWithNoComma, which closes the list, just as
            // in the ID-only branch.
            m_SQL.AppendWithNoComma("I.CheckNum AS IngestedCheckNum", ref sb);
            return sb.ToString();
        }

        /// <summary>
        /// Builds the FROM clause to match GetSelectFields. It starts from the suspect table under
        /// the alias for the requested type and adds either the locking and in-use joins or the
        /// item-to-file join chain. nTabs is the indent value passed to the append helper for the
        /// joined lines.
        /// </summary>
        private string GetFromClause(Parms parms)
        {
            const int nTabs = 5;
            String alias = m_SQL.ItemSuspectTableAlias((ESuspectType)parms.eType);
            StringBuilder sb = new StringBuilder();
            m_SQL.AppendWithNoComma(string.Format("FROM _ItemSuspect AS {0}", alias), 0, ref sb);
            
            if (parms.SelectIDsOnly)
            {
                // In SQL Server, XLOCK with ROWLOCK takes exclusive row locks that last until the
                // caller's transaction ends. Rows read while reserving are therefore held against
                // other reservers until commit or rollback. The hint must directly follow the
                // table alias, before any JOIN.
                sb.Append(" WITH (XLOCK, ROWLOCK)");
                m_SQL.AppendWithNoComma(string.Format("INNER JOIN _Channel AS CH ON CH.ChannelID = {0}.ChannelID", alias), 0, ref sb);
                // The left outer join to _InUse lets GetWhereClause keep only items with no in-use
                // row, through U.ItemID IS NULL.
                m_SQL.AppendWithNoComma(string.Format("LEFT OUTER JOIN _InUse AS U ON U.ItemID = {0}.ItemID", alias), 0, ref sb);
                return sb.ToString();
            }
            
            if (parms.IsForReturns)
            {
                m_SQL.AppendWithNoComma(string.Format("INNER JOIN _X937_31_ReturnItem AS I ON I.ReturnItemID = {0}.ReturnItemID", alias), nTabs, ref sb);
            }
            else
            {
                m_SQL.AppendWithNoComma(string.Format("INNER JOIN _X937_25_Item AS I ON I.ItemID = {0}.ItemID", alias), nTabs, ref sb);
            }
            // All suspect tables are left-joined when every type is wanted. This happens for an
            // explicit All, or when no type is given and multi-suspect mode is on. They join on I, so
            // they come after it.
            if ((X9Settings.MultiSuspectMode && parms.eType == null) ||
                parms.eType == ESuspectType.All)
            {
                m_SQL.AppendSuspectTablesLeftOuterJoin(parms.IsForReturns, ESuspectType.Amount, nTabs, ref sb);
                m_SQL.AppendSuspectTablesLeftOuterJoin(parms.IsForReturns, ESuspectType.Bofd, nTabs, ref sb);
                m_SQL.AppendSuspectTablesLeftOuterJoin(parms.IsForReturns, ESuspectType.Duplicate, nTabs, ref sb);
                m_SQL.AppendSuspectTablesLeftOuterJoin(parms.IsForReturns, ESuspectType.Iqa, nTabs, ref sb);
                m_SQL.AppendSuspectTablesLeftOuterJoin(parms.IsForReturns, ESuspectType.Micr, nTabs, ref sb);
            }
            // Inner joins run item to bundle to cash letter to file. A suspect row whose item has
            // no matching parent at any level drops out of the result.
            m_SQL.AppendWithNoComma("INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID", nTabs, ref sb);
            m_SQL.AppendWithNoComma("INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID", nTabs, ref sb);
            m_SQL.AppendWithNoComma("INNER JOIN _X937_01_File AS F ON F.FileID = C.FileID", nTabs, ref sb);
            return sb.ToString();
        }

        /// <summary>
        /// For All, only the suspect type filter is left out, so rows of every type with the
        /// status that are not in use qualify.
        /// </summary>
        private string GetWhereClause(ESuspectType eType, ESuspectStatus eStatus)
        {
            StringBuilder sb = new StringBuilder();
            // The status is compared against the integer value of the enum, written straight into
            // the SQL text.
            sb.AppendFormat("WHERE {0} = {1}",
                m_SQL.GetSuspectStatusField(eType),
                (int)eStatus);
            if (eType != ESuspectType.All)
            {
                sb.AppendFormat(" AND SuspectType = {0}",
                    (int)eType);
            }
            // This filter needs the U alias, which only the ID-only FROM clause joins, so this
            // WHERE clause only fits reservation queries.
            sb.Append(" AND U.ItemID IS NULL");
            return sb.ToString();
        }

        /// <summary>
        /// Looks up one suspect row by item ID, or by return item ID when the item ID is null or
        /// not positive. The ID and type are formatted directly into the SQL text. The method
        /// returns the first mapped row, or null when no row comes back.
        /// </summary>
        public ItemSuspectDetail
            GetItemSuspectDetail(System.Data.SqlClient.SqlConnection sqlConn,
                System.Data.SqlClient.SqlTransaction sqlTrans,
                long? nItemID,
                long? nReturnItemID,
                ESuspectType eType)
        {
            Parms pm = new Parms();
            pm.eType = eType;
            StringBuilder sb = new StringBuilder();
            QueryOptions qo = new QueryOptions();
            qo.Top = 1;

            // A positive item ID takes precedence. For example, nItemID 0 with nReturnItemID 42
            // takes the return branch and produces WHERE I.ReturnItemID = 42.
            if ((nItemID != null) &&
                (nItemID > 0))
            {
                pm.IsForReturns = false;
                sb.Append(GetSelectClause(pm));
                sb.Append("\n");
                sb.Append(GetFromClause(pm));
                sb.Append("\n");
                sb.AppendFormat("WHERE I.ItemID = {0}",
                    nItemID);
                // With All the type filter is left out, so a match of any suspect type qualifies.
                if (eType != ESuspectType.All)
                {
                    sb.AppendFormat(" AND SuspectType = {0}",
                        ((int)eType).ToString());
                }
            }
            else if ((nReturnItemID != null) &&
                     (nReturnItemID > 0))
            {
                pm.IsForReturns = true;
                sb.Append(GetSelectClause(pm));
                sb.Append("\n");
                sb.Append(GetFromClause(pm));
                sb.Append("\n");
                sb.AppendFormat("WHERE I.ReturnItemID = {0}",
                    nReturnItemID);
                if (eType != ESuspectType.All)
                {
                    sb.AppendFormat(" AND SuspectType = {0}",
                        ((int)eType).ToString());
                }
            }
            List<ItemSuspectDetail> li = ExecuteQuery(sb.ToString(), "GetItemSuspectDetail");
            if (li.Count > 0)
            {
                return li[0]; 
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Reserves a single item by calling the list overload with nItems 1. Returns null when
        /// nothing is waiting.
        /// </summary>
        public ItemSuspectDetail ReserveNextItemForReview(System.Data.SqlClient.SqlConnection sqlConn,
            System.Data.SqlClient.SqlTransaction sqlTrans,
            ESuspectType eType)
        {
            List<ItemSuspectDetail> li = ReserveNextItemForReview(sqlConn, sqlTrans, eType, 1);
            if (li.Count > 0)
            {
                return li[0];
            }
            return null;
        }

        /// <summary>
        /// Reserves up to nItems suspect items of eType that are waiting for review and not in use.
        /// It uses the ID-only locking query, optionally limited to one file, and orders by channel
        /// priority. Top is written to this instance's QueryOptions before the select clause is
        /// built, and it stays set for later calls on the same object. The locks only last as long
        /// as sqlTrans is kept open by the caller.
        /// </summary>
        public List<ItemSuspectDetail> ReserveNextItemForReview(System.Data.SqlClient.SqlConnection sqlConn,
            System.Data.SqlClient.SqlTransaction sqlTrans,
            ESuspectType eType,
            int nItems,
            long? nFileID = null)
        {
            Parms pm = new Parms();
            pm.eType = eType;
            pm.IsForReturns = false;
            pm.SelectIDsOnly = true;
                        
            this.QueryOptions.Top = nItems;

            StringBuilder sb = new StringBuilder();
            sb.Append(GetSelectClause(pm));
            sb.Append("\n");
            sb.Append(GetFromClause(pm));
            sb.Append("\n");
            sb.Append(GetWhereClause(eType, ESuspectStatus.WaitingForReview));
            // A given file limits the rows to that file's suspects; {0} is filled from nFileID.
            List<object> parms = new List<object>();
            if (nFileID.HasValue)
            {
                // The doubled braces are an escape in string.Format, so a literal {0} survives for
                // ExecuteQuery to bind from parms. For example, an alias A and nFileID 7 give "
                // AND A.FileID = {0}" with parms [7].
                sb.AppendFormat(" AND {0}.FileID = {{0}}", m_SQL.ItemSuspectTableAlias(eType));
                parms.Add(nFileID.Value);
            }
            sb.Append("\n");
            // Lower priority values come first in ascending order, so they are reserved first.
            sb.Append("ORDER BY CH.Priority");

            List<ItemSuspectDetail> col =
                ExecuteQuery(sb.ToString(), "ReserveNextItemForReview", parms.ToArray());
            return col;
        }
        protected override string GetFromClause(List<BaseCriteria<EmptyFieldTag>> criteria, object parms)
        {
            throw new NotImplementedException();
        }

        protected override void Validate(List<BaseCriteria<EmptyFieldTag>> criteria)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Plain data holder for one file row. It can be filled from a LINQ file entity, from another
    /// FileDetail, or from an ItemSummary. FileRef is set by none of the constructors, and
    /// FlagForDeletion only by the copy and summary constructors.
    /// </summary>
    public class FileDetail
    {
        public long FileID { get; set; }
        public long? FileRef { get; set; }
        public string FileName { get; set; }
        public DateTime? RecordedDateTime { get; set; }
        public bool? IsProcessing { get; set; }
        public bool? FileExists { get; set; }
        public bool? FileExported { get; set; }
        public string ExportFileName { get; set; }
        public DateTime? ExportDateTime { get; set; }
        public bool? ImagesExported { get; set; }
        public DateTime? ImageExportDateTime { get; set; }
        public bool? FlagForDeletion { get; set; }
        public FileDetail()
        {
        }
 
        /// <summary>
        /// Maps entity columns to properties. RecdDttm, ExportDttm and ImageExportDttm become the
        /// DateTime properties.
        /// </summary>
        internal FileDetail(_X937_01_File f)
        {
            this.FileID = f.FileID;
            this.FileName = f.FileName;
            this.RecordedDateTime = f.RecdDttm;
            this.FileExists = f.FileExists;
            this.ExportDateTime = f.ExportDttm;
            this.ExportFileName = f.ExportFileName;
            this.FileExported = f.FileExported;
            this.ImageExportDateTime = f.ImageExportDttm;
            this.ImagesExported = f.ImagesExported;
            this.IsProcessing = f.IsProcessing;
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="f"></param>
        public FileDetail(FileDetail f)
        {
            this.FileID = f.FileID;
            this.FileName = f.FileName;
            this.RecordedDateTime = f.RecordedDateTime;
            this.FileExists = f.FileExists;
            this.ExportDateTime = f.ExportDateTime;
            this.ExportFileName = f.ExportFileName;
            this.FileExported = f.FileExported;
            this.ImageExportDateTime = f.ImageExportDateTime;
            this.ImagesExported = f.ImagesExported;
            this.IsProcessing = f.IsProcessing;
            this.FlagForDeletion = f.FlagForDeletion;
        }

        /// <summary>
        /// FileID stays 0 when the summary has no file ID. Export file name and export dates are
        /// not carried over from a summary.
        /// </summary>
        public FileDetail(ItemSummary f)
        {
            if (f.FileID.HasValue)
            {
                this.FileID = (int)f.FileID.Value;
            }           
            this.FileName = f.FileName;
            this.RecordedDateTime = f.RecordedDateTime;
            this.FileExists = f.FileExists;
            this.FileExported = f.FileExported;
            this.ImagesExported = f.ImagesExported;
            this.IsProcessing = f.IsProcessing;
            this.FlagForDeletion = f.FlagForDeletion;
        }
    }

    /// <summary>
    /// File-level queries. These include file lists, cash letter dates and a file's position among
    /// same-day files, and some calls are passed through to DbFile.
    /// </summary>
    class FileDetailQuery : BaseQueryWithCriteriaP<FileDetail, EmptyFieldTag>
    {
        protected override bool IsGrouped
        {
            get
            {
                return false;
            }
        }

        protected override bool IsDistinct
        {
            get
            {
                return false;
            }
        }


        private List<FileDetail> GetFileDetailList(IQueryable<_X937_01_File> linqlist)
        {
            return new List<FileDetail>();
        }

        public FileDetailQuery()
        {
            this.QueryOptions = new QueryOptions();            
        }


        /// <summary>
        /// Runs ItemSummaryPreCalcQuery on this instance's connection and turns each summary row
        /// into a FileDetail, keeping the summary query's order.
        /// </summary>
        public List<FileDetail> GetFiles(
            EFileDirection fileDirection,
            EItemType itemType,
            bool bAscending)
        {
            List<FileDetail> col = new List<FileDetail>();

            QueryOptions queryOptions = new QueryOptions();
            ItemSummaryPreCalcQuery isq = new ItemSummaryPreCalcQuery();
            isq.Conn = this.Conn;
            IEnumerable<ItemSummary> isl =
                 isq.GetItemSummaryByFile(null, DateTime.Now, null,
                    fileDirection, itemType, bAscending);
            foreach (ItemSummary i in isl)
            {
                FileDetail fd = new FileDetail(i);
                col.Add(fd);
            }
            return col;
        }

        public List<FileDetail> GetFiles(DateTime dtCashLetter, bool bFileExported)
        {
            // The window is half-open and one day long. For example, 14:30 on a given day gives
            // the range from that day's midnight up to, but not including, the next midnight.
            DateTime dtBegins = dtCashLetter.AtMidnight();
            DateTime dtEnds = dtBegins.AddDays(1);

            // COALESCE treats null export flags as 0. The query keeps only incoming files whose
            // images are not yet exported and whose file-exported flag equals bFileExported.
            // Placeholders {0} to {2} are bound from query_parms in that order.
            string cmdText = "SELECT * from _X937_10_CashLetter AS C " +
                "INNER JOIN _X937_01_File AS F ON F.FileID = C.FileID " +
                "WHERE COALESCE(F.FileExported, 0) = {0} " +
                "AND COALESCE(F.ImagesExported, 0) = 0 " +
                "AND F.IsIncoming = 1 " +
                "AND C.BusinessDt >= {1} " +
                "AND C.BusinessDt < {2} ";
            List<object> query_parms = new List<object>();
            query_parms.Add(bFileExported);
            query_parms.Add(dtBegins);
            query_parms.Add(dtEnds);
            return ExecuteQuery(cmdText, "GetFiles", query_parms.ToArray());
        }

        public List<DateTime> GetExportedCashLetterDates()
        {
            return DbFile.GetExportedCashLetterDates(DbCommon.GetOptions());
        }

        public List<long> GetCLIDs(long fileID)
        {
            return DbFile.GetCLIDs(DbCommon.GetOptions(), fileID);
        }


        /// <summary>
        /// Emits a scalar subquery giving the BusinessDt of the file's cash letter with the lowest
        /// CLID. The preceding -- line is a SQL line comment, so it depends on the next fragment
        /// starting on a new line.
        /// </summary>
        private void GetCashLetterDate(long _FileID, int nSpaces, ref StringBuilder sb)
        {
            m_SQL.AppendWithNoComma("-- files with the cash letter date", nSpaces, ref sb);
            m_SQL.AppendWithNoComma(string.Format(@"(SELECT TOP 1 c.BusinessDt FROM _X937_01_File as f INNER JOIN _X937_10_CashLetter as c on c.FileId = f.FileId WHERE f.FileId = {0} ORDER BY c.clid ASC)", _FileID), nSpaces, ref sb);
        }

        /// <summary>
        /// Emits the FROM and WHERE used to count non-return files with IDs up to _FileID that
        /// share that file's cash letter date. The WHERE text ends with "c.BusinessDt = " and is
        /// completed by the subquery appended right after it, so the two calls must stay in this
        /// order.
        /// </summary>
        private void GetFromWhereCashLetterDate(long _FileID, int nSpaces, ref System.Text.StringBuilder sb)
        {
            m_SQL.AppendWithNoComma(@"FROM _X937_01_File as f", nSpaces, ref sb);
            m_SQL.AppendWithNoComma(@"INNER JOIN _X937_10_CashLetter as c on c.FileId = f.FileId", nSpaces, ref sb);
            m_SQL.AppendWithNoComma(@"INNER JOIN _ItemSummary as s on s.FileId = f.fileid", nSpaces, ref sb);
            m_SQL.AppendWithNoComma(string.Format(@"WHERE s.IsReturnFile = 0 AND f.FileId <= {0} and c.BusinessDt = ", _FileID), nSpaces, ref sb);
            GetCashLetterDate(_FileID, nSpaces + 5, ref sb);
        }

        /// <summary>
        /// Computes a 1-based position for the file among same-date files. The count is distinct
        /// non-return files with the same business date and IDs up to _FileID, plus load log
        /// entries for deleted files whose IDs fall between the lowest such same-date file ID and
        /// _FileID. For example, surviving same-date files 10, 12 and 15 with a deleted, logged
        /// file 11 give 3 + 1 = 4 when asked for 15.
        /// </summary>
        public int GetFileOrder(long _FileID)
        {
            // This stays 1 when the query returns no row or a null value.
            int rv = 1; 
            X9SQLDataContext dc = GetDataContext(ConnectionString);

            const int nSpaces0 = 0;
            const int nSpaces5 = 5;
            const int nSpaces10 = 10;
            const int nSpaces15 = 15;
            const int nSpaces20 = 20;             
            StringBuilder sb = new StringBuilder();
            // The outer COUNT uses DISTINCT because the _ItemSummary join can return several rows
            // for one file.
            m_SQL.AppendWithNoComma("SELECT COUNT(DISTINCT f.FileId) + ", ref sb);
            m_SQL.AppendWithNoComma("-- add to COUNT any files that were deleted", nSpaces5, ref sb);
            m_SQL.AppendWithNoComma("(SELECT COUNT(flog.FileId)", nSpaces5, ref sb);
            m_SQL.AppendWithNoComma("FROM _FileLoadLog as flog", nSpaces10, ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_01_File as f on f.FileId=flog.FileId", nSpaces10, ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _ItemSummary as s on s.FileId = f.fileid", nSpaces10, ref sb);
            // A deleted file has no file row or summary row, so the left joins leave
            // s.IsReturnFile null. Only log entries with no matching file row are counted.
            m_SQL.AppendWithNoComma(string.Format("WHERE (s.IsReturnFile IS NULL OR s.IsReturnFile = 0) AND f.FileId IS NULL AND flog.FileId <= {0} and flog.FileId >=", _FileID), nSpaces10, ref sb);
            m_SQL.AppendWithNoComma("-- find out what the min value is for Counting deleted files", nSpaces15, ref sb);
            m_SQL.AppendWithNoComma("(SELECT (MIN(f.FileId))", nSpaces15, ref sb);
            GetFromWhereCashLetterDate(_FileID, nSpaces20, ref sb);
            m_SQL.AppendWithNoComma("))", nSpaces10, ref sb);
            GetFromWhereCashLetterDate(_FileID, nSpaces0, ref sb);
            string rawSQL = sb.ToString();

            Benchmark dur = new Benchmark();
            TraceSQL("GetFileOrder", rawSQL);
            IEnumerable <int?> query = dc.ExecuteQuery<int?>(rawSQL);
            TraceSQLBenchmark("GetFileOrder", rawSQL, dur);
            DbCommon.LogIfSlow("GetFileOrder", dur, dc.CommandTimeout, rawSQL);
            // Only the first value is used, and a null leaves the default of 1.
            foreach (int? queryvalue in query)
            {
                if (queryvalue == null)
                {
                    break;
                }
                rv = queryvalue.Value;
                break;
            }
            dc.Dispose();
            return rv;
        }
        /// <summary>
        /// Returns the BusinessDt of the file's cash letter with the lowest CLID, the same choice
        /// GetCashLetterDate makes in SQL. Returns default(DateTime) when the file has no cash
        /// letters.
        /// </summary>
        public DateTime GetFileCashLetterDate(long _FileID)
        {
            DateTime rv=new DateTime();

            Benchmark dur = new Benchmark();
            X9SQLDataContext dc = GetDataContext(ConnectionString);

            var cashletters = dc._X937_10_CashLetters;
            var files = dc._X937_01_Files;

            var query =
                from c in cashletters
                join f in files on c.FileID equals f.FileID
                where f.FileID == _FileID
                orderby c.CLID ascending
                select c.BusinessDt;

            foreach (DateTime? f in query)
            {
                rv = f.Value;
                break;
            }
            dc.Dispose();
            return rv;
        }
        public bool IsReturnFile(long _FileID)
        {
            return DbFile.IsReturnFile(DbCommon.GetOptions(), _FileID);
        }

        protected override string GetSelectFields(object parms)
        {
            throw new NotImplementedException();
        }

        protected override string GetFromClause(List<BaseCriteriaP<EmptyFieldTag>> criteria, object parms)
        {
            throw new NotImplementedException();
        }

        protected override void Validate(List<BaseCriteriaP<EmptyFieldTag>> criteria)
        {
            throw new NotImplementedException();
        }
    }

        #endregion


    #region FileLoadLogEntry

    /// <summary>
    /// One row of the file load log with timing, counts and outcome. Every value is nullable, as
    /// the projection in GetFileLoadLogEntry fills it directly from the log columns.
    /// </summary>
    public class FileLoadLogEntry
    {
        public long? FileID { get; set; }
        public string FileName { get; set; }
        public DateTime? StartDateTime{ get; set; }
        public DateTime? EndDateTime{ get; set; }
        public int? OverallDuration{ get; set; }
        public int? ParseDuration{ get; set; }
        public int? SaveDuration{ get; set; }
        public int? FileRecordCount{ get; set; }
        public int? RecordsSaved{ get; set; }
        public int? RecordsSavedPerSecond{ get; set; }
        public int? ItemsSaved{ get; set; }
        public int? ItemsSavedPerSecond{ get; set; }
        public int? NumOpsThisInstance{ get; set; }
        public int? DuplicateImageCount { get; set; }
        public int? DuplicateItemCount { get; set; }
        public string Result { get; set; }
        public string ResultErrorMessage { get; set; }
        
        public FileLoadLogEntry()
        {
        }
    }


    /// <summary>
    /// Reads a single load log entry for a file through the LINQ to SQL data context.
    /// </summary>
    class FileLoadLogEntryQuery : BaseQuery<FileLoadLogEntry, EmptyFieldTag>
    {
        protected override bool IsGrouped
        {
            get
            {
                return false;
            }
        }

        protected override bool IsDistinct
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Filters _FileLoadLogs on FileID and projects the rows into FileLoadLogEntry.
        /// CopyFirstResult supplies the returned entry. The query's text is traced and checked
        /// against the slow-query log under the name FileLoadLogEntry.
        /// </summary>
        public FileLoadLogEntry GetFileLoadLogEntry(string strConnection, long? nFileID)
        {
            X9SQLDataContext dc = GetDataContext(strConnection);

            Benchmark dur = new Benchmark();
            // Several columns are renamed in this projection: ErrorMessage becomes
            // ResultErrorMessage, DuplicateCount becomes DuplicateItemCount, and DupImageCount
            // becomes DuplicateImageCount.
            IQueryable<FileLoadLogEntry> query =
                dc._FileLoadLogs.Where(l => l.FileID == nFileID)
                .Select(l => new FileLoadLogEntry()
                {
                    FileID = l.FileID,
                    FileName = l.FileName,
                    StartDateTime = l.StartDttm,
                    EndDateTime = l.EndDttm,
                    OverallDuration = l.OverallDuration,
                    ParseDuration = l.ParseDuration,
                    SaveDuration = l.SaveDuration,
                    FileRecordCount = l.FileRecordCount,
                    RecordsSaved = l.RecordsSaved,
                    RecordsSavedPerSecond = l.RecordsSavedPerSecond,
                    ItemsSaved = l.ItemsSaved,
                    ItemsSavedPerSecond = l.ItemsSavedPerSecond,
                    NumOpsThisInstance = l.NumOpsThisInstance,
                    Result = l.Result,
                    ResultErrorMessage = l.ErrorMessage,
                    DuplicateItemCount = l.DuplicateCount,
                    DuplicateImageCount = l.DupImageCount
                });
            TraceSQL("FileLoadLogEntry", query.ToString());
            TraceSQLBenchmark("FileLoadLogEntry", query.ToString(), dur);
            DbCommon.LogIfSlow("FileLoadLogEntry", dur, dc.CommandTimeout, query.ToString());
            FileLoadLogEntry rv = CopyFirstResult(query);
            dc.Dispose();
            return rv;
        }
    }

        #endregion
}
