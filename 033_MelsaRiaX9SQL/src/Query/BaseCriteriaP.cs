using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// Base class that outlines user input into criteria objects that are used to build
    /// up SQL queries.
    /// </summary>
    /// <typeparam name="FieldTagT"></typeparam>
    [Serializable]
    public abstract class BaseCriteriaP<FieldTagT>
    {
        /// <summary>
        /// Gets the database field.
        /// </summary>
        /// <value>
        /// The database field.
        /// </value>
        protected abstract string DBField
        {
            get;
        }

        /// <summary>
        /// Gets or sets the equal value that
        /// the query will search for.
        /// </summary>
        /// <value>
        /// The equal value.
        /// </value>
        public string EqualValue
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the low value that the
        /// query will search for.
        /// </summary>
        /// <value>
        /// The low value.
        /// </value>
        public string LowValue
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the high value that the
        /// query will search for.
        /// </summary>
        /// <value>
        /// The high value.
        /// </value>
        public string HighValue
        {
            get; set;
        }

        /// <summary>
        /// Gets or sets the field order.
        /// </summary>
        /// <value>
        /// The field order.
        /// </value>
        public EFieldOrder FieldOrder
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the equal values.
        /// </summary>
        /// <value>
        /// The equal values.
        /// </value>
        public List<string> EqualValues
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the field tag.
        /// </summary>
        /// <value>
        /// The field tag.
        /// </value>
        public FieldTagT FieldTag
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the compare method.
        /// </summary>
        /// <value>
        /// The compare method.
        /// </value>
        public EFieldCompareMethod CompareMethod
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a value indicating whether [sort field only].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [sort field only]; otherwise, <c>false</c>.
        /// </value>
        public bool SortFieldOnly
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the where equal format string.
        /// </summary>
        /// <value>
        /// The where equal format string.
        /// </value>
        internal string WhereEqualFormatString
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the where low format string.
        /// </summary>
        /// <value>
        /// The where low format string.
        /// </value>
        internal string WhereLowFormatString
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the where high format string.
        /// </summary>
        /// <value>
        /// The where high format string.
        /// </value>
        internal string WhereHighFormatString
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the where like format string.
        /// </summary>
        /// <value>
        /// The where like format string.
        /// </value>
        internal string WhereLikeFormatString
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the field table.
        /// </summary>
        /// <value>
        /// The field table.
        /// </value>
        internal string FieldTable
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the full database field.
        /// </summary>
        /// <value>
        /// The full database field.
        /// </value>
        internal string FullDBField
        {
            get
            {
                // Without a table the bare column name is used. For example, FieldTable "cd" and
                // DBField "BankRT" give "cd.BankRT".
                return !string.IsNullOrEmpty(FieldTable) ? FieldTable + "." + DBField : DBField;
            }
        }

        /// <summary>
        /// Gets the data type of the field.
        /// </summary>
        /// <value>
        /// The type of the field data.
        /// </value>
        internal abstract EFieldDataType FieldDataType { get; }

        /// <summary>
        /// Gets the order by expression for this field.
        /// </summary>
        /// <value>
        /// The order by expression.
        /// </value>
        internal string OrderByExpression
        {
            get
            {
                string outValue;
                // NoOrder, and any value not listed, yields an empty string, so callers must skip
                // it when joining ORDER BY terms.
                switch (FieldOrder)
                {
                    case EFieldOrder.Ascending:
                        outValue = $"{FullDBField} ASC";
                        break;

                    case EFieldOrder.Descending:
                        outValue = $"{FullDBField} DESC";
                        break;

                    default:
                        outValue = "";
                        break;
                }

                return outValue;
            }
        }

        /// <summary>
        /// Wheres the where expression text and the sql params that go with it
        /// </summary>
        /// <returns>string as where expression.</returns>
        internal string WhereExpression(ref List<object> sqlParameters)
        {
            // The parameter list is shared across all criteria of one query. Each placeholder
            // index is taken from its current Count, so values must be added in the same order as
            // their placeholders.
            if (sqlParameters == null)
                sqlParameters = new List<object>();

            // The null and empty tests return at once and add no parameters, so any Equal, Low,
            // High or list values are ignored for these methods.
            if (CompareMethod == EFieldCompareMethod.IsNullOrEmpty)
            {
                return $"({FullDBField} IS NULL OR {FullDBField} = '') ";
            }
            else if (CompareMethod == EFieldCompareMethod.IsNull)
            {
                return $"{FullDBField} IS NULL ";
            }
            else if (CompareMethod == EFieldCompareMethod.IsNotNullOrEmpty)
            {
                return $"{FullDBField} IS NOT NULL AND {FullDBField} != '' ";
            }
            else if (CompareMethod == EFieldCompareMethod.IsNotNull)
            {
                return $"{FullDBField} IS NOT NULL ";
            }

            var outValue = new StringBuilder();

            // An empty EqualValue means no equality test. Null and "" are treated the same.
            if (!string.IsNullOrEmpty(EqualValue))
            {
                if (CompareMethod == EFieldCompareMethod.Like)
                {
                    // Like wraps an exact match OR a contains match in one group. Both use the
                    // same placeholder index, so only one parameter is added. For example, with no
                    // earlier parameters this gives "(col = {0}  OR col LIKE '%' + {0}  + '%')".
                    var strFormat = $@"({WhereEqualFormatString}";
                    outValue.AppendFormat(strFormat, FormatDBFieldForWhere(EqualValue, sqlParameters.Count), FormatValueForWhere(EqualValue, sqlParameters.Count));
                    outValue.Append(" OR ");
                    outValue.Append(string.Format(WhereLikeFormatString, FullDBField, FormatValueForWhere(EqualValue, sqlParameters.Count)));
                    outValue.Append(")");
                    sqlParameters.Add(EqualValue);
                }
                else
                {
                    outValue.AppendFormat(WhereEqualFormatString, FormatDBFieldForWhere(EqualValue, sqlParameters.Count), FormatValueForWhere(EqualValue, sqlParameters.Count));
                    sqlParameters.Add(EqualValue);
                }
            }

            // Low and High are independent, so a range can be open at either end. Each bound adds
            // its own parameter.
            if (!string.IsNullOrEmpty(LowValue))
            {
                // add the and if needed
                if (outValue.Length > 0)
                    outValue.Append(" AND ");

                outValue.AppendFormat(WhereLowFormatString, FormatDBFieldForWhere(LowValue, sqlParameters.Count()), FormatValueForWhere(LowValue, sqlParameters.Count()));
                sqlParameters.Add(LowValue);
            }

            if (!string.IsNullOrEmpty(HighValue))
            {
                // add the and if needed
                if (outValue.Length > 0)
                    outValue.Append(" AND ");

                outValue.AppendFormat(WhereHighFormatString, FormatDBFieldForWhere(HighValue, sqlParameters.Count()), FormatValueForWhere(HighValue, sqlParameters.Count()));
                sqlParameters.Add(HighValue);
            }

            // EqualValues must not be null here, because Count is read directly. The constructors
            // that take a list store it as given.
            if (EqualValues.Count > 0)
            {
                if (outValue.Length > 0)
                    outValue.Append(" AND ");

                var count = 0;
                foreach (var value in EqualValues)
                {
                    // The whole list goes inside one bracket so the ORs do not break the AND joins
                    // to the other criteria. For example, three values starting at index 2 give "
                    // (col = {2}  OR col = {3}  OR col = {4} )".
                    if (count == 0)
                        outValue.Append(" (");
                    else
                        outValue.Append(" OR ");

                    outValue.AppendFormat(WhereEqualFormatString, FormatDBFieldForWhere(value, sqlParameters.Count()), FormatValueForWhere(value, sqlParameters.Count()));
                    sqlParameters.Add(value);

                    if (count == EqualValues.Count - 1)
                        outValue.Append(")");

                    count++;
                }
            }

            // The result can be empty when no values are set. GetWhereClause still adds "WHERE "
            // or " AND " in front of it.
            return outValue.ToString();
        }

        /// <summary>
        /// Wheres the DB field format.
        /// </summary>
        /// <param name="strValue">The value.</param>
        /// <param name="sqlParamNum">The sql parameter num.</param>
        /// <returns></returns>
        private string FormatDBFieldForWhere(string strValue, int sqlParamNum)
        {
            // Only string fields get the Left, Right or Numeric wrapping. Other data types always
            // compare the bare column.
            if (FieldDataType != EFieldDataType.String)
                return FullDBField;

            string outValue = null;
            switch (CompareMethod)
            {
                case EFieldCompareMethod.Left:
                    // The column is cut to the length of the search value, so this does a prefix
                    // match. For example, "12" against "12345678" compares LEFT(col, 2).
                    outValue = $"LEFT({FullDBField}, LEN({FormatValueForWhere(strValue, sqlParamNum)}))";
                    break;

                case EFieldCompareMethod.Right:
                    outValue = $"RIGHT({FullDBField}, LEN({FormatValueForWhere(strValue, sqlParamNum)}))";
                    break;

                case EFieldCompareMethod.Numeric:
                    // Values that are not numeric become NULL before the cast, so they match no
                    // comparison instead of failing the cast.
                    outValue = $"CAST(CASE ISNUMERIC({FullDBField}) WHEN 1 THEN {FullDBField} ELSE NULL END AS bigint)";
                    break;

                case EFieldCompareMethod.Full:
                case EFieldCompareMethod.IsNotNull:
                case EFieldCompareMethod.IsNotNullOrEmpty:
                case EFieldCompareMethod.IsNullOrEmpty:
                case EFieldCompareMethod.Date:
                case EFieldCompareMethod.Like:
                default:
                    outValue = FullDBField;
                    break;
            }
            return outValue;
        }

        /// <summary>
        /// Wheres the value format above.
        /// </summary>
        /// <param name="strValue">The value.</param>
        /// <param name="paramNum"></param>
        /// <returns></returns>
        private string FormatValueForWhere(string strValue, int paramNum)
        {
            // Gives a "{n}" placeholder, which the query execution binds to the nth parameter. The
            // value itself never goes into the SQL text.
            return "{" + paramNum.ToString() + "} ";
        }

        /// <summary>
        /// Resets the internal variables to uninitialized state.
        /// </summary>
        private void Init()
        {
            // EqualValues is set to an empty list here, not null, so WhereExpression can read
            // Count when no list is given.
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
            // The value is joined into the pattern on the database side, so the LIKE wildcards
            // stay outside the parameter.
            WhereLikeFormatString = "{0} LIKE '%' + {1} + '%'";
        }

        /// <summary>
        /// The m SQL
        /// </summary>
        internal SQLHelper m_SQL = new SQLHelper();

        /// <summary>
        /// Default constructor.
        /// </summary>
        protected BaseCriteriaP()
        {
            Init();
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="strEqualValue"></param>
        /// <param name="compareMethod"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, string strEqualValue, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValue = strEqualValue;
            FieldOrder = order;
            CompareMethod = compareMethod;

            // initialize the date fields
            InitDates(strEqualValue, strEqualValue, compareMethod);
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="strEqualValue"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, string strEqualValue, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValue = strEqualValue;
            FieldOrder = order;
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="EqualValueList"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, List<string> EqualValueList, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            EqualValues = EqualValueList;
            FieldOrder = order;
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="lowvalue"></param>
        /// <param name="highvalue"></param>
        /// <param name="compareMethod"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, string lowvalue, string highvalue, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            LowValue = lowvalue;
            HighValue = highvalue;
            FieldOrder = order;
            CompareMethod = compareMethod;

            // Initialize the date fields
            InitDates(lowvalue, highvalue, compareMethod);
        }

        /// <summary>
        /// Initializes dates.
        /// </summary>
        /// <param name="lowvalue">value for low field</param>
        /// <param name="highvalue">value for high field</param>
        protected void InitDates(string lowvalue, string highvalue, EFieldCompareMethod compareMethod)
        {
            if (compareMethod == EFieldCompareMethod.Date)
            {
                try
                {
                    // Date mode needs both bounds to parse. The single-value constructor passes
                    // the same value twice, which turns one day into a whole-day range.
                    var lowDate = Convert.ToDateTime(lowvalue);
                    var highDate = Convert.ToDateTime(highvalue);

                    // The range covers the whole day. Low goes to midnight and High to the end of
                    // the day, and EqualValue is cleared so no exact-time equality is also
                    // applied.
                    LowValue = lowDate.AtMidnight().ToString();
                    HighValue = highDate.AtEndOfDay().ToString();
                    EqualValue = "";
                }
                catch (Exception ex)
                {
                    // A parse failure is rethrown with both input values in the message.
                    throw new Exception($"Unable to setup dates for {lowvalue} and {highvalue}", ex);
                }
            }
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="lowvalue"></param>
        /// <param name="highvalue"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, string lowvalue, string highvalue, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            LowValue = lowvalue;
            HighValue = highvalue;
            FieldOrder = order;
        }

        /// <summary>
        /// Constructor that initializes this object from the passed in parameters.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="compareMethod"></param>
        /// <param name="order"></param>
        protected BaseCriteriaP(FieldTagT tag, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            Init();
            FieldTag = tag;
            CompareMethod = compareMethod;
            FieldOrder = order;
        }

        /// <summary>
        /// Copy constructor.
        /// </summary>
        /// <param name="original"></param>
        public BaseCriteriaP(BaseCriteriaP<FieldTagT> original)
        {
            Init();
            FieldTag = original.FieldTag;
            EqualValue = original.EqualValue;
            // This shares the same list instance with the original, so later changes to either
            // list show up in both.
            EqualValues = original.EqualValues;
            FieldOrder = original.FieldOrder;
            FieldTag = original.FieldTag;
            CompareMethod = original.CompareMethod;
            HighValue = original.HighValue;
            LowValue = original.LowValue;
            // The Like format string and FieldTable are not copied here and keep their defaults
            // from Init.
            WhereEqualFormatString = original.WhereEqualFormatString;
            WhereLowFormatString = original.WhereLowFormatString;
            WhereHighFormatString = original.WhereHighFormatString;
        }

        /// <summary>
        /// Constructor that makes a copy of the non generic criteria.
        /// </summary>
        /// <param name="c"></param>
        protected BaseCriteriaP(BaseCriteria<FieldTagT> c)
        {
            Init();
            FieldTag = c.FieldTag;
            CompareMethod = c.CompareMethod;
            FieldOrder = c.FieldOrder;
            // This copy keeps FieldTable and SortFieldOnly, but the format strings keep their
            // defaults from Init.
            FieldTable = c.FieldTable;
            FieldTag = c.FieldTag;
            HighValue = c.HighValue;
            LowValue = c.LowValue;
            EqualValue = c.EqualValue;
            EqualValues = c.EqualValues;
            SortFieldOnly = c.SortFieldOnly;
        }

        /// <summary>
        /// Gets whether or not this criteria object has a value for the field Tag.
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        internal abstract bool FieldTagIsEqual(FieldTagT tag);

        /// <summary>
        /// Gets whether or not this criteria is ok to be "order bied by".
        /// </summary>
        /// <value>
        ///   <c>true</c> if [ok to order by]; otherwise, <c>false</c>.
        /// </value>
        public abstract bool OkToOrderBy
        {
            get;
        }
    }
}
