/*
 * Describes one filter-and-sort condition on a single database column and renders it as SQL text
 * for a query builder. Constructors fill in the equal value, the low and high values or the value
 * list, along with a compare method and a sort direction. Init runs first to reset every setting
 * to its default, and a Date compare method turns the inputs into a whole-day range.
 * WhereExpression turns the values into a boolean fragment in which each value becomes a
 * positional "{n}" placeholder and is appended to a shared parameter list, so each index in the
 * text matches a list position. OrderByExpression gives the column with ASC or DESC, and
 * subclasses supply the column name, its data type and the tag comparison.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Query
{
    [Serializable]
    public abstract class BaseCriteriaP<FieldTagT>
    {
        /// <summary>
        /// Single value tested for equality, or also matched by LIKE when CompareMethod is Like; an
        /// empty string means no equality test is emitted.
        /// </summary>
        public string EqualValue { get; set; }
        /// <summary>
        /// Lower and upper bounds are rendered with WhereLowFormatString and WhereHighFormatString
        /// (&gt;= and &lt;= by default); each is skipped when empty.
        /// </summary>
        public string LowValue { get; set; }
        public string HighValue { get; set; }
        public EFieldOrder FieldOrder { get; set; }
        /// <summary>
        /// Alternative values ORed together in one parenthesised group; Init makes this an empty
        /// list, and WhereExpression reads its Count without a null check.
        /// </summary>
        public List<string> EqualValues { get; set; }
        public FieldTagT FieldTag { get; set; }
        public EFieldCompareMethod CompareMethod { get; set; }
        /// <summary>
        /// When true, GetWhereClause in the query base skips this criterion, so it only takes part
        /// in ORDER BY.
        /// </summary>
        public bool SortFieldOnly { get; set; }

        /// <summary>
        /// Composite format strings that take {0} as the column expression and {1} as the parameter
        /// placeholder.
        /// </summary>
        internal String WhereEqualFormatString { get; set; }
        internal String WhereLowFormatString { get; set; }
        internal String WhereHighFormatString { get; set; }
        internal String WhereLikeFormatString { get; set; }
        internal string FieldTable { get; set; }
        /// <summary>
        /// Bare column name from the subclass; FullDBField prefixes it with FieldTable and a dot
        /// when a table is set, e.g. table T and field C give T.C.
        /// </summary>
        protected abstract string DBField { get; }
        internal abstract EFieldDataType FieldDataType { get; }
        internal abstract bool FieldTagIsEqual(FieldTagT tag);
        public abstract bool OkToOrderBy { get; }
        internal string FullDBField
        {
            get
            {
                if (!string.IsNullOrEmpty(FieldTable))
                {
                    return FieldTable + "." + DBField;
                }
                return DBField;
            }
        }

        internal SQLHelper m_SQL = new SQLHelper();

        #region Constructors

        /// <summary>
        /// Every constructor calls Init first, so any property it does not assign keeps the
        /// defaults: empty values, an empty list, NoOrder, Full compare and the standard format
        /// strings.
        /// </summary>
        protected BaseCriteriaP()
        {
            Init();
        }

        /// <summary>
        /// Passes strEqualValue as both ends to InitDates, so with the Date method a single day
        /// becomes a low/high range and the equality value is dropped; other methods keep a plain
        /// equality test.
        /// </summary>
        protected BaseCriteriaP(FieldTagT tag,
                                string strEqualValue,
                                EFieldCompareMethod compareMethod,
                                EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValue = strEqualValue;
            FieldOrder = order;
            CompareMethod = compareMethod;
            InitDates(strEqualValue, strEqualValue, compareMethod);
        }
        protected BaseCriteriaP(FieldTagT tag,
                                string strEqualValue,
                                EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValue = strEqualValue;
            FieldOrder = order;
        }
        protected BaseCriteriaP(FieldTagT tag,
                                List<string> EqualValueList,
                                EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValues = EqualValueList;
            FieldOrder = order;
        }
        protected BaseCriteriaP(FieldTagT tag,
                        string lowvalue,
                        string highvalue,
                        EFieldCompareMethod compareMethod,
                        EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            LowValue = lowvalue;
            HighValue = highvalue;
            FieldOrder = order;
            CompareMethod = compareMethod;
            InitDates(lowvalue, highvalue, compareMethod);
        }
        /// <summary>
        /// Acts only for the Date method. Both strings are parsed with Convert.ToDateTime; LowValue
        /// becomes the low date's AtMidnight value and HighValue the high date's AtEndOfDay value,
        /// both rendered with DateTime.ToString. EqualValue is cleared so WhereExpression emits
        /// only the &gt;= and &lt;= tests. A parse failure is rethrown wrapped, with both inputs in
        /// the message.
        /// </summary>
        protected void InitDates(string lowvalue, string highvalue, EFieldCompareMethod compareMethod)
        {
            if (compareMethod == EFieldCompareMethod.Date)
            {
                try
                {
                    DateTime d = Convert.ToDateTime(lowvalue);
                    DateTime d2 = Convert.ToDateTime(highvalue);
                    LowValue = d.AtMidnight().ToString();
                    HighValue = d2.AtEndOfDay().ToString();
                    EqualValue = "";
                }
                catch (Exception e)
                {
                    throw new Exception(string.Format("Unable to setup dates for {0} and {1}", lowvalue, highvalue), e);
                }
            }
        }
        protected BaseCriteriaP(FieldTagT tag,
                                string lowvalue,
                                string highvalue,
                                EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            LowValue = lowvalue;
            HighValue = highvalue;
            FieldOrder = order;
        }
        protected BaseCriteriaP(FieldTagT tag,
                                EFieldCompareMethod compareMethod,
                                EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            CompareMethod = compareMethod;
            FieldOrder = order;
        }
        /// <summary>
        /// Copies the values, order, compare method and the equal, low and high format strings;
        /// EqualValues receives the same list instance, so changes to one criterion's list show in
        /// the other. FieldTable, SortFieldOnly and the LIKE format keep their Init values.
        /// </summary>
        public BaseCriteriaP(BaseCriteriaP<FieldTagT> original)
        {
            Init();
            FieldTag = original.FieldTag;
            EqualValue = original.EqualValue;
            EqualValues = original.EqualValues;
            FieldOrder = original.FieldOrder;
            FieldTag = original.FieldTag;
            CompareMethod = original.CompareMethod;
            HighValue = original.HighValue;
            LowValue = original.LowValue;
            WhereEqualFormatString = original.WhereEqualFormatString;
            WhereLowFormatString = original.WhereLowFormatString;
            WhereHighFormatString = original.WhereHighFormatString;
        }
        /// <summary>
        /// Takes the tag, values, order, table and SortFieldOnly from a BaseCriteria of the same
        /// tag type; the format strings stay at their Init defaults and EqualValues shares the
        /// source's list.
        /// </summary>
        protected BaseCriteriaP(BaseCriteria<FieldTagT> c)
        {
            Init();
            FieldTag = c.FieldTag;
            CompareMethod = c.CompareMethod;
            FieldOrder = c.FieldOrder;
            FieldTable = c.FieldTable;
            FieldTag = c.FieldTag;
            HighValue = c.HighValue;
            LowValue = c.LowValue;
            EqualValue = c.EqualValue;
            EqualValues = c.EqualValues;
            SortFieldOnly = c.SortFieldOnly;
        }
        #endregion

        #region Public for Properties

        /// <summary>
        /// Yields "&lt;column&gt; ASC" or "&lt;column&gt; DESC"; NoOrder and any other value give
        /// an empty string, and GetOrderByClause skips NoOrder criteria before reading this.
        /// </summary>
        internal string OrderByExpression
        {
            get
            {
                string strOrderBy;
                switch (this.FieldOrder)
                {
                    case EFieldOrder.Ascending:
                        strOrderBy = string.Format("{0} ASC", this.FullDBField);
                        break;
                    case EFieldOrder.Descending:
                        strOrderBy = string.Format("{0} DESC", this.FullDBField);
                        break;
                    case EFieldOrder.NoOrder:
                    default:
                        strOrderBy = "";
                        break;
                }
                return strOrderBy;
            }
        }
        /// <summary>
        /// Creates the list when passed null. Placeholders are numbered from the list's current
        /// count, so criteria rendered one after another against one list continue the numbering.
        /// Example with an empty list, EqualValue "a", LowValue "5" and column T.C: the text is
        /// "T.C = {0} " followed by " AND T.C &gt;= {1} ", with "a" and "5" added at positions 0
        /// and 1.
        /// </summary>
        internal string WhereExpression(ref List<object> sqlParameters)
        {
            if (sqlParameters == null)
            {
                sqlParameters = new List<object>();
            }
            // All four null checks return at once, ignore every value and add no parameters.
            if (this.CompareMethod == EFieldCompareMethod.IsNullOrEmpty)
            {
                return string.Format("({0} IS NULL OR {0} = '') ", this.FullDBField);
            }
            if (this.CompareMethod == EFieldCompareMethod.IsNull)
            {
                return string.Format("{0} IS NULL ", this.FullDBField);
            }
            if (this.CompareMethod == EFieldCompareMethod.IsNotNullOrEmpty)
            {
                return string.Format("{0} IS NOT NULL AND {0} != '' ", this.FullDBField);
            }
            if (this.CompareMethod == EFieldCompareMethod.IsNotNull)
            {
                return string.Format("{0} IS NOT NULL ", this.FullDBField);
            }
            // If no value is set and the method is not a null check, the result is an empty
            // string.
            StringBuilder strValues = new StringBuilder();
            if (!string.IsNullOrEmpty(this.EqualValue))
            {
                // Like emits "(T.C = {n}  OR T.C LIKE '%' + {n}  + '%')"; both placeholders share
                // one index because the value is added to the list only once, after both have been
                // formatted.
                if (this.CompareMethod == EFieldCompareMethod.Like)
                {
                    string part1 = string.Format("({0}", WhereEqualFormatString);
                    strValues.AppendFormat(part1, FormatDBFieldForWhere(this.EqualValue, sqlParameters.Count), FormatValueForWhere(this.EqualValue, sqlParameters.Count));
                    strValues.Append(" OR ");
                    strValues.Append(string.Format(WhereLikeFormatString, this.FullDBField, FormatValueForWhere(this.EqualValue, sqlParameters.Count)));
                    strValues.Append(")");
                    sqlParameters.Add(this.EqualValue);
                }
                else
                {
                    strValues.AppendFormat(WhereEqualFormatString, FormatDBFieldForWhere(this.EqualValue, sqlParameters.Count), FormatValueForWhere(this.EqualValue, sqlParameters.Count));
                    sqlParameters.Add(this.EqualValue);
                }
            }
            // Low and high conditions are joined to any earlier condition with AND, which gives a
            // closed range when both are set.
            if (!string.IsNullOrEmpty(this.LowValue))
            {
                if (strValues.Length > 0)
                {
                    strValues.Append(" AND ");
                }
                strValues.AppendFormat(WhereLowFormatString, FormatDBFieldForWhere(this.LowValue, sqlParameters.Count()), FormatValueForWhere(this.LowValue, sqlParameters.Count()));
                sqlParameters.Add(this.LowValue);
            }
            if (!string.IsNullOrEmpty(this.HighValue))
            {
                if (strValues.Length > 0)
                {
                    strValues.Append(" AND ");
                }
                strValues.AppendFormat(WhereHighFormatString, FormatDBFieldForWhere(this.HighValue, sqlParameters.Count()), FormatValueForWhere(this.HighValue, sqlParameters.Count()));
                sqlParameters.Add(this.HighValue);
            }
            // List values form one group joined by OR. For example, values x and y added when the
            // list already holds two entries give " ( T.C = {2}  OR T.C = {3} )". The closing
            // parenthesis is written after the last item by comparing count with the list size.
            if (this.EqualValues.Count > 0)
            {
                if (strValues.Length > 0)
                {
                    strValues.Append(" AND ");
                }
                int count = 0;
                foreach (string strItem in this.EqualValues)
                {
                    if (count == 0)
                    {
                        strValues.Append(" (");
                    }
                    else
                    {
                        strValues.Append(" OR ");
                    }
                    strValues.AppendFormat(WhereEqualFormatString, FormatDBFieldForWhere(strItem, sqlParameters.Count()), FormatValueForWhere(strItem, sqlParameters.Count()));
                    sqlParameters.Add(strItem);
                    if (count == EqualValues.Count - 1)
                    {
                        strValues.Append(")");
                    }
                    count++;
                }
            }
            return strValues.ToString();
        }

        #endregion

        #region Internal Methods & SQL Formatter

        /// <summary>
        /// Only Number fields are rewritten; any other data type gets the plain column whatever the
        /// compare method. For Number, Left and Right compare only as many leading or trailing
        /// characters as the parameter is long, e.g. LEFT(T.C, LEN({n} )). Numeric casts the column
        /// to bigint and turns non-numeric rows into NULL, so those rows fail the comparison. Other
        /// methods use the column as is.
        /// </summary>
        private string FormatDBFieldForWhere(string strValue, int sqlParamNum)
        {
            if (this.FieldDataType != EFieldDataType.Number)
            {
                return this.FullDBField;
            }
            string dbFieldStr = null;
            switch (this.CompareMethod)
            {
                case EFieldCompareMethod.Left:
                    {
                        string stringLocation = FormatValueForWhere(strValue, sqlParamNum);
                        dbFieldStr = string.Format("LEFT({0}, LEN({1}))",
                                                    FullDBField,
                                                    stringLocation);
                        break;
                    }
                case EFieldCompareMethod.Right:
                    {
                        string stringLocation = FormatValueForWhere(strValue, sqlParamNum);
                        dbFieldStr = string.Format("RIGHT({0}, LEN({1}))",
                                                    FullDBField,
                                                    stringLocation);
                        break;
                    }
                case EFieldCompareMethod.Numeric:
                    dbFieldStr = string.Format("CAST(CASE ISNUMERIC({0}) WHEN 1 THEN {0} ELSE NULL END AS bigint)",
                                                FullDBField);
                    break;
            }
            if (dbFieldStr == null)
            {
                dbFieldStr = FullDBField;
            }
            return dbFieldStr;
        }
        /// <summary>
        /// Ignores the value and returns the positional placeholder with a trailing space, e.g. 3
        /// gives "{3} "; the value itself travels in the parameter list and never appears in the
        /// SQL text.
        /// </summary>
        private string FormatValueForWhere(string strValue, int paramNum)
        {
            return "{" + paramNum + "} ";
        }
        #endregion

        #region Priveta Methods

        /// <summary>
        /// Besides the defaults, this sets the four format strings that WhereExpression formats
        /// with; the copy constructors overwrite some of them afterwards.
        /// </summary>
        private void Init()
        {
            EqualValues = new List<string>();
            EqualValue = "";
            FieldOrder = EFieldOrder.NoOrder;
            CompareMethod = EFieldCompareMethod.Full;
            HighValue = "";
            LowValue = "";
            SortFieldOnly = false;
            WhereEqualFormatString = "{0} = {1}";
            WhereLowFormatString = "{0} >= {1}";
            WhereHighFormatString = "{0} <= {1}";
            WhereLikeFormatString = "{0} LIKE '%' + {1} + '%'";
        }

        #endregion
    }
}
