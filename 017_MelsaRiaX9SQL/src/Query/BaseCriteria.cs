/*
 * Describes one filter-and-sort term on a single column and renders it as WHERE and ORDER BY text.
 * Subclasses supply the column name, its data type, tag comparison and whether ordering is
 * allowed, and FullDBField prefixes the column with FieldTable when one is set. WhereExpression
 * either returns a fixed null or empty test, or joins the equal, low, high and equal-list values
 * with AND. Each value passes through FormatDBFieldForWhere, which may wrap the column in LEFT,
 * RIGHT or a numeric cast, and FormatValueForWhere, which quotes, escapes or maps the value to 1
 * or 0 by data type. All constructors call Init first, so the format strings and defaults exist
 * before caller arguments overwrite them.
 */
using MelsaRia.Internal;
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Globalization;
using System.Linq;
using System.Text;

namespace MelsaRia.X9SQL.Query
{  
    #region base criteria
    [Serializable()]
    public abstract class BaseCriteria<FieldTagT>
    {
        internal SQLHelper m_SQL = new SQLHelper();

        /// <summary>
        /// Null or empty means no equality test is added to WhereExpression.
        /// </summary>
        public string EqualValue { get; set; }
        /// <summary>
        /// LowValue and HighValue are inclusive bounds rendered with &gt;= and &lt;=. Either may be
        /// empty to leave that side of the range open.
        /// </summary>
        public string LowValue { get; set; }
        public string HighValue { get; set; }
        public EFieldOrder FieldOrder { get; set; }
        /// <summary>
        /// Each entry becomes one equality test, and the tests are OR-ed inside parentheses.
        /// WhereExpression reads Count, so the list must not be null; Init supplies an empty one.
        /// </summary>
        public List<string> EqualValues { get; set; }
        public FieldTagT FieldTag { get; set; }
        protected abstract string DBField { get; }
        internal abstract EFieldDataType FieldDataType { get; }
        public EFieldCompareMethod CompareMethod { get; set; }
        /// <summary>
        /// When true, GetWhereClause skips this criterion, so it only contributes to ORDER BY.
        /// </summary>
        public bool SortFieldOnly { get; set; }
        /// <summary>
        /// These are composite format strings: {0} receives the column expression and {1} the
        /// formatted value.
        /// </summary>
        internal string WhereEqualFormatString { get; set; }        
        internal string WhereLowFormatString { get; set; }
        internal string WhereHighFormatString { get; set; }
        internal string WhereLikeFormatString { get; set; }
        internal string FieldTable { get; set; }
        /// <summary>
        /// Example: FieldTable "T" and DBField "CtrlNo" give "T.CtrlNo". With no table the result
        /// is just "CtrlNo".
        /// </summary>
        internal string FullDBField
        {
            get
            {
                if (!String.IsNullOrEmpty(this.FieldTable))
                    return string.Format("{0}.{1}", this.FieldTable, this.DBField);
                else
                    return this.DBField;
            }
        }
        /// <summary>
        /// Returns empty for NoOrder or any unrecognised value. GetOrderByClause skips NoOrder
        /// items before it reads this.
        /// </summary>
        internal string OrderByExpression
        {
            get
            {
                String strAns;

                switch (this.FieldOrder)
                {
                    case EFieldOrder.Ascending:
                        strAns = String.Format("{0} ASC", this.FullDBField);
                        break;
                    case EFieldOrder.Descending:
                        strAns = String.Format("{0} DESC", this.FullDBField);
                        break;
                    case EFieldOrder.NoOrder:
                    default:
                        strAns = "";
                        break;
                }
                return strAns;
            }
        }
        internal string WhereExpression
        {
            get
            {
                // The four null tests return at once and ignore EqualValue, both bounds and
                // EqualValues.
                if (this.CompareMethod == EFieldCompareMethod.IsNullOrEmpty)
                {
                    // Format something like this
                    // NULL_EMPTY:	(CtrlNo IS NULL OR CtrlNo = '') 
                    return String.Format("({0} IS NULL OR {0} = '') ", this.FullDBField);
                }
                else if (this.CompareMethod == EFieldCompareMethod.IsNull)
                {
                    // Format something like this
                    // NULL:	CtrlNo IS NULL                    
                    return String.Format("{0} IS NULL ", this.FullDBField);
                }
                else if (this.CompareMethod == EFieldCompareMethod.IsNotNullOrEmpty)
                {
                    // Format something like this
                    // NULL_EMPTY:	CtrlNo IS NOT NULL AND CtrlNo != '' 
                    return String.Format("{0} IS NOT NULL AND {0} != '' ", this.FullDBField);
                }
                else if (this.CompareMethod == EFieldCompareMethod.IsNotNull)
                {
                    // Format something like this
                    // NULL:	CtrlNo IS NOT NULL                    
                    return String.Format("{0} IS NOT NULL ", this.FullDBField);
                }

                // Up to four parts are joined with AND in a fixed order: equal, low, high, then
                // the OR-list. Example: a Number field T.Qty with LowValue "5" and HighValue "9"
                // gives "T.Qty >= 5 AND T.Qty <= 9". If every value is empty the result is an
                // empty string.
                StringBuilder sw = new StringBuilder();

                if (!String.IsNullOrEmpty(this.EqualValue))
                    sw.AppendFormat(this.WhereEqualFormatString, this.FormatDBFieldForWhere(this.EqualValue), this.FormatValueForWhere(this.EqualValue));

                if (!String.IsNullOrEmpty(this.LowValue))
                {
                    // AND is written only when an earlier part already exists.
                    if (sw.Length > 0)
                        sw.Append(" AND ");

                    sw.AppendFormat(this.WhereLowFormatString, this.FormatDBFieldForWhere(this.LowValue), this.FormatValueForWhere(this.LowValue));
                }

                if (!String.IsNullOrEmpty(this.HighValue))
                {
                    if (sw.Length > 0)
                        sw.Append(" AND ");

                    sw.AppendFormat(this.WhereHighFormatString, this.FormatDBFieldForWhere(this.HighValue), this.FormatValueForWhere(this.HighValue));
                }

                if (this.EqualValues.Count > 0)
                {
                    if (sw.Length > 0)
                        sw.Append(" AND ");

                    // cnt tracks position, so the first entry opens the bracket and the last
                    // closes it. For example, ["1","2"] on a Number field T.Qty gives " (T.Qty = 1
                    // OR T.Qty = 2)", with a leading space.
                    int cnt = 0;
                    foreach (string strEqualValue in this.EqualValues)
                    {
                        if (cnt == 0)
                            sw.Append(" (");
                        else
                            sw.Append(" OR ");

                        sw.AppendFormat(this.WhereEqualFormatString, this.FormatDBFieldForWhere(strEqualValue), this.FormatValueForWhere(strEqualValue));
                        if (cnt == (this.EqualValues.Count - 1))
                            sw.Append(")");
                        cnt++;
                    }
                }
                return sw.ToString();
            }
        }
        /// <summary>
        /// Only String fields get column wrapping; other types return the plain column. For Left
        /// and Right the column is cut to the length of the quoted value. EqualValue "AB" gives
        /// "LEFT(T.CtrlNo, LEN('AB')) = 'AB'", which matches values starting with AB.
        /// </summary>
        private string FormatDBFieldForWhere(string strValue)
        {
            String strAns;
            if (this.FieldDataType != EFieldDataType.String)
                return this.FullDBField;

            switch (this.CompareMethod)
            {
                case EFieldCompareMethod.Left:
                    strAns = String.Format("LEFT({0}, LEN({1}))", this.FullDBField, this.FormatValueForWhere(strValue));
                    break;
                case EFieldCompareMethod.Right:
                    strAns = String.Format("RIGHT({0}, LEN({1}))", this.FullDBField, this.FormatValueForWhere(strValue));
                    break;
                // Rows that ISNUMERIC rejects become NULL before the bigint cast, so they match no
                // comparison.
                case EFieldCompareMethod.Numeric:
                    strAns = String.Format("CAST(CASE ISNUMERIC({0}) WHEN 1 THEN {0} ELSE NULL END AS bigint)", this.FullDBField);
                    break;
                case EFieldCompareMethod.Full:
                case EFieldCompareMethod.IsNotNull:
                case EFieldCompareMethod.IsNotNullOrEmpty:
                case EFieldCompareMethod.IsNullOrEmpty:
                case EFieldCompareMethod.Date:
                case EFieldCompareMethod.Like:
                default:
                    strAns = this.FullDBField;
                    break;
            }
            return strAns;
        }
        private string FormatValueForWhere(string strValue)
        {
            // The sole purpose of this function is to put single quotes around strings
            // and convert boolean values to 1 and 0 depending on the data type.
            
            // Don't quote numeric values when doing a numeric comparison but in any other
            // case of String compare we need to quote the string
            if ((this.FieldDataType == EFieldDataType.String) && (this.CompareMethod == EFieldCompareMethod.Numeric))
                return FormatNumberForWhere(strValue);

            string strAns = "";
            switch (this.FieldDataType)
            {
                case EFieldDataType.Bool:
                    // The check ignores case. "Yes", "ON", "1" and "true" map to 1; any other
                    // text, including "no" or "2", maps to 0.
                    if ((strValue.ToLower() == "true") ||
                        (strValue.ToLower() == "on") ||
                        (strValue.ToLower() == "yes") ||
                        (strValue.ToLower() == "1"))
                        strAns = "1";
                    else
                        strAns = "0";
                    break;
                case EFieldDataType.Number:
                    strAns = FormatNumberForWhere(strValue);
                    break;
                case EFieldDataType.String:
                default:
                    // Single quotes are doubled, so it's becomes 'it''s'.
                    strAns = string.Format("'{0}'", EscapeSqlString(strValue));
                    break;
            }
            return strAns;
        }
        /// <summary>
        /// A null value becomes an empty string, so the result is '' after quoting.
        /// </summary>
        private static string EscapeSqlString(string strValue)
        {
            return (strValue ?? "").Replace("'", "''");
        }
        /// <summary>
        /// Text that parses as an invariant-culture decimal is emitted exactly as given and
        /// unquoted, so "1.5e3" stays 1.5e3. Anything else is escaped and quoted. For example,
        /// "1,000" becomes '1,000', because NumberStyles.Float does not allow thousands separators.
        /// </summary>
        private static string FormatNumberForWhere(string strValue)
        {
            decimal dValue;
            if (decimal.TryParse(strValue, NumberStyles.Float, CultureInfo.InvariantCulture, out dValue))
                return strValue;

            return string.Format("'{0}'", EscapeSqlString(strValue));
        }
        /// <summary>
        /// Sets the defaults the constructors rely on: empty values, no order, Full comparison, an
        /// empty EqualValues list and the four operator format strings.
        /// </summary>
        private void Init()
        {
            this.EqualValues = new List<string>();
            this.EqualValue = "";
            this.FieldOrder = EFieldOrder.NoOrder;
            this.CompareMethod = EFieldCompareMethod.Full;
            this.HighValue = "";
            this.LowValue = "";
            this.SortFieldOnly = false;

            /* Don't forget to also update Constructor(BaseCriteria<FieldTagT> original) which copies with these constructors */
            this.WhereEqualFormatString = "{0} = {1}";
            this.WhereLowFormatString = "{0} >= {1}";
            this.WhereHighFormatString = "{0} <= {1}";
            this.WhereLikeFormatString = "{0} LIKE '%{1}%'";

        }
        protected BaseCriteria()
        {
            this.Init();
        }
        protected BaseCriteria(FieldTagT tag, String strEqualValue, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.EqualValue = strEqualValue;
            this.FieldOrder = order;
            this.CompareMethod = compareMethod;
        }
        protected BaseCriteria(FieldTagT tag, String strEqualValue, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.EqualValue = strEqualValue;
            this.FieldOrder = order;
        }
        /// <summary>
        /// The caller's list is stored by reference, so later changes to it alter this criterion's
        /// WHERE text.
        /// </summary>
        protected BaseCriteria(FieldTagT tag, List<string> EqualValueList, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.EqualValues = EqualValueList;
            this.FieldOrder = order;
        }
        /// <summary>
        /// This is the range form; pass an empty string for either bound to leave that side open.
        /// </summary>
        protected BaseCriteria(FieldTagT tag, String lowvalue, String highvalue, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.LowValue = lowvalue;
            this.HighValue = highvalue;
            this.FieldOrder = order;
            this.CompareMethod = compareMethod;
        }
        protected BaseCriteria(FieldTagT tag, String lowvalue, String highvalue, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.LowValue = lowvalue;
            this.HighValue = highvalue;
            this.FieldOrder = order;
        }
        /// <summary>
        /// No values are set here. Only the four null tests produce WHERE text; with Full or the
        /// other methods the expression is empty.
        /// </summary>
        protected BaseCriteria(FieldTagT tag, EFieldCompareMethod compareMethod, EFieldOrder order)
        {
            this.Init();
            this.FieldTag = tag;
            this.CompareMethod = compareMethod;
            this.FieldOrder = order;
        }
        /// <summary>
        /// Copies the values and format strings. EqualValues is assigned by reference, so the copy
        /// and the original share one list.
        /// </summary>
        protected BaseCriteria(BaseCriteria<FieldTagT> original)
        {
            this.Init();
            FieldTag = original.FieldTag;
            EqualValue = original.EqualValue;
            EqualValues = original.EqualValues;
            FieldOrder = original.FieldOrder;
            FieldTag = original.FieldTag;
            CompareMethod = original.CompareMethod;
            HighValue = original.HighValue;
            LowValue = original.LowValue;
            /* Don't forget to also update Init() which is used with other constructors */
            WhereEqualFormatString = original.WhereEqualFormatString;
            WhereLowFormatString = original.WhereLowFormatString;
            WhereHighFormatString = original.WhereHighFormatString;
            WhereLikeFormatString = original.WhereLikeFormatString;
        }
        /// <summary>
        /// GetOrderByClause uses this to drop a second ORDER BY entry for the same field.
        /// </summary>
        internal abstract bool FieldTagIsEqual(FieldTagT tag);
        /// <summary>
        /// When false, GetOrderByClause ignores FieldOrder for this criterion.
        /// </summary>
        public abstract bool OkToOrderBy { get; }
    }

    #endregion
}
