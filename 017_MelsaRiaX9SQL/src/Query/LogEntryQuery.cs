/*
 * Reads database log rows joined to users, return items, bundles, cash letters, files and item
 * categories, using the inherited GetData and GetCount. The criteria lists are copied into lists
 * of the base type first. The X9Returns_InForwards_OutReturns setting adds the payor column and
 * the joins behind it together.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// Query for criteria in the log entries list
    /// </summary>
    class LogEntryQuery : BaseQueryWithCriteriaP<LogEntry, ELogEntryField>
    {
        public List<LogEntry> GetLogEntries(string strConnection, QueryOptions o, List<LogEntryCriteria> criteria)
        {
            // The list is copied because List<LogEntryCriteria> cannot be passed where
            // List<BaseCriteriaP<ELogEntryField>> is expected, since generic lists are invariant.
            List<BaseCriteriaP<ELogEntryField>> criteriainterface = new List<BaseCriteriaP<ELogEntryField>>();
            foreach (LogEntryCriteria f in criteria)
            {
                criteriainterface.Add(f);
            }
            return GetData(strConnection, criteriainterface, "LogEntries", false);
        }

        public long CountLogEntries(string strConnection, QueryOptions o, List<LogEntryCriteria> criteria)
        {
            List<BaseCriteriaP<ELogEntryField>> criteriainterface = new List<BaseCriteriaP<ELogEntryField>>();
            foreach (LogEntryCriteria f in criteria)
            {
                criteriainterface.Add(f);
            }
            // Counts rows through the base class, with LogID as the counted column.
            return GetCount(strConnection, criteriainterface, "LogEntries", "LogID", false);
        }

        protected override string GetSelectFields(object parms)
        {
            StringBuilder sb = new StringBuilder();
            m_SQL.AppendWithComma("LogID", ref sb);
            m_SQL.AppendWithComma("CAST(LogType AS int) as LogType", ref sb);
            m_SQL.AppendWithComma("CAST(AuditType AS int) as AuditType", ref sb);
            m_SQL.AppendWithComma("AuditBefore", ref sb);
            m_SQL.AppendWithComma("AuditAfter", ref sb);
            m_SQL.AppendWithComma("L.ItemID", ref sb);
            m_SQL.AppendWithComma("L.ReturnItemID", ref sb);
            m_SQL.AppendWithComma("CreditItemID", ref sb);
            m_SQL.AppendWithComma("L.UserID", ref sb);
            m_SQL.AppendWithComma("L.ItemCategoryID", ref sb);
            m_SQL.AppendWithComma("IC.FullName as ItemCategoryName", ref sb);
            m_SQL.AppendWithComma("R.ItemStatus as ItemStatusID", ref sb);
            // Prefers the log's own FileRef and otherwise uses the file reached through return
            // item, bundle and cash letter; if L.FileRef is null and that file's FileRef is 9, the
            // result is 9.
            m_SQL.AppendWithComma("CAST(CASE WHEN L.FileRef IS NULL THEN F.FileRef ELSE L.FileRef END AS bigint) AS FileRef", ref sb);
            m_SQL.AppendWithComma("LogDateTime", ref sb);
            m_SQL.AppendWithComma("Subject", ref sb); 
            m_SQL.AppendWithComma("Message", ref sb);
            m_SQL.AppendWithComma("Benchmark", ref sb);
            m_SQL.AppendWithComma("TechyInfo", ref sb);
            // In the format, {0} is the short name, {1} the database user, {3} the service user
            // shown as "System" and {2} the website user shown as "Web". A missing ID becomes -1,
            // so that branch matches no ordinary user.
            m_SQL.AppendWithComma(string.Format("(CASE WHEN L.UserID = {1} THEN '{0}' + ' Database' WHEN L.UserID = {3} THEN '{0}' + ' System' WHEN L.UserID = {2} THEN '{0}' + ' Web' ELSE UserName END) AS UserName",
                X9Settings.SystemShortName,
                X9Settings.DatabaseUserID ?? -1,
                X9Settings.WebsiteUserID ?? -1,
                X9Settings.ServiceUserID ?? -1
            ), ref sb);
            m_SQL.AppendWithComma("Computer", ref sb);
            m_SQL.AppendWithComma("Source", ref sb);
            m_SQL.AppendWithComma("ReturnRef", ref sb);
            // Must stay in step with the joins added under the same setting in GetFromClause, or
            // the Payor alias will be undefined.
            if (X9Settings.X9Returns_InForwards_OutReturns)
            {
                m_SQL.AppendWithComma("Payor.EndorsingSeqNum AS PayorSequenceNum", ref sb);
            }
            m_SQL.AppendWithNoComma("CAST(CASE WHEN FL.IsIncoming IS NULL THEN F.IsIncoming ELSE FL.IsIncoming END AS bit) AS IsIncoming", ref sb);

            return sb.ToString();
        }


        protected override bool IsGrouped { get { return false; } }
        protected override bool IsDistinct { get { return false; } }

        protected override string GetFromClause(List<BaseCriteriaP<ELogEntryField>> criteria, object parms)
        {
            StringBuilder sb = new StringBuilder("FROM _DBLog AS L");
            // Every join is LEFT OUTER, so log rows that have no user, item or file still appear,
            // with null columns.
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User ON L.UserID=_User.UserID", ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_31_ReturnItem AS R ON R.ReturnItemID=L.ReturnItemID", ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_20_Bundle AS B ON B.BundleID = R.BundleID", ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID", ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_01_File AS F ON F.FileID = C.FileID", ref sb);
            // A second alias of the file table, reached directly by the log's FileRef, separate
            // from F, which is reached through the item chain.
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_01_File AS FL on FL.FileRef = L.FileRef", ref sb);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _ItemCategory AS IC on IC.ItemCategoryID = L.ItemCategoryID", ref sb);
            if (X9Settings.X9Returns_InForwards_OutReturns)
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_25_Item AS I ON I.ItemID = L.ItemID", ref sb);
                // Per item, picks the highest AddendCID among internal addendum C rows, so the
                // Payor join adds at most one row for each log entry.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN(SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal = 1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID", ref sb);
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_28_AddendumC AS Payor ON Payor.AddendCID = FindPayor.AddendCID", ref sb);
            }
            return sb.ToString();
        }
        /// <summary>
        /// Empty, so any criteria list is accepted.
        /// </summary>
        protected override void Validate(List<BaseCriteriaP<ELogEntryField>> criteria)
        {
        }
    }
}
