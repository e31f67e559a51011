/*
 * Summarises return items by return reason. Each code in _ReturnCodes is listed with how many
 * return items from incoming files with IngestedItemStatus 3 carry it, optionally limited to files
 * received within a date range. The query text is written out in full and run through
 * ExecuteQuery, so the base class's select and from hooks return empty strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace MelsaRia.X9SQL.Query
{
    internal class ReturnReasonSummaryQuery : BaseQueryWithCriteria<ReturnReasonSummary, EmptyFieldTag>
    {
        private string GetSubSelect(DateTime? dtFrom, DateTime? dtTo)
        {
            StringBuilder sb = new StringBuilder();
            m_SQL.AppendWithNoComma("	SELECT COUNT(I.ReturnItemID) AS NumItems, I.ReturnReason", ref sb);
            m_SQL.AppendWithNoComma("	FROM _X937_31_ReturnItem AS I", ref sb);
            m_SQL.AppendWithNoComma("	INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID ", ref sb);
            m_SQL.AppendWithNoComma("	INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID ", ref sb);
            m_SQL.AppendWithNoComma("	INNER JOIN _X937_01_File AS F ON F.FileID = C.FileID", ref sb);
            m_SQL.AppendWithNoComma("	WHERE F.IsIncoming = 1 AND I.IngestedItemStatus = 3", ref sb);
            // Both bounds are inclusive and written in invariant ISO form to whole seconds, so
            // fractional seconds in dtFrom or dtTo are dropped. A null bound leaves that side of
            // the range open.
            if (dtFrom.HasValue) sb.AppendFormat(CultureInfo.InvariantCulture, "AND F.RecdDttm >= '{0:yyyy-MM-ddTHH:mm:ss}'", dtFrom.Value);
            if (dtTo.HasValue) sb.AppendFormat(CultureInfo.InvariantCulture, "AND F.RecdDttm <= '{0:yyyy-MM-ddTHH:mm:ss}'", dtTo.Value);
            m_SQL.AppendWithNoComma("GROUP BY I.ReturnReason", ref sb);
            return sb.ToString();
        }

        /// <summary>
        /// The left join keeps codes with no matching items, and the CASE turns their null count
        /// into 0. Codes equal to a single space are excluded, and rows come back in R.ID order.
        /// </summary>
        public List<ReturnReasonSummary> GetReturnReasonSummary(DateTime? dtFrom, DateTime? dtTo)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT ");
            m_SQL.AppendWithComma("R.Code", ref sb);
            m_SQL.AppendWithComma("R.ShortDescription", ref sb);
            m_SQL.AppendWithNoComma("(CASE WHEN I.NumItems IS NULL THEN 0 ELSE I.NumItems END) as Items", ref sb);
            m_SQL.AppendWithNoComma("FROM _ReturnCodes AS R", ref sb);
            m_SQL.AppendWithNoComma($"LEFT OUTER JOIN ({GetSubSelect(dtFrom, dtTo)}) AS I ON I.ReturnReason = R.Code ", ref sb);
            m_SQL.AppendWithNoComma("WHERE Code <> ' '", ref sb);
            m_SQL.AppendWithNoComma("ORDER BY R.ID", ref sb);
            return ExecuteQuery(sb.ToString(), "ReturnReasonSummary");
        }

        protected override bool IsGrouped { get { return false; } }
        protected override bool IsDistinct { get { return false; } }
        /// <summary>
        /// Returns empty because GetReturnReasonSummary builds its own complete statement.
        /// </summary>
        protected override string GetSelectFields(object parms)
        {
            return "";
        }

        protected override string GetFromClause(List<BaseCriteria<EmptyFieldTag>> criteria, object parms)
        {
            return "";
        }

        protected override void Validate(List<BaseCriteria<EmptyFieldTag>> criteria)
        {
        }
    }
    /// <summary>
    /// One row of the summary: the code, its short description and its item count, which is 0 when
    /// no items match.
    /// </summary>
    public class ReturnReasonSummary
    {
        public string Code { get; set; }
        public string ShortDescription { get; set; }
        public int Items { get; set; }
    }

}
