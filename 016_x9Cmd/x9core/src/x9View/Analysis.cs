/*
 * Checks an X9 file that has been read and parsed, and raises each finding as an AnalyzeLogItem
 * through EventCreated. Analyze first looks for a leading 01 and a trailing 99 record. It then
 * passes every record to AnalyzeRecord, which checks the length, the standard level, blank
 * mandatory fields, characters by field type and listed valid values. Last, it compares each
 * control record with the totals from ComputeTotals. Log places a finding in the file tree by
 * walking up from its object, and under an FRB standard it swaps in an frbCode and a weight.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using x9View.Fields;

namespace x9View
{
    /// <summary>
    /// A message of the analysis; Message is a format whose arguments come with the log item.
    /// </summary>
    public class LogMessage
    {
        /// <summary>
        /// The placeholders are filled from the args that Log stores in AnalyzeLogItem.Arguments,
        /// in the order Log receives them.
        /// </summary>
        public string Message { get; private set; }

        public LogMessage(string message)
        {
            Message = message;
        }

        /// <summary>
        /// These are shared instances, and Log finds a check by reference in its own list of all
        /// eight. Each one's place in that list sets the last two digits of the FRB code, from
        /// Mandatory as 1 to BadLevel as 8.
        /// </summary>
        internal static readonly LogMessage Mandatory = new LogMessage("{0} is mandatory but blank.");
        internal static readonly LogMessage BadCharacters = new LogMessage("{0} has invalid characters: \"{1}\".");
        internal static readonly LogMessage BadValue = new LogMessage("{0} has an invalid value: \"{1}\".");
        /// <summary>
        /// The arguments are the record's raw length, then the length in the layout.
        /// </summary>
        internal static readonly LogMessage BadLength = new LogMessage("Record length is {0}, the standard length is {1}.");
        internal static readonly LogMessage UnknownRecord = new LogMessage("Record type {0} is not defined by the standard.");
        /// <summary>
        /// The arguments are the field description, the value found in the control record, then the
        /// computed value.
        /// </summary>
        internal static readonly LogMessage BadTotal = new LogMessage("{0} is {1}, calculated {2}.");
        internal static readonly LogMessage MissingRecord = new LogMessage("The file has no {0} record.");
        internal static readonly LogMessage BadLevel = new LogMessage("Standard level {0} is not the level {1} of {2}.");
    }

    /// <summary>
    /// A message of the FRB analysis, with its numeric error code: the record type, the field
    /// number and the check, as RRFFCC.
    /// </summary>
    public class frbCode : LogMessage
    {
        /// <summary>
        /// Log builds this as record type × 10000 + (field index + 1) × 100 + check number. For
        /// example, a blank mandatory field 3 of a 25 record gives 25×10000 + 4×100 + 1 = 250401.
        /// </summary>
        public int ErrorCode { get; private set; }

        /// <summary>
        /// Only the format text is copied, so an frbCode prints exactly like the message it wraps.
        /// </summary>
        public frbCode(LogMessage message, int errorCode) : base(message.Message)
        {
            ErrorCode = errorCode;
        }
    }

    /// <summary>
    /// One finding of the analysis with the place it refers to.
    /// </summary>
    public class AnalyzeLogItem
    {
        public LogMessage Code { get; internal set; }
        public object[] Arguments { get; internal set; }
        public bool IsWarning { get; internal set; }
        public bool Ignore { get; set; }
        /// <summary>
        /// Log sets this only when the standard is FRB; otherwise it stays at the enum's default.
        /// </summary>
        public FRB_Weight Weight { get; internal set; }
        public bool IsCanadian { get; internal set; }
        /// <summary>The amount of the item, bundle, cash letter or file the finding is in.</summary>
        public x9Amount Amount { get; internal set; }
        /// <summary>
        /// These indices stay 0 when the finding has no cash letter, bundle or item above it.
        /// </summary>
        public int CashLetterIndex { get; internal set; }
        public int BundleIndex { get; internal set; }
        /// <summary>
        /// This is the item's number through the whole file or within its bundle, following
        /// UseAbsoluteIndices.
        /// </summary>
        public int ItemIndex { get; internal set; }
        /// <summary>The item's place as cash letter.bundle.item.</summary>
        public string CBI { get; internal set; }
        /// <summary>
        /// This is the record's 1-based position in the file, as set by BuildTree.
        /// </summary>
        public int RecordIndex { get; internal set; }
        /// <summary>1-based number of the record within its item, bundle, cash letter or file.</summary>
        public int RecordNumber { get; internal set; }
        /// <summary>0-based field index; field 0 is the record type.</summary>
        public int FieldIndex { get; internal set; }
        public FieldData Field { get; internal set; }
        /// <summary>
        /// It stays empty unless the finding lies inside an item.
        /// </summary>
        public string ECE { get; internal set; }
        /// <summary>
        /// Log uses Root here when it is given no object.
        /// </summary>
        public x9Obj Object { get; internal set; }
        public BaseRecord Record { get; internal set; }
    }

    /// <summary>
    /// A column of the analysis log, as the settings keep it.
    /// </summary>
    public class LogColumn
    {
        public const int MAX_SORT = 3;

        /// <summary>
        /// Fixed identifiers saved with each column by ApplicationSettings, so a stored column
        /// keeps its identity apart from its Title.
        /// </summary>
        public const string TheErrorNumberID = "ddf1b7a6-867f-48ae-993d-458b1bcd38c2";
        public const string TheItemID = "9a55c2e3-8364-4c76-bfde-4cbd38744cd4";
        public const string TheCashLetterID = "e820e5ce-d476-442d-b67a-d0a7064a3364";
        public const string TheBundleID = "307ce1fb-7c88-4451-8056-7b2fbb1c5fdf";
        public const string TheRecordID = "16cb08fa-592f-482d-8e39-3d918fd1132a";
        public const string TheCrecordID = "d7915ece-6157-4f1a-b81c-f47053e0bd0b";
        public const string TheFieldID = "17dccdc0-b46e-4e88-94f1-9cb4a9766645";
        public const string TheFieldValueID = "bb481392-9943-46e4-9fb5-079c654af40f";
        public const string TheLogMessageID = "f73a58c9-d8a1-4889-b139-5436e2a6cd00";
        public const string TheAmountID = "c632a534-00c3-481f-bdf0-f798d2504f03";
        public const string TheECEID = "e06e6fba-0c37-44ba-ae96-4c967379bc64";
        public const string TheLogCodeID = "cc3ce0fc-3964-4a3d-be82-d02f8ea9291c";
        public const string TheFileOffsetID = "6e33e267-718d-4092-aa82-03500a248057";

        public string Guid { get; set; }
        public string Title { get; set; }
        public int DisplayIndex { get; set; }
        public bool Visible { get; set; }
        public int Width { get; set; }
        public int SortIndex { get; set; }
        public string SortOrder { get; set; }

        /// <summary>
        /// Builds the thirteen columns in table order. DisplayIndex is the row's position, every
        /// column is visible and unsorted (SortIndex -1, SortOrder "None"), and each is 80 wide
        /// except Message at 300.
        /// </summary>
        internal static LogColumn[] Defaults()
        {
            string[][] d =
            {
                new[] { TheErrorNumberID, "Type" }, new[] { TheItemID, "Item" }, new[] { TheCashLetterID, "Cash Letter" },
                new[] { TheBundleID, "Bundle" }, new[] { TheRecordID, "Record" }, new[] { TheCrecordID, "Record In Group" },
                new[] { TheFieldID, "Field" }, new[] { TheFieldValueID, "Field Value" }, new[] { TheLogMessageID, "Message" },
                new[] { TheAmountID, "Amount" }, new[] { TheECEID, "ECE Sequence Number" }, new[] { TheLogCodeID, "Error Code" },
                new[] { TheFileOffsetID, "Weight" },
            };
            return d.Select((c, i) => new LogColumn { Guid = c[0], Title = c[1], DisplayIndex = i, Visible = true, Width = c[1] == "Message" ? 300 : 80, SortIndex = -1, SortOrder = "None" }).ToArray();
        }
    }

    public partial class ImageFile
    {
        /// <summary>
        /// Checks every record against the standard's layouts (length, mandatory fields, field
        /// types, valid values) and every control record against the totals of what it controls.
        /// Each finding is raised through EventCreated.
        /// </summary>
        public void Analyze(ProgressCallback progress, UserContext context)
        {
            // An empty file reports only the missing header. The 99 check needs at least one
            // record, so an empty file is not also reported for a missing 99.
            if (m_records.Count == 0 || m_records[0].Type != "01") Log(LogMessage.MissingRecord, null, null, 0, false, "01 File Header");
            if (m_records.Count > 0 && m_records[m_records.Count - 1].Type != "99") Log(LogMessage.MissingRecord, null, null, 0, false, "99 File Control");
            // When context.Report returns true the analysis returns at once, and the totals are
            // not compared.
            for (int i = 0; i < m_records.Count; i++)
            {
                BaseRecord rec = m_records[i];
                AnalyzeRecord(rec);
                if (context.Report(progress, i + 1, m_records.Count)) return;
            }
            // ComputeTotals yields each bundle, cash letter and file control record (70, 90, 99)
            // with its field indices and computed values. Money values are in cents.
            foreach (Totals t in ComputeTotals())
            {
                for (int i = 0; i < t.Fields.Length; i++)
                {
                    FieldData f = t.Control[t.Fields[i]];
                    decimal have;
                    // A blank or non-numeric field leaves have at 0. NumberStyles.None also
                    // refuses signs and inner spaces, so such a field differs from any non-zero
                    // total.
                    decimal.TryParse(f.Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out have);
                    if (have == t.Values[i]) continue;
                    // Fields whose name contains "Amount" are logged in currency units: 12345 in
                    // the record against 12000 computed shows as 123.45 and 120.00. Count fields
                    // are logged as whole numbers.
                    bool isAmount = f.Description.Contains("Amount");
                    object a = isAmount ? (object)new x9Amount(have / 100) : (object)(long)have;
                    object b = isAmount ? (object)new x9Amount(t.Values[i] / 100) : (object)(long)t.Values[i];
                    // The finding is placed on the control record and its owner, and it carries
                    // the field index, so the FRB code names the field.
                    Log(LogMessage.BadTotal, t.Control, t.Control.Owner, t.Fields[i], false, f.Description, a, b);
                }
            }
        }

        /// <summary>
        /// An unknown type gets a warning only and no field checks, because there is no layout to
        /// check against.
        /// </summary>
        private void AnalyzeRecord(BaseRecord rec)
        {
            if (!Standard.IsKnownRecord(rec.Type))
            {
                Log(LogMessage.UnknownRecord, rec, rec.Owner, 0, true, rec.Type);
                return;
            }
            // A layout length of 0 or less is not checked. CSV records are skipped here because
            // their RawLength is the sum of cell lengths.
            int length = rec.Def.Length;
            if (length > 0 && rec.RawLength != length && StreamType != File_Types.x9StreamType.Csv)
                Log(LogMessage.BadLength, rec, rec.Owner, 0, false, rec.RawLength, length);
            // Only record 01 is checked for the level, in field 1, and a mismatch is only a
            // warning.
            if (rec.Type == "01" && rec[1].Text != Standard.Level)
                Log(LogMessage.BadLevel, rec, rec.Owner, 1, true, rec[1].Text, Standard.Level, Standard.Description);
            // The loop starts at 1 because field 0 is the record type, which IsKnownRecord has
            // already checked.
            for (int i = 1; i < rec.FieldCount; i++)
            {
                FieldData f = rec[i];
                // Binary fields such as image data are not text and are not checked.
                if (f.Bytes != null) continue;
                string text = f.Text.Trim();
                // A field counts as blank when it is empty after trimming. A blank optional field
                // passes and skips the type and value checks.
                if (text.Length == 0)
                {
                    if (Standard.IsMandatory(f.Def)) Log(LogMessage.Mandatory, rec, rec.Owner, i, false, f.Description);
                    continue;
                }
                // The type check uses the untrimmed text, so padding spaces fail N ("12 ") but
                // pass NB. The valid-value list is checked against the trimmed text, and only when
                // the characters pass.
                if (!IsValidType(f.Def.Type, f.Text)) Log(LogMessage.BadCharacters, rec, rec.Owner, i, false, f.Description, f.Text);
                else if (f.Def.ValidValues != null && !f.Def.ValidValues.Contains(text)) Log(LogMessage.BadValue, rec, rec.Owner, i, false, f.Description, f.Text);
            }
        }

        /// <summary>
        /// Any type not listed, ANS among them, accepts printable ASCII. AN allows only letters and
        /// digits below 128, so accented letters fail. D and T must parse exactly as yyyyMMdd or
        /// HHmm, so a day past month end or an hour of 24 fails.
        /// </summary>
        private static bool IsValidType(string type, string text)
        {
            DateTime dt;
            switch (type)
            {
                case "N": return text.All(c => c >= '0' && c <= '9');
                case "NB": return text.All(c => (c >= '0' && c <= '9') || c == ' ');
                case "A": return text.All(c => (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || c == ' ');
                case "AN": return text.All(c => char.IsLetterOrDigit(c) && c < 128 || c == ' ');
                case "NBSM": return text.All(c => (c >= '0' && c <= '9') || c == ' ' || c == '*' || c == '-' || c == '/');
                case "D": return DateTime.TryParseExact(text, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt);
                case "T": return DateTime.TryParseExact(text, "HHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt);
                default: return text.All(c => c >= ' ' && c < 127);
            }
        }

        /// <summary>
        /// Raises one finding. Under the FRB standard the message carries its error code, and a
        /// finding in a header or control record rejects the file while one in an item counts
        /// toward the threshold.
        /// </summary>
        private void Log(LogMessage message, BaseRecord rec, x9Obj obj, int field, bool warning, params object[] args)
        {
            // With no object the finding is placed on Root. ECE starts empty and is filled only if
            // an item is met on the way up.
            var item = new AnalyzeLogItem { Code = message, Arguments = args, IsWarning = warning, IsCanadian = IsCanadian, Record = rec, Object = obj ?? Root, ECE = "" };
            x9Obj o = item.Object;
            // The amount is that of the object the finding sits in: the item, bundle, cash letter
            // or file.
            item.Amount = o != null ? o.Amount : new x9Amount(0m);
            // The walk goes from the object up to the root and sets each index from the nearest
            // ancestor of that kind. A level that is not present stays 0.
            for (x9Obj p = o; p != null; p = p.Parent)
            {
                if (p is x9Item) { item.ItemIndex = UseAbsoluteIndices ? p.Index : ((x9Item)p).BundleItemIndex; item.ECE = ((x9Item)p).ECE; }
                else if (p is x9Bundle) item.BundleIndex = p.Index;
                else if (p is x9CashLetter) item.CashLetterIndex = p.Index;
            }
            var it = o as x9Item;
            // CBI always uses the item number within its bundle, e.g. "1.2.5" for the fifth item
            // of bundle 2 in cash letter 1.
            item.CBI = it == null ? "" : item.CashLetterIndex + "." + item.BundleIndex + "." + it.BundleItemIndex;
            // Without a record the finding is file level and gets an empty placeholder field, so
            // Field is never null.
            if (rec != null)
            {
                item.RecordIndex = rec.Index;
                // The record number is found by searching a fresh list of the owner's records. It
                // is 0 when the record has no owner.
                item.RecordNumber = rec.Owner == null ? 0 : rec.Owner.Records.ToList().IndexOf(rec) + 1;
                item.FieldIndex = field;
                item.Field = rec[field];
            }
            else item.Field = new FieldData(new FieldDef { Name = "", Type = "ANS" }, "", null);
            if (Standard.IsFRB)
            {
                // checkNo runs from 1 to 8 by the message's place in this list. A message not in
                // the list gives 0.
                int checkNo = Array.IndexOf(new[] { LogMessage.Mandatory, LogMessage.BadCharacters, LogMessage.BadValue, LogMessage.BadLength, LogMessage.UnknownRecord, LogMessage.BadTotal, LogMessage.MissingRecord, LogMessage.BadLevel }, message) + 1;
                int recType;
                // A non-numeric record type, or no record at all, counts as type 0. So a missing
                // 99 gives 0×10000 + 1×100 + 7 = 107.
                int.TryParse(rec != null ? rec.Type : "0", out recType);
                item.Code = new frbCode(message, recType * 10000 + (field + 1) * 100 + checkNo);
                // Warnings carry no weight. Errors whose object is an item count toward the
                // threshold, and all others reject.
                item.Weight = warning ? FRB_Weight.None : (o is x9Item ? FRB_Weight.THRESHOLD : FRB_Weight.REJECT);
            }
            // With no subscriber the finding is dropped.
            if (EventCreated != null) EventCreated(this, new LogEvent(item));
        }
    }
}
