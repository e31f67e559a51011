/*
 * Maps each log-entry field tag to the SQL expression and data type that the base criteria class
 * uses for filtering and ordering. Two tags map to expressions over the join aliases Payor, FL and
 * F, which LogEntryQuery's FROM clause defines. All other tags use the enum name as the column
 * name.
 */
using System;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// The LogEntry criteria for queries
    /// </summary>
    [Serializable]
    public class LogEntryCriteria : BaseCriteriaP<ELogEntryField>
    {
        protected override string DBField
        {
            get
            {
                // PayorSequenceNum needs the Payor join, which exists only when
                // X9Returns_InForwards_OutReturns is set. IsIncoming repeats the select expression
                // and prefers the file found by the log's FileRef.
                switch (this.FieldTag)
                {
                    case ELogEntryField.PayorSequenceNum:
                        return "Payor.EndorsingSeqNum";
                    case ELogEntryField.IsIncoming:
                        return "CAST(CASE WHEN FL.IsIncoming IS NULL THEN F.IsIncoming ELSE FL.IsIncoming END AS bit)";
                }
                // For example, LogDateTime becomes the column "LogDateTime", so these enum names
                // must match column names.
                return this.FieldTag.ToString();
            }
        }

        internal override EFieldDataType FieldDataType
        {
            get
            {
                // Any tag not listed is treated as a string, so a new numeric or date field must
                // be added here.
                switch (this.FieldTag)
                {
                    case ELogEntryField.IsIncoming:
                        return EFieldDataType.Bool;
                    case ELogEntryField.LogDateTime:
                        return EFieldDataType.Date;
                    case ELogEntryField.LogType:
                    case ELogEntryField.AuditType:
                    case ELogEntryField.ReturnRef:
                    case ELogEntryField.LogID:
                        return EFieldDataType.Number;
                }
                return EFieldDataType.String;
            }
        }

        public LogEntryCriteria() : base() { }

        /// <summary>
        /// The constructors forward to the base class for a single equal value, a value list, a
        /// low-to-high range, or a value with a compare method.
        /// </summary>
        public LogEntryCriteria(ELogEntryField tag, string strEqualValue, EFieldOrder order)
            : base(tag, strEqualValue, order) { }

        public LogEntryCriteria(ELogEntryField tag, System.Collections.Generic.List<string> EqualValueList, EFieldOrder order)
            : base(tag, EqualValueList, order) { }

        public LogEntryCriteria(ELogEntryField tag, string lowvalue, string highvalue, EFieldOrder order)
            : base(tag, lowvalue, highvalue, order) { }

        public LogEntryCriteria(ELogEntryField tag, string strEqualValue, EFieldCompareMethod compareMethod, EFieldOrder order)
            : base(tag, strEqualValue, compareMethod, order) { }

        /// <summary>
        /// Is it ok to order by this field?
        /// </summary>
        public override bool OkToOrderBy { get { return true; } }

        /// <summary>
        /// Is the specified field tag equal to this field's tag?
        /// </summary>
        internal override bool FieldTagIsEqual(ELogEntryField tag)
        {
            return this.FieldTag == tag;
        }
    }
}
