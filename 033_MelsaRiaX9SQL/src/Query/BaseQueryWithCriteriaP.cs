/*
 * Builds a SELECT or COUNT statement from a list of criteria objects and runs it through a LINQ to
 * SQL DataContext, retrying while the database reports it is busy. GetData and GetCount first call
 * the subclass's Validate. They then join, with newlines, the select or count text, the subclass's
 * FROM text, the WHERE text and, for data queries, the ORDER BY text. GetWhereClause passes one
 * parameter list through every criterion, so the {n} placeholders each criterion writes match the
 * array given to DataContext.ExecuteQuery. Both execute methods reuse Conn's connection and
 * transaction when it has one, otherwise the connection string, and call Conn.Close when they
 * finish.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Threading;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// Base class for queries.  It is meant to be
    /// as generic as possible.
    /// </summary>
    /// <typeparam name="T">The concrete Data object the query returns.</typeparam>
    /// <typeparam name="FieldTagT">The field tag enumeration used for various field functions.</typeparam>
    [Serializable]
    internal abstract class BaseQueryWithCriteriaP<T, FieldTagT> : BaseQuery<T, FieldTagT>
    {
        /// <summary>
        /// Gets or sets the number retries.
        /// Used when there is a deadlock.
        /// </summary>
        /// <value>
        /// The number of retries.
        /// </value>
        public int NumberOfRetries
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the wait time between retries ms.
        /// Used when there is a deadlock.
        /// </summary>
        /// <value>
        /// The wait time ms.
        /// </value>
        public int WaitBetweenRetriesMs
        {
            get;
            set;
        }

        /// <summary>
        /// Default Constructor.
        /// </summary>
        protected BaseQueryWithCriteriaP()
        {
            // NumberOfRetries is the total number of tries, not extra ones, so these defaults give
            // at most three executions one second apart. A value of 0 or less means the query loop
            // never runs, and the caller gets an empty list or 0.
            NumberOfRetries = 3;
            WaitBetweenRetriesMs = 1000;
        }

        /// <summary>
        /// Gets the SQL select clause.
        /// </summary>
        /// <returns>string</returns>
        protected string GetSelectClause(object parms)
        {
            var output = new StringBuilder();

            // TOP (ProcTop) caps every data query, and DISTINCT is added when IsDistinct is set.
            // For example, ProcTop 100 gives "SELECT DISTINCT TOP (100) " followed by the
            // subclass's field list.
            if (IsDistinct)
                output.AppendFormat("SELECT DISTINCT TOP ({0}) ", QueryOptions.ProcTop);
            else
                output.AppendFormat("SELECT TOP ({0}) ", QueryOptions.ProcTop);

            output.Append(GetSelectFields(parms));

            return output.ToString();
        }

        /// <summary>
        /// Gets the select fields.
        /// </summary>
        /// <returns>string</returns>
        protected abstract string GetSelectFields(object parms);

        /// <summary>
        /// Gets the table list used by this query.
        /// </summary>
        /// <returns>string</returns>
        protected abstract string GetFromClause(List<BaseCriteriaP<FieldTagT>> criteria, object parms);

        /// <summary>
        /// Validates the specified criteria parse to make sure
        /// that the query will run ok.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected abstract void Validate(List<BaseCriteriaP<FieldTagT>> criteria);

        /// <summary>
        /// Sets up the internal fields with what the user is allowed to sort by.
        /// </summary>
        /// <param name="criteria"></param>
        protected void SetupInternalFields(List<BaseCriteriaP<FieldTagT>> criteria)
        {
            // Adds each criterion's tag once and skips tags InternalFields already holds, so
            // duplicate criteria or repeated calls add no repeats.
            foreach (var c in criteria)
            {
                if (!InternalFields.Contains(c.FieldTag))
                    InternalFields.Add(c.FieldTag);
            }
        }

        /// <summary>
        /// Executes the query.
        /// </summary>
        /// <param name="strSQL">The SQL.</param>
        /// <param name="strTraceRoot">The trace root.</param>
        /// <param name="parameters">The parameters.</param>
        /// <returns></returns>
        protected virtual List<T> ExecuteQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            // Uses the class's CopyResults as the default way to turn the raw result sequence into
            // the returned list.
            return ExecuteQuery(strSQL, strTraceRoot, CopyResults, parameters);
        }

        /// <summary>
        /// Executes the query.
        /// </summary>
        /// <param name="strSQL">The SQL.</param>
        /// <param name="strTraceRoot">The trace root.</param>
        /// <param name="copyResultsCallback">Delegate for (resultset to return data) tranformation.</param>
        /// <param name="parameters">The parameters.</param>
        /// <returns></returns>
        protected List<T> ExecuteQuery(string strSQL, string strTraceRoot, CopyResultsDelegate copyResultsCallback, params object[] parameters)
        {
            // Declared outside the try so the finally block can dispose it even when building the
            // context or running the query throws.
            var db = (DataContext)null;
            try
            {
                TraceSQL(strTraceRoot, strSQL, parameters);
                var outValue = new List<T>();
                // With no connection on Conn, the DataContext opens its own from ConnectionString.
                // Otherwise it uses Conn's connection and is given Conn's transaction, so the
                // query runs inside the caller's transaction.
                if (Conn.SqlConn == null)
                    db = new DataContext(ConnectionString);
                else
                {
                    db = new DataContext(Conn.SqlConn);
                    db.Transaction = Conn.SqlTrans;
                }

                db.CommandTimeout = QueryOptions.CommandTimeout;
                var subject = string.Format("Execute Query {0}", strTraceRoot);
                var logger = new DBLogger(subject);

                logger.TechyInfo = strSQL;
                // With the default of 3 tries, a busy error on try 0 only sleeps, on try 1 logs
                // "Attempt 2 failed" and sleeps, and on try 2 is rethrown. Any other error is
                // logged with the SQL and parameter text and rethrown at once.
                for (int retryCount = 0; retryCount < NumberOfRetries; retryCount++)
                {
                    try
                    {
                        var benchMark = new Internal.Benchmark();
                        // The {0}, {1}... placeholders written by the criteria are filled from the
                        // matching entries of parameters, which are passed as command parameters
                        // rather than as text.
                        var results = db.ExecuteQuery<T>(strSQL, parameters);
                        TraceSQLBenchmark(strTraceRoot, strSQL, benchMark, parameters);
                        DbCommon.LogIfSlow(logger.Subject, benchMark, db.CommandTimeout, strSQL + " " + parameterText(parameters));
                        // The callback gets the result sequence while the DataContext is still
                        // open, before the finally block disposes it. The break ends the loop
                        // after the first try that succeeds.
                        outValue = copyResultsCallback(results);
                        break; // successfully completed query
                    }
                    catch (Exception ex)
                    {
                        if (DBHelper.DatabaseIsBusy(ex))
                        {
                            if (retryCount >= this.NumberOfRetries - 1)
                                throw;

                            if (retryCount > 0)
                            {
                                logger.TechyInfo = $"CommandTimeoutSecs:{db.CommandTimeout} Info:{ex.Message} Sql:{strSQL} ";
                                logger.ForceTechyInfo = true;

                                subject = $"Execute Query {strTraceRoot}";
                                logger = new DBLogger(subject);
                                logger.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", retryCount + 1, WaitBetweenRetriesMs));
                            }

                            Thread.Sleep(WaitBetweenRetriesMs);     // give the other execution time to complete
                        }
                        else
                        {
                            logger.TechyInfo = strSQL + " " + parameterText(parameters);
                            logger.LogErrorMessage(ex);
                            throw;
                        }
                    }
                }
                return outValue;
            }
            catch
            {
                throw;
            }
            finally
            {
                if (db != null)
                    db.Dispose();
                // Conn.Close runs after every call, whether it succeeds or throws.
                Conn.Close();
            }
        }

        /// <summary>
        /// Executes the count query.
        /// </summary>
        /// <param name="strSQL">The SQL.</param>
        /// <param name="strTraceRoot">The trace root.</param>
        /// <param name="parameters">The parameters.</param>
        /// <returns></returns>
        protected long ExecuteCountQuery(string strSQL, string strTraceRoot, params object[] parameters)
        {
            // Stays 0 when the query returns no rows or the first row's NumRows is null.
            var outValue = (long)0;
            var db = (DataContext)null;
            try
            {
                TraceSQL(strTraceRoot, strSQL, parameters);
                if (Conn.SqlConn == null)
                    db = new DataContext(ConnectionString);
                else
                {
                    db = new DataContext(Conn.SqlConn);
                    db.Transaction = Conn.SqlTrans;
                }

                db.CommandTimeout = QueryOptions.CommandTimeout;
                var subject = $"Execute Query {strTraceRoot}";
                var logger = new DBLogger(subject);
                for (int retryCount = 0; retryCount < NumberOfRetries; retryCount++)
                {
                    try
                    {
                        var benchMark = new Internal.Benchmark();
                        var items = db.ExecuteQuery<ItemCount>(strSQL, parameters);
                        TraceSQLBenchmark(strTraceRoot, strSQL, benchMark, parameters);
                        DbCommon.LogIfSlow(logger.Subject, benchMark, db.CommandTimeout, strSQL + " " + parameterText(parameters));
                        // Only the first row is read. Its NumRows becomes the result, and a null
                        // value leaves the result at 0.
                        foreach (var item in items)
                        {
                            if (!item.NumRows.HasValue)
                                break;

                            outValue = item.NumRows.Value;
                            break;
                        }
                        break; // successfully completed query
                    }
                    catch (Exception ex)
                    {
                        if (DBHelper.DatabaseIsBusy(ex))
                        {
                            if (retryCount >= this.NumberOfRetries - 1)
                                throw;

                            if (retryCount > 0)
                            {
                                logger.TechyInfo = $"CommandTimeoutSecs:{db.CommandTimeout} Info:{ex.Message} Sql:{strSQL} ";
                                logger.ForceTechyInfo = true;

                                subject = $"Execute Count Query {strTraceRoot}";
                                logger = new DBLogger(subject);
                                logger.LogTechyMessage(string.Format("Database is busy. Attempt {0} failed.  Trying again in {1}ms...", retryCount + 1, WaitBetweenRetriesMs));
                            }

                            Thread.Sleep(WaitBetweenRetriesMs);     // give the other execution time to complete
                        }
                        else
                        {
                            logger.TechyInfo = strSQL + " " + parameterText(parameters);
                            logger.LogErrorMessage(ex);
                            throw;
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                if (db != null)
                    db.Dispose();
                Conn.Close();
            }

            return outValue;
        }

        /// <summary>
        /// Validate runs before any SQL is built, so a subclass can reject the criteria by
        /// throwing. Example: one criterion on X with EqualValue "A", plus one on Y with
        /// SortFieldOnly, Ascending order and OkToOrderBy true. These give "WHERE X = {0} " and
        /// "ORDER BY Y ASC", executed with parameters ["A"].
        /// </summary>
        protected List<T> GetData(string strConnection, List<BaseCriteriaP<FieldTagT>> criteria, string strTraceRoot, object parms)
        {
            Validate(criteria);
            var sqlParameters = new List<object>();

            var strWhere = new StringBuilder();

            strWhere.Append(GetSelectClause(parms));
            strWhere.Append("\n");
            strWhere.Append(GetFromClause(criteria, parms));
            strWhere.Append("\n");
            strWhere.Append(GetWhereClause(criteria, out sqlParameters));
            strWhere.Append("\n");

            strWhere.Append(GetOrderByClause(criteria));
            return ExecuteQuery(strWhere.ToString(), strTraceRoot, sqlParameters.ToArray());
        }

        protected long GetCount(string strConnection, List<BaseCriteriaP<FieldTagT>> criteria, string strTraceRoot, string countField, object parms)
        {
            Validate(criteria);
            var sqlParameters = new List<object>();

            var strWhere = new StringBuilder();

            // A positive MaxCount wraps a TOP(MaxCount) select in a derived table, so the count
            // stops at that limit. For example, MaxCount 500 over 2,000 matching rows returns 500.
            // A MaxCount of 0 or less counts every match.
            if (QueryOptions.MaxCount > 0)
            {
                // Use only the first field to get the row count
                strWhere.AppendFormat("select CAST(count({0}) as bigint) as NumRows", countField);
                strWhere.Append("\nFROM ( ");
                strWhere.AppendFormat("select TOP({0}) {1}", QueryOptions.MaxCount, countField);
                strWhere.Append("\n");
                strWhere.Append(GetFromClause(criteria, parms));
                strWhere.Append("\n");
                strWhere.Append(GetWhereClause(criteria, out sqlParameters));
                // The derived table needs an alias, here TopL, because SQL Server requires one for
                // a subquery in FROM.
                strWhere.Append(") AS TopL");
            }
            else
            {
                // Use only the first field to get the row count
                strWhere.AppendFormat("select CAST(count({0}) as bigint) as NumRows", countField);
                strWhere.Append("\n");
                strWhere.Append(GetFromClause(criteria, parms));
                strWhere.Append("\n");
                strWhere.Append(GetWhereClause(criteria, out sqlParameters));
            }

            return ExecuteCountQuery(strWhere.ToString(), strTraceRoot, sqlParameters.ToArray());
        }

        /// <summary>
        /// Criteria with SortFieldOnly set are skipped. The first kept criterion opens with WHERE
        /// and later ones join with AND. An empty list, or one holding only sort fields, yields an
        /// empty string, so the statement has no WHERE.
        /// </summary>
        protected string GetWhereClause(List<BaseCriteriaP<FieldTagT>> criteria, out List<object> sqlParameters)
        {
            var outValue = new StringBuilder();
            sqlParameters = new List<object>();
            for (int count = 0; count < criteria.Count; count++)
            {
                var c = criteria[count];
                if (!c.SortFieldOnly)
                {
                    if (outValue.Length == 0)
                        outValue.Append("WHERE ");
                    else
                        outValue.Append(" \n\tAND ");

                    // The same list goes to every criterion, which numbers its placeholders from
                    // the list's current count. A first criterion with EqualValue "A" writes {0},
                    // and a second with low and high values then writes {1} and {2}, giving
                    // parameters ["A", low, high].
                    outValue.Append(c.WhereExpression(ref sqlParameters));
                }
            }

            return outValue.ToString();
        }

        protected string GetOrderByClause(List<BaseCriteriaP<FieldTagT>> criteria)
        {
            var outValue = new StringBuilder("");
            List<FieldTagT> usedTags = new List<FieldTagT>();

            var count = 0;
            foreach (var c in criteria)
            {
                // Only criteria with an order set and OkToOrderBy true are used. A tag already
                // used, tested with FieldTagIsEqual, is skipped, so each field is sorted once in
                // the direction of its first criterion. The first entry adds "ORDER BY " and later
                // ones add a comma.
                if (c.FieldOrder != EFieldOrder.NoOrder && c.OkToOrderBy)
                {
                    var foundTag = false;
                    foreach (var uT in usedTags)
                    {
                        if (c.FieldTagIsEqual(uT))
                        {
                            foundTag = true;
                            break;
                        }
                    }

                    if (!foundTag)
                    {
                        usedTags.Add(c.FieldTag);
                        if (count == 0)
                            outValue.Append("ORDER BY ");
                        else
                            outValue.Append(", \n\t");

                        outValue.Append(c.OrderByExpression);
                        count++;
                    }
                }
            }

            return outValue.ToString();
        }

        // holds the row count returned by a count query
        class ItemCount
        {
            /// <summary>
            /// Filled from the NumRows column that GetCount's SELECT names by alias.
            /// </summary>
            public Nullable<long> NumRows { get; set; }
        }
    }
}
