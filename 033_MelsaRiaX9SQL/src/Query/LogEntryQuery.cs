/*
 * Builds and runs SQL queries over the _DBLog table, returning LogEntry rows or their count for
 * caller-supplied criteria. LogEntryCriteriaP tells the shared criteria base class which SQL
 * expression and data type stand for each ELogEntryField. LogEntryQueryP supplies the column list
 * and the join chain, and the base class combines them with the criteria in GetData or GetCount.
 * X9Settings.X9Returns_InForwards_OutReturns must read the same while both the select list and the
 * from clause are built, because the payor column refers to aliases that only that flag's extra
 * joins define.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Query
{
    [Serializable]
    public class LogEntryCriteriaP : BaseCriteriaP<ELogEntryField>
    {
        /// <summary>
        /// Fields that are not plain columns get an explicit expression. Every other tag's enum
        /// name is used directly as the column name, so such a tag must match a column reachable
        /// through the FROM clause built below.
        /// </summary>
        override protected string DBField
        {
            get
            {
                switch (FieldTag)
                {
                    // Prefers the file found by the log's own FileRef (FL). It falls back to the
                    // file reached through the return item's bundle and cash letter (F), matching
                    // the IsIncoming column in the select list.
                    case ELogEntryField.IsIncoming:        return "CAST(CASE WHEN FL.IsIncoming IS NULL THEN F.IsIncoming ELSE FL.IsIncoming END AS bit)";
                    // The Payor alias exists only when X9Returns_InForwards_OutReturns adds its
                    // joins, so a criterion on this field needs that setting on.
                    case ELogEntryField.PayorSequenceNum:  return "Payor.EndorsingSeqNum";
                    default:                    return FieldTag.ToString();
                }
            }//end get
        }//end DBField

        /// <summary>
        /// Chooses how criterion values are typed: the four ID and type tags are numbers,
        /// IsIncoming is a bit and LogDateTime is a date. Every other tag, PayorSequenceNum
        /// included, falls through to string.
        /// </summary>
        override internal EFieldDataType FieldDataType
        {
            get
            {
                switch (FieldTag)
                {
                    case ELogEntryField.LogType:
                    case ELogEntryField.AuditType:
                    case ELogEntryField.LogID:
                    case ELogEntryField.ReturnRef:   return EFieldDataType.Number;
                    case ELogEntryField.IsIncoming:  return EFieldDataType.Bool;
                    case ELogEntryField.LogDateTime: return EFieldDataType.Date;
                    case ELogEntryField.PayorSequenceNum:
                    default:                         return EFieldDataType.String;
                }
            }
        }

        public LogEntryCriteriaP() : base() { }

        public LogEntryCriteriaP(ELogEntryField tag, string strEqualValue, EFieldOrder order)
            : base(tag, strEqualValue, order)
        {

        }

        public LogEntryCriteriaP(ELogEntryField tag, List<string> EqualValueList, EFieldOrder order)
            : base(tag, EqualValueList, order)
        {
        }

        public LogEntryCriteriaP(ELogEntryField tag, string lowvalue, string highvalue, EFieldOrder order)
            : base(tag, lowvalue, highvalue, order)
        {
        }

        /// <summary>
        /// Every log field may be used for ordering.
        /// </summary>
        public override bool OkToOrderBy
        {
            get { return true; }
        }

        internal override bool FieldTagIsEqual(ELogEntryField tag)
        {
            return (this.FieldTag == tag);
        }
    }//end criteria class




    internal class LogEntryQueryP : BaseQueryWithCriteriaP<LogEntry, ELogEntryField>
    {

        /// <summary>
        /// Criteria are copied into a list of the base type because List&lt;T&gt; is not covariant.
        /// The base GetData is then given the connection, that list, "LogEntries" and false.
        /// </summary>
        public List<LogEntry> GetLogEntries(String strConnection, QueryOptions o, List<LogEntryCriteriaP> criteria)
        {
            List<BaseCriteriaP<ELogEntryField>> list = new List<BaseCriteriaP<ELogEntryField>>();
            foreach (LogEntryCriteriaP item in criteria)
                list.Add(item);
            return base.GetData(strConnection, list, "LogEntries", false);
        }//end getlogentries



        /// <summary>
        /// Uses the same copy as GetLogEntries. The base GetCount then receives LogID as its column
        /// argument and returns the number of matching rows.
        /// </summary>
        public Int64 CountLogEntries(String strConnection, QueryOptions o, List<LogEntryCriteriaP> criteria)
        {
            List<BaseCriteriaP<ELogEntryField>> list = new List<BaseCriteriaP<ELogEntryField>>();
            foreach (LogEntryCriteriaP item in criteria)
                list.Add(item);
            return base.GetCount(strConnection, list, "LogEntries", "LogID", false);
        }//end countlogentries







        #region private implementation
        /// <summary>
        /// Each AppendWithComma leaves a separator after its column, so the final column is added
        /// with AppendWithNoComma. This is why the optional payor column sits before IsIncoming and
        /// not after it.
        /// </summary>
        override protected String GetSelectFields(object parms)
        {
            StringBuilder select = new StringBuilder();
            m_SQL.AppendWithComma("LogID", ref select);
            m_SQL.AppendWithComma("CAST(LogType AS int) as LogType", ref select);
            m_SQL.AppendWithComma("CAST(AuditType AS int) as AuditType", ref select);
            m_SQL.AppendWithComma("AuditBefore", ref select);
            m_SQL.AppendWithComma("AuditAfter", ref select);
            m_SQL.AppendWithComma("L.ItemID", ref select);
            m_SQL.AppendWithComma("L.ReturnItemID", ref select);
            m_SQL.AppendWithComma("CreditItemID", ref select);
            m_SQL.AppendWithComma("L.UserID", ref select);
            m_SQL.AppendWithComma("L.ItemCategoryID", ref select);
            m_SQL.AppendWithComma("IC.FullName as ItemCategoryName", ref select);
            m_SQL.AppendWithComma("R.ItemStatus as ItemStatusID", ref select);
            // The log row's own FileRef wins. When it is null, the file reached through the return
            // item supplies it.
            m_SQL.AppendWithComma("CAST(CASE WHEN L.FileRef IS NULL THEN F.FileRef ELSE L.FileRef END AS bigint) AS FileRef", ref select);
            m_SQL.AppendWithComma("LogDateTime", ref select);
            m_SQL.AppendWithComma("Subject", ref select);
            m_SQL.AppendWithComma("Message", ref select);
            m_SQL.AppendWithComma("Benchmark", ref select);
            m_SQL.AppendWithComma("TechyInfo", ref select);
            // Built-in accounts get a readable label instead of their user name: {1} is the
            // database user, {2} the website user and {3} the service user, which is labelled
            // System. An unset ID becomes -1, so the SQL still has a number. For example, with
            // DatabaseUserID 7 and short name ABC, a row with UserID 7 shows "ABC Database".
            m_SQL.AppendWithComma(String.Format("(CASE WHEN L.UserID = {1} THEN '{0}' + ' Database' WHEN L.UserID = {3} THEN '{0}' + ' System' WHEN L.UserID = {2} THEN '{0}' + ' Web' ELSE UserName END) AS UserName",
                X9Settings.SystemShortName,
                X9Settings.DatabaseUserID.GetValueOrDefault(-1),
                X9Settings.WebsiteUserID.GetValueOrDefault(-1),
                X9Settings.ServiceUserID.GetValueOrDefault(-1)
                ), ref select);
            m_SQL.AppendWithComma("Computer", ref select);
            m_SQL.AppendWithComma("ReturnRef", ref select);
            // Must agree with the same check in GetFromClause, which is what defines the Payor
            // alias.
            if (X9Settings.X9Returns_InForwards_OutReturns)
            {
                m_SQL.AppendWithComma("Payor.EndorsingSeqNum AS PayorSequenceNum", ref select);
            }
            m_SQL.AppendWithNoComma("CAST(CASE WHEN FL.IsIncoming IS NULL THEN F.IsIncoming ELSE FL.IsIncoming END AS bit) AS IsIncoming", ref select);
            return select.ToString();
        }//end getselectfields()

        override protected bool IsGrouped { get { return false; } }
        override protected bool IsDistinct { get { return false; } }

        override protected String GetFromClause(List<BaseCriteriaP<ELogEntryField>> criteria, object parms)
        {
            // Every join is LEFT OUTER, so log rows without a user, return item, file or category
            // are still returned, with nulls in those columns.
            StringBuilder from = new StringBuilder("FROM _DBLog AS L");
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User ON L.UserID=_User.UserID", ref from);
            // R, B, C and F walk from the return item up to its file. FL is a second, direct route
            // through the log's FileRef.
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_31_ReturnItem AS R ON R.ReturnItemID=L.ReturnItemID", ref from);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_20_Bundle AS B ON B.BundleID = R.BundleID", ref from);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID", ref from);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_01_File AS F ON F.FileID = C.FileID", ref from);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_01_File AS FL on FL.FileRef = L.FileRef", ref from);
            m_SQL.AppendWithNoComma("LEFT OUTER JOIN _ItemCategory AS IC on IC.ItemCategoryID = L.ItemCategoryID", ref from);


            if (X9Settings.X9Returns_InForwards_OutReturns)
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_25_Item AS I ON I.ItemID = L.ItemID", ref from);
                // Picks the highest AddendCID among internal addendum C records for each item, and
                // the next join fetches that record's endorsement data. As a result, at most one
                // payor row matches each item.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN(SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal = 1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID", ref from);
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN(SELECT AddendCID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_28_AddendumC) AS Payor ON Payor.AddendCID = FindPayor.AddendCID", ref from);
            }

            return from.ToString();
        }//end getFromclause




        override protected void Validate(List<BaseCriteriaP<ELogEntryField>> criteria)
        {

        }//end Validate
        #endregion


    }//end query data
}//end namespace
