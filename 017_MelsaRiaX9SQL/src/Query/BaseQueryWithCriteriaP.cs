/*
 * Base for queries that turn a list of criteria into a SQL Server statement and run it through a
 * LINQ to SQL DataContext. GetData and GetCount call the subclass's Validate first. They then
 * assemble a SELECT TOP or a count, the subclass's FROM clause, and a WHERE clause whose
 * positional parameters are collected in one list; GetData also adds an ORDER BY. ExecuteQuery and
 * ExecuteCountQuery use the shared Conn connection and transaction when present, or else open a
 * context from ConnectionString. Both retry while the database reports busy and, in a finally
 * block, dispose the context and call Conn.Close.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Text;
using System.Threading;
using MelsaRia.Internal;

namespace MelsaRia.X9SQL.Query
{
#pragma warning disable CS0693

    // T - Class type used by Linq 
    // FieldTagT - An enumeration of all the possible fields
    [Serializable]
    internal abstract class BaseQueryWithCriteriaP<T, FieldTagT> : BaseQuery<T, FieldTagT>
    {
        #region Public Abstract Methods
        /// <summary>
        /// Subclass hooks: the column list placed after SELECT TOP, and the FROM clause built from
        /// the criteria and parms. Validate is called first by GetData and GetCount, before any SQL
        /// text is built.
        /// </summary>
        protected abstract string GetSelectFields(object parms);
        protected abstract string GetFromClause(List<BaseCriteriaP<FieldTagT>> criteria, object parms);
        protected abstract void Validate(List<BaseCriteriaP<FieldTagT>> criteria);
        #endregion

        #region Constructors

        /// <summary>
        /// The defaults give three attempts in total, with a one-second pause after each busy
        /// failure except the last.
        /// </summary>
        protected BaseQueryWithCriteriaP()
        {
            NumberOfRetries = 3;
            WaitBetweenRetriesMs = 1000;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Counts total attempts, not extra ones; at zero or less the loop never runs, so
        /// ExecuteQuery returns an empty list and ExecuteCountQuery returns 0 without executing the
        /// SQL.
        /// </summary>
        public int NumberOfRetries { get; set; }

        public int WaitBetweenRetriesMs { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// ProcTop is formatted straight into the text rather than passed as a parameter; e.g. 500
        /// gives "SELECT TOP (500) " followed by the subclass's field list.
        /// </summary>
        protected string GetSelectClause(object parms)
        {
            StringBuilder strSelect = new StringBuilder();
            if (IsDistinct)
            {
                strSelect.AppendFormat("SELECT DISTINCT TOP ({0}) ", this.QueryOptions.ProcTop);
            }
            else
            {
                strSelect.AppendFormat("SELECT TOP ({0}) ", this.QueryOptions.ProcTop);
            }
            strSelect.Append(GetSelectFields(parms));
            return strSelect.ToString();
        }
        /// <summary>
        /// Adds each criterion's tag to InternalFields once, using Contains to skip tags already
        /// present.
        /// </summary>
        protected void SetupInternalFields(List<BaseCriteriaP<FieldTagT>> criteria)
        {
            foreach (BaseCriteriaP<FieldTagT> crit in criteria)
            {
                if (!InternalFields.Contains(crit.FieldTag))
                {
                    InternalFields.Add(crit.FieldTag);
                }
            }
        }
        protected virtual List<T> ExecuteQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            return ExecuteQuery(strSQL, strTraceRoot, CopyResults, parameters);
        }
        /// <summary>
        /// DataContext.ExecuteQuery binds the parameters array to the {n} placeholders by position,
        /// so the array order must match the numbering produced by GetWhereClause. The context is
        /// disposed in finally, so the callback must read all the rows it needs before returning.
        /// </summary>
        protected List<T> ExecuteQuery(string strSQL, string strTraceRoot, CopyResultsDelegate copyResultsCallback, params object[] parameters)
        {
            DataContext dtSQL = null;
            try
            {
                // Create database object instance
                TraceSQL(strTraceRoot, strSQL, parameters);
                List<T> exeQuery = new List<T>();
                if (Conn.SqlConn == null)
                {
                    dtSQL = new DataContext(ConnectionString);
                }
                else
                {
                    dtSQL = new DataContext(Conn.SqlConn);
                    dtSQL.Transaction = Conn.SqlTrans;
                }
                dtSQL.CommandTimeout = QueryOptions.CommandTimeout;
                var logger = new DBLogger("Execute Query " + strTraceRoot);
                logger.TechyInfo = strSQL;
                // With the default three attempts, a busy error on the first attempt sleeps
                // without logging, on the second logs "Attempt 2 failed" and sleeps, and on the
                // third is rethrown. Any other error is logged with the SQL and parameter text and
                // rethrown at once, without retry.
                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {
                        Benchmark b = new Benchmark();
                        var qry = dtSQL.ExecuteQuery<T>(strSQL, parameters);
                        TraceSQLBenchmark(strTraceRoot, strSQL, b, parameters);
                        DbCommon.LogIfSlow(logger.Subject, b, dtSQL.CommandTimeout, strSQL + " " + parameterText(parameters));
                        // Copy the results from the query 'results' so they are saved 
                        // without relying on a connection to the database.
                        exeQuery = copyResultsCallback(qry);
                        break;
                    }
                    catch (Exception e)
                    {
                        if (DBHelper.DatabaseIsBusy(e))
                        {
                            if (i >= NumberOfRetries - 1)
                            {
                                throw;
                            }
                            if (i > 0) // Do not log the first retry
                            {
                                logger.TechyInfo = string.Format("CommandTimeoutSecs:{0} Info:{1} Sql:{2} ", dtSQL.CommandTimeout, e.Message, strSQL);
                                logger.ForceTechyInfo = true;
                                logger = new DBLogger("Execute Query " + strTraceRoot);
                                logger.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", (i + 1), WaitBetweenRetriesMs));
                            }
                            Thread.Sleep(WaitBetweenRetriesMs);
                            continue;
                        }
                        // Handle other SQL exceptions and log them
                        logger.TechyInfo = strSQL + " " + parameterText(parameters);
                        logger.LogErrorMessage(e);
                        throw;
                    }
                }

                return exeQuery;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (dtSQL != null)
                {
                    dtSQL.Dispose();
                }
                // Conn.Close runs after every call, on success or failure, including when the
                // shared connection and transaction were used.
                Conn.Close();
            }
        }
        /// <summary>
        /// Uses the same connection, retry and cleanup pattern as ExecuteQuery, but maps rows to
        /// ItemCount and keeps only the first row's NumRows; no rows or a NULL count leave the
        /// result at 0.
        /// </summary>
        protected long ExecuteCountQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            long l_count = 0;
            DataContext dtSQL = null;
            try
            {
                TraceSQL(strTraceRoot, strSQL, parameters);
                if (Conn.SqlConn == null)
                {
                    dtSQL = new DataContext(ConnectionString);
                }
                else
                {
                    dtSQL = new DataContext(Conn.SqlConn);
                    dtSQL.Transaction = Conn.SqlTrans;
                }
                dtSQL.CommandTimeout = QueryOptions.CommandTimeout;
                var logger = new DBLogger("Execute Query " + strTraceRoot);
                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {
                        Benchmark b = new Benchmark();
                        var qry = dtSQL.ExecuteQuery<ItemCount>(strSQL, parameters);
                        TraceSQLBenchmark(strTraceRoot, strSQL, b, parameters);
                        DbCommon.LogIfSlow(logger.Subject, b, dtSQL.CommandTimeout, strSQL + " " + parameterText(parameters));
                        // Copy the results from the query 'results' so they are saved 
                        // without relying on a connection to the database.
                        foreach (ItemCount ic in qry)
                        {
                            if (ic.NumRows.HasValue == false)
                            {
                                break;
                            }
                            l_count = ic.NumRows.Value;
                            break;
                        }
                        break;
                    }
                    catch (Exception e)
                    {
                        if (DBHelper.DatabaseIsBusy(e))
                        {
                            if (i >= NumberOfRetries - 1)
                            {
                                throw;
                            }
                            if (i > 0) // Do not log the first retry
                            {
                                logger.TechyInfo = string.Format("CommandTimeoutSecs:{0} Info:{1} Sql:{2} ", dtSQL.CommandTimeout, e.Message, strSQL);
                                logger.ForceTechyInfo = true;
                                logger = new DBLogger("Execute Count Query " + strTraceRoot);
                                logger.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", (i + 1), WaitBetweenRetriesMs));
                            }
                            Thread.Sleep(WaitBetweenRetriesMs);
                            continue;
                        }
                        // Handle other SQL exceptions and log them
                        logger.TechyInfo = strSQL + " " + parameterText(parameters);
                        logger.LogErrorMessage(e);
                        throw;
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                if (dtSQL != null)
                {
                    dtSQL.Dispose();
                }
                Conn.Close();
            }
            return l_count;
        }
        /// <summary>
        /// The parts are joined by newlines in SELECT, FROM, WHERE, ORDER BY order. GetWhereClause
        /// replaces sqlParameters with the list whose positions match the placeholders in the WHERE
        /// text, and that list is passed on as the parameter array.
        /// </summary>
        protected List<T> GetData(string strConnection,
                                    List<BaseCriteriaP<FieldTagT>> criteria,
                                    string strTraceRoot,
                                    object parms)
        {
            List<T> t_exeQuery;
            Validate(criteria);
            List<object> sqlParameters = new List<object>();
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(GetSelectClause(parms));
            strSQL.Append("\n");
            strSQL.Append(GetFromClause(criteria, parms));
            strSQL.Append("\n");
            strSQL.Append(GetWhereClause(criteria, out sqlParameters));
            strSQL.Append("\n");
            strSQL.Append(GetOrderByClause(criteria));

            t_exeQuery = ExecuteQuery(strSQL.ToString(), strTraceRoot, sqlParameters.ToArray());
            return t_exeQuery;
        }

        protected long GetCount(string strConnection,
                                    List<BaseCriteriaP<FieldTagT>> criteria,
                                    string strTraceRoot,
                                    string countField,
                                    object parms)
        {
            Validate(criteria);
            List<object> sqlParameters = new List<object>();
            StringBuilder strSQL = new StringBuilder();
            // With MaxCount set, the count runs over a TOP(MaxCount) subquery aliased TopL, so the
            // result is capped: MaxCount 1000 with 5000 matching rows returns 1000. Without it,
            // all matching rows are counted. The NumRows alias must match ItemCount.NumRows, which
            // LINQ to SQL maps by name.
            if (QueryOptions.MaxCount > 0)
            {
                strSQL.AppendFormat("select CAST(count({0}) as bigint) as NumRows", countField);
                strSQL.Append("\nFROM ( ");
                strSQL.AppendFormat("select TOP({0}) {1}", QueryOptions.MaxCount, countField);
                strSQL.Append("\n");
                strSQL.Append(GetFromClause(criteria, parms));
                strSQL.Append("\n");
                strSQL.Append(GetWhereClause(criteria, out sqlParameters));
                strSQL.Append(") AS TopL");
            }
            else
            {
                strSQL.AppendFormat("select CAST(count({0}) as bigint) as NumRows", countField);
                strSQL.Append("\n");
                strSQL.Append(GetFromClause(criteria, parms));
                strSQL.Append("\n");
                strSQL.Append(GetWhereClause(criteria, out sqlParameters));
            }
            return ExecuteCountQuery(strSQL.ToString(), strTraceRoot, sqlParameters.ToArray());
        }

        #endregion 

        #region Private Methods
        /// <summary>
        /// Criteria marked SortFieldOnly add nothing. The first rendered criterion opens with
        /// WHERE, and later ones are joined with AND on a new indented line. One list is passed by
        /// ref to each WhereExpression so the numbering continues: if the first criterion adds {0}
        /// and {1}, the second starts at {2}. With no filtering criteria the clause is empty.
        /// </summary>
        protected string GetWhereClause(List<BaseCriteriaP<FieldTagT>> criteria,
                                                out List<object> sqlParameters)
        {
            StringBuilder strWhere = new StringBuilder();
            sqlParameters = new List<object>();
            for (int i = 0; i < criteria.Count; i++)
            {
                BaseCriteriaP<FieldTagT> item = criteria[i];
                if (!item.SortFieldOnly)
                {
                    if (strWhere.Length == 0)
                    {
                        strWhere.Append("WHERE ");
                    }
                    else
                    {
                        strWhere.Append(" \n\tAND ");
                    }
                    strWhere.Append(item.WhereExpression(ref sqlParameters));
                }
            }
            return strWhere.ToString();
        }
        /// <summary>
        /// Keeps criteria that request an order and report OkToOrderBy, and drops any whose tag
        /// FieldTagIsEqual finds already listed, so the first occurrence decides the direction. For
        /// example, A ascending, B descending, then A descending give "ORDER BY A ASC" followed by
        /// a comma, newline, tab and "B DESC". Returns an empty string when no criterion qualifies.
        /// </summary>
        protected string GetOrderByClause(List<BaseCriteriaP<FieldTagT>> criteria)
        {
            StringBuilder strOrderBy = new StringBuilder("");
            // Only match a field once in the order expression.
            List<FieldTagT> lsOrderTags = new List<FieldTagT>();
            int count = 0;
            foreach (BaseCriteriaP<FieldTagT> item in criteria)
            {
                if (item.FieldOrder != EFieldOrder.NoOrder && item.OkToOrderBy)
                {
                    bool bExists = false;
                    foreach (FieldTagT tag in lsOrderTags)
                    {
                        if (item.FieldTagIsEqual(tag))
                        {
                            bExists = true;
                            break;
                        }
                    }
                    if (!bExists)
                    {
                        lsOrderTags.Add(item.FieldTag);
                        if (count == 0)
                        {
                            strOrderBy.Append(@"ORDER BY ");
                        }
                        else
                        {
                            strOrderBy.Append(", \n\t");
                        }
                        strOrderBy.Append(item.OrderByExpression);
                        count++;
                    }
                }
            }
            return strOrderBy.ToString();
        }

        /// <summary>
        /// Row shape for the count query; NumRows is nullable, so a NULL count shows up as HasValue
        /// false and leaves the result at 0.
        /// </summary>
        private class ItemCount
        {
            public long? NumRows { get; set; }
        }
        #endregion
    }
#pragma warning restore CS0693
}
