/*
 * Builds SELECT and COUNT statements from a list of criteria and runs them through a LINQ to SQL
 * DataContext, retrying while the database is busy. GetData and GetCount first call Validate. They
 * then join the subclass's FROM clause with the WHERE text assembled from each criterion. GetData
 * adds the select fields and ORDER BY and calls ExecuteQuery, while GetCount uses a count select
 * and calls ExecuteCountQuery. Both executors reuse Conn's connection and transaction when a
 * connection exists; otherwise they open a context on ConnectionString. Whether they succeed or
 * throw, they dispose the context and call Conn.Close().
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

namespace MelsaRia.X9SQL.Query
{
    // Classes for query information                                                  
    [Serializable]
    internal abstract class BaseQueryWithCriteria<T, FieldTagT> : BaseQuery<T, FieldTagT>
    {        
        /// <summary>
        /// This is the total number of attempts, including the first, so the default of 3 runs the
        /// statement at most three times. With zero the loop never runs, and the executors return
        /// an empty list or 0.
        /// </summary>
        public int NumberOfRetries { get; set; }
        /// <summary>
        /// Pause in milliseconds after each busy failure that will be retried.
        /// </summary>
        public int WaitBetweenRetriesMs { get; set; }
        protected BaseQueryWithCriteria()
        {
            NumberOfRetries = 3;
            WaitBetweenRetriesMs = 1000;
        }
        protected abstract string GetSelectFields(object parms);
        protected abstract string GetFromClause(List<BaseCriteria<FieldTagT>> criteria, object parms);
        protected abstract void Validate(List<BaseCriteria<FieldTagT>> criteria);
        /// <summary>
        /// Example: ProcTop 100 with IsDistinct gives "SELECT DISTINCT TOP (100) ", followed by the
        /// subclass's field list.
        /// </summary>
        protected string GetSelectClause(object parms)
        {
            StringBuilder sb = new StringBuilder();
            if (IsDistinct)
                sb.AppendFormat("SELECT DISTINCT TOP ({0}) ", QueryOptions.ProcTop);
            else
                sb.AppendFormat("SELECT TOP ({0}) ", QueryOptions.ProcTop);

            sb.Append(this.GetSelectFields(parms));

            return sb.ToString();
        }
        /// <summary>
        /// Adds each criterion's FieldTag to InternalFields once, in first-seen order; tags already
        /// present are skipped.
        /// </summary>
        protected void SetupInternalFields(List<BaseCriteria<FieldTagT>> criteria)
        {
            foreach (BaseCriteria<FieldTagT> item in criteria)
            {
                if (!this.InternalFields.Contains(item.FieldTag))
                    this.InternalFields.Add(item.FieldTag);
            }
        }
        /// <summary>
        /// Uses CopyResults to turn the rows into the returned list. Subclasses can override this
        /// default path.
        /// </summary>
        protected virtual List<T> ExecuteQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            return this.ExecuteQuery(strSQL, strTraceRoot, CopyResults, parameters);
        }
        /// <summary>
        /// parameters go to DataContext.ExecuteQuery, which binds them to {0}, {1} and so on in
        /// strSQL.
        /// </summary>
        protected List<T> ExecuteQuery(string strSQL, string strTraceRoot, CopyResultsDelegate copyResultsCallback, params object[] parameters)
        {
            List<T> lstAns = new List<T>();
            DataContext db = null;
            try
            {
                this.TraceSQL(strTraceRoot, strSQL);
                
                // With a connection from Conn, the query runs inside Conn's transaction. Without
                // one, a new context is opened on ConnectionString.
                if (this.Conn.SqlConn == null)
                    db = new DataContext(ConnectionString);
                else
                {
                    db = new DataContext(this.Conn.SqlConn);
                    db.Transaction = this.Conn.SqlTrans;
                }
                
                db.CommandTimeout = this.QueryOptions.CommandTimeout;
                DBLogger oLog = new DBLogger(String.Format("Execute Query {0}", strTraceRoot));
                oLog.TechyInfo = strSQL;

                // Trace with the default 3 attempts: a busy failure on attempt 1 only sleeps. On
                // attempt 2 it logs "Attempt 2 failed" and sleeps, and on attempt 3 it rethrows.
                // Any other exception is logged with the SQL and rethrown at once.
                for (int i = 0; i < this.NumberOfRetries; i++)
                {
                    try
                    {
                        MelsaRia.Internal.Benchmark oTimeTakenTimer = new MelsaRia.Internal.Benchmark();
                        IEnumerable<T> oEnumerableT = db.ExecuteQuery<T>(strSQL, parameters);
                        this.TraceSQLBenchmark(strTraceRoot, strSQL, oTimeTakenTimer);

                        DbCommon.LogIfSlow(oLog.Subject, oTimeTakenTimer, db.CommandTimeout, strSQL + " " + this.parameterText(parameters));
                        {
                            // The callback runs while the context is still open and must read the
                            // rows here, because the finally block disposes the context. An
                            // exception thrown while reading goes through the same retry logic.
                            lstAns = copyResultsCallback(oEnumerableT);
                        }                        
                        break;
                    }
                    catch (Exception e)
                    {
                        if (DBHelper.DatabaseIsBusy(e))
                        {
                            if (i >= (this.NumberOfRetries - 1))
                                throw;

                            // The first busy failure is not logged. Later ones record the timeout,
                            // message and SQL on the current logger, then switch to a fresh logger
                            // for the next attempt.
                            if (i > 0)
                            {
                                oLog.TechyInfo = string.Format("CommandTimeoutSecs:{0} Info:{1} Sql:{2} ", db.CommandTimeout, e.Message, strSQL);
                                oLog.ForceTechyInfo = true;
                                oLog = new DBLogger(String.Format("Execute Query {0}", strTraceRoot));
                                oLog.LogTechyMessage(String.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", (i + 1), WaitBetweenRetriesMs));

                            }
                            System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                        {
                            oLog.TechyInfo = strSQL;
                            oLog.LogErrorMessage(e);
                            throw;
                        }
                    }
                }
                return lstAns;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (db != null)
                {
                    db.Dispose();
                }
                // This runs whether the query succeeded or threw, including when Conn supplied the
                // connection.
                this.Conn.Close();
            }
        }
        /// <summary>
        /// Receives the single NumRows column of a count query. The property name must match the
        /// column alias written in GetCount.
        /// </summary>
        private class ItemCount
        {
            public System.Int64? NumRows { get; set; }
        }
        protected long ExecuteCountQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            long lResults = 0;
            DataContext dataContext = null;
            try
            {
                this.TraceSQL(strTraceRoot, strSQL);
                
                if (this.Conn.SqlConn == null)
                    dataContext = new DataContext(ConnectionString);
                else
                {
                    dataContext = new DataContext(this.Conn.SqlConn);
                    dataContext.Transaction = this.Conn.SqlTrans;
                }

                dataContext.CommandTimeout = this.QueryOptions.CommandTimeout;
                DBLogger oLog = new DBLogger(String.Format("Execute Query {0}", strTraceRoot));

                for (int i = 0; i < this.NumberOfRetries; i++)
                {
                    try
                    {
                        MelsaRia.Internal.Benchmark oTimeTakenTimer = new MelsaRia.Internal.Benchmark();
                        IEnumerable<ItemCount> oEnumerableT = dataContext.ExecuteQuery<ItemCount>(strSQL, parameters);
                        this.TraceSQLBenchmark(strTraceRoot, strSQL, oTimeTakenTimer);

                        DbCommon.LogIfSlow(oLog.Subject, oTimeTakenTimer, dataContext.CommandTimeout, strSQL + " " + this.parameterText(parameters));

                        {
                            // Only the first row is read, and a NULL count leaves the result at 0.
                            foreach (ItemCount oItem in oEnumerableT)
                            {
                                if (oItem.NumRows == null)
                                    break;
                                else
                                {
                                    lResults = oItem.NumRows.Value;
                                    break;
                                }                                
                            }
                        }                        
                        break;
                    }
                    catch (Exception e)
                    {
                        if (DBHelper.DatabaseIsBusy(e))
                        {
                            if (i >= (this.NumberOfRetries - 1))
                                throw;

                            if (i > 0)
                            {
                                oLog.TechyInfo = string.Format("CommandTimeoutSecs:{0} Info:{1} Sql:{2} ", dataContext.CommandTimeout, e.Message, strSQL);
                                oLog.ForceTechyInfo = true;
                                oLog = new DBLogger(String.Format("Execute Count Query {0}", strTraceRoot));
                                oLog.LogTechyMessage(String.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", (i + 1), WaitBetweenRetriesMs));

                            }
                            System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                        {
                            oLog.TechyInfo = strSQL;
                            oLog.LogErrorMessage(e);
                            throw;
                        }
                    }
                }
                return lResults;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (dataContext != null)
                {
                    dataContext.Dispose();
                }
                this.Conn.Close();
            }
        }
        /// <summary>
        /// The statement is laid out one clause per line: SELECT TOP with the fields, then FROM,
        /// WHERE and ORDER BY; the last two lines may be empty. Validate is called before any SQL
        /// text is built.
        /// </summary>
        protected List<T> GetData(string strConnection, List<BaseCriteria<FieldTagT>> criteria, string strTraceRoot, object parms, params object[] sqlparameters)
        {
            this.Validate(criteria);
            StringBuilder sb = new StringBuilder();

            sb.Append(GetSelectClause(parms));
            sb.Append("\n");
            sb.Append(this.GetFromClause(criteria, parms));

            sb.Append("\n");
            sb.Append(this.GetWhereClause(criteria));

            sb.Append("\n");
            sb.Append(this.GetOrderByClause(criteria));
            return this.ExecuteQuery(sb.ToString(), strTraceRoot, sqlparameters);
        }
        protected long GetCount(string strConnection, List<BaseCriteria<FieldTagT>> criteria, string strTraceRoot, object parms, params object[] sqlparameters)
        {                       
            this.Validate(criteria);
            StringBuilder sb = new StringBuilder();
            // The count is cast to bigint so it maps onto ItemCount's Int64 NumRows. No ORDER BY
            // is appended for a count.
            sb.Append("select CAST(count(*) as bigint) as NumRows");
            sb.Append("\n");
            sb.Append(this.GetFromClause(criteria, parms));
            sb.Append("\n");
            sb.Append(this.GetWhereClause(criteria));
            return ExecuteCountQuery(sb.ToString(), strTraceRoot, sqlparameters);
        }
        /// <summary>
        /// Criteria marked SortFieldOnly are skipped. With none left the result is empty and the
        /// statement has no WHERE. Example: two criteria give "WHERE T.A = 1 \n\tAND T.B &gt;= 2".
        /// </summary>
        protected string GetWhereClause(List<BaseCriteria<FieldTagT>> criteria)
        {
            StringBuilder sw = new StringBuilder();
            for (int i = 0; i < criteria.Count; i++)
            {
                BaseCriteria<FieldTagT> CriteriaItem = criteria[i];

                if (!CriteriaItem.SortFieldOnly)
                {
                    if (sw.Length == 0)
                        sw.Append("WHERE ");
                    else
                        sw.Append(" \n\tAND ");

                    sw.Append(CriteriaItem.WhereExpression);
                }
            }
            return sw.ToString();
        }
        /// <summary>
        /// Criteria with NoOrder, or with OkToOrderBy false, are skipped. A field already listed,
        /// as judged by FieldTagIsEqual, is not repeated, so the first criterion for a field sets
        /// its direction. Example: A ascending, B descending, then A descending gives "ORDER BY T.A
        /// ASC, \n\tT.B DESC".
        /// </summary>
        protected string GetOrderByClause(List<BaseCriteria<FieldTagT>> criteria)
        {
            StringBuilder sb = new StringBuilder("");
            List<FieldTagT> lstFieldTags = new List<FieldTagT>();
            int cnt = 0;

            foreach (BaseCriteria<FieldTagT> item in criteria)
            {
                if ((item.FieldOrder != EFieldOrder.NoOrder) && (item.OkToOrderBy))
                {
                    bool bIsDupe = false;
                    foreach (FieldTagT tag in lstFieldTags)
                    {
                        if (item.FieldTagIsEqual(tag))
                        {
                            bIsDupe = true;
                            break;
                        }
                    }
                    if (!bIsDupe)
                    {
                        lstFieldTags.Add(item.FieldTag);

                        if (cnt == 0)
                            sb.Append("ORDER BY ");
                        else
                            sb.Append(", \n\t");

                        sb.Append(item.OrderByExpression);
                        cnt++;
                    }
                }
            }
            return sb.ToString();
        }
    }

}
