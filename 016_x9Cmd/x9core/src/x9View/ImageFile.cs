/*
 * Holds one X9 file in memory through its stages. Open reads the bytes into raw records, or for
 * CSV straight into decoded records and the tree. Parse decodes raw records by the standard's
 * layouts and builds the tree of file, cash letters, bundles and items. Save writes the records
 * back, after refreshing addendum counts and control totals where enabled. Convert fills m_raw
 * from another file and clears the decoded records, so Parse must follow it. ComputeTotals walks
 * the tree and serves both Save and the analysis.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace x9View
{
    /// <summary>
    /// An X9 file: Open reads its records (length-prefixed image stream, records back to back, or
    /// CSV), Parse builds the field values and the file tree, Analyze checks it against its standard,
    /// Save writes the records that are not deleted in a stream type, byte order and code page.
    /// </summary>
    public partial class ImageFile
    {
        /// <summary>
        /// Record bytes with any length word removed, filled by ReadRecords or Convert and read by
        /// Parse.
        /// </summary>
        private List<byte[]> m_raw = new List<byte[]>();
        /// <summary>
        /// Decoded records in file order; BuildTree sets their Index.
        /// </summary>
        private List<BaseRecord> m_records = new List<BaseRecord>();
        /// <summary>
        /// Items in file order; each item's Index is its position here plus one.
        /// </summary>
        private List<x9Item> m_items = new List<x9Item>();
        private bool m_readOnly;

        public event LogEventHandler EventCreated;

        public string FileName { get; private set; }
        public Standard Standard { get; private set; }
        public ByteOrder ByteOrder { get; private set; }
        public CodePage CodePage { get; private set; }
        public File_Types.x9StreamType StreamType { get; private set; }
        /// <summary>When set, Save recomputes the addendum counts of the items.</summary>
        public bool UpdateFields { get; set; }
        public x9Obj Root { get; private set; }

        /// <summary>
        /// Before Parse only raw records exist, so the count falls back to them.
        /// </summary>
        public int RecordCount { get { return m_records.Count > 0 ? m_records.Count : m_raw.Count; } }
        public int ItemCount { get { return m_items.Count; } }
        public bool IsCanadian { get { return Standard != null && Standard.IsCanadian; } }
        /// <summary>The standard level written in record 01 of the file.</summary>
        public string StandardLevel { get { var h = m_records.FirstOrDefault(r => r.Type == "01"); return h == null ? "" : h[1].Text; } }

        public x9Item GetItem(int index)
        {
            return m_items[index];
        }

        public BaseRecord GetRecord(int index)
        {
            return m_records[index];
        }

        public List<string> AvailableRecordTypes
        {
            // Record names (type plus name), each listed once and sorted, after "Any".
            get { return new[] { "Any" }.Concat(m_records.Select(r => r.Name).Distinct().OrderBy(n => n)).ToList(); }
        }

        /// <summary>The names of a record type's fields after the record type field.</summary>
        public List<string> GetRecordFieldNames(string recordType)
        {
            // The layout comes from the first record of that name in the file, so a type absent
            // from the file gives an empty list.
            BaseRecord rec = m_records.FirstOrDefault(r => r.Name == recordType);
            return rec == null ? new List<string>() : rec.Fields.Skip(1).Select(f => f.Description).ToList();
        }

        /// <summary>
        /// Reads the records of a file. With no standard given, the standard follows the standard
        /// level and country code of record 01.
        /// </summary>
        public bool Open(string fileName, Standard standard, ProgressCallback progress, UserContext context, bool readOnly)
        {
            // The whole file is read into memory. A file whose first byte is a double quote is
            // treated as CSV.
            byte[] data = File.ReadAllBytes(fileName);
            FileName = fileName;
            m_readOnly = readOnly;
            m_raw.Clear();
            m_records.Clear();
            m_items.Clear();
            // A CSV file needs no Parse: each line becomes a record here, and the tree uses
            // absolute indices.
            if (data.Length > 0 && data[0] == (byte)'"')
            {
                StreamType = File_Types.x9StreamType.Csv;
                CodePage = CodePage.ASCII;
                string[][] lines = File.ReadAllLines(fileName, BaseRecord.GetEncoding(CodePage.ASCII)).Where(l => l.Length > 0).Select(SplitCsv).ToArray();
                string[] header = lines.FirstOrDefault(l => l[0] == "01");
                // Fields 1 and 11 of the 01 line give the level and country for ForLevel. A
                // missing or short header passes empty strings.
                Standard = standard ?? Standard.ForLevel(header != null && header.Length > 1 ? header[1] : "", header != null && header.Length > 11 ? header[11] : "");
                RecordParser parser = Standard.GetParser(this);
                for (int i = 0; i < lines.Length; i++)
                {
                    m_records.Add(parser(lines[i]));
                    // On cancel the records read so far are kept and the tree is built from them,
                    // but Open returns false.
                    if (context.Report(progress, i + 1, lines.Length)) break;
                }
                BuildTree(true);
                return !context.Cancelled;
            }
            // The binary path only reads raw records; Parse must run before records or items can
            // be used.
            ReadRecords(data, progress, context);
            byte[] first = m_raw.FirstOrDefault();
            string level = "", country = "";
            // The level is read from bytes 2–3 and the country from bytes 73–74 of the first
            // record. A first record shorter than 75 bytes gives empty strings.
            if (first != null && first.Length >= 75)
            {
                Encoding enc = BaseRecord.GetEncoding(CodePage);
                level = enc.GetString(first, 2, 2);
                country = enc.GetString(first, 73, 2);
            }
            Standard = standard ?? Standard.ForLevel(level, country);
            return !context.Cancelled;
        }

        /// <summary>
        /// Finds how the records are framed: a 4-byte big or little endian length, or none; and
        /// whether the text is EBCDIC (record type "01" as F0 F1) or ASCII.
        /// </summary>
        private void ReadRecords(byte[] data, ProgressCallback progress, UserContext context)
        {
            int pos = 0;
            // Six bytes is the least needed to test for a record type both at 0 and after a 4-byte
            // prefix.
            if (data.Length < 6) throw new InvalidDataException("Not an X9 file: " + FileName);
            // Records are framed when bytes 0–1 are not a record type but bytes 4–5 are. For
            // example, 00 00 00 50 F0 F1 is a length word followed by EBCDIC "01".
            bool prefixed = !IsRecordType(data[0], data[1]) && IsRecordType(data[4], data[5]);
            StreamType = prefixed ? File_Types.x9StreamType.Image : File_Types.x9StreamType.FRB;
            byte t = prefixed ? data[4] : data[0];
            // EBCDIC digits are F0–F9 and ASCII digits 30–39, so a type byte of F0 or above means
            // EBCDIC.
            CodePage = t >= 0xF0 ? CodePage.EBCDIC : CodePage.ASCII;
            if (prefixed)
            {
                int be = (data[0] << 24) | (data[1] << 16) | (data[2] << 8) | data[3];
                // The first length word is read big endian. If that gives 0 or more than the rest
                // of the data, the words are taken as little endian: 50 00 00 00 is 1342177280 big
                // endian, so unless that many bytes follow, 80 little endian is used.
                ByteOrder = be > 0 && be <= data.Length - 4 ? ByteOrder.BigEndian : ByteOrder.LittleEndian;
            }
            else ByteOrder = ByteOrder.BigEndian;
            Encoding enc = BaseRecord.GetEncoding(CodePage);
            while (pos < data.Length)
            {
                int len;
                if (prefixed)
                {
                    if (pos + 4 > data.Length) break;
                    len = ByteOrder == ByteOrder.BigEndian
                        ? (data[pos] << 24) | (data[pos + 1] << 16) | (data[pos + 2] << 8) | data[pos + 3]
                        : (data[pos + 3] << 24) | (data[pos + 2] << 16) | (data[pos + 1] << 8) | data[pos];
                    pos += 4;
                }
                else len = UnframedLength(data, pos, enc);
                // A length running past the end is cut to what remains, and a negative one becomes
                // 0.
                len = Math.Max(0, Math.Min(len, data.Length - pos));
                byte[] rec = new byte[len];
                Array.Copy(data, pos, rec, 0, len);
                m_raw.Add(rec);
                pos += len;
                // A zero length ends the reading, since the position would not move; any data
                // after it is ignored.
                if (len == 0 || context.Report(progress, pos, data.Length)) break;
            }
        }

        private static bool IsRecordType(byte a, byte b)
        {
            // Both bytes must be digits of the same code page: 30–39 in ASCII or F0–F9 in EBCDIC.
            return (a == 0x30 && b >= 0x30 && b <= 0x39) || (a == 0xF0 && b >= 0xF0 && b <= 0xF9) || (a >= 0x31 && a <= 0x39 && b >= 0x30 && b <= 0x39) || (a >= 0xF1 && a <= 0xF9 && b >= 0xF0 && b <= 0xF9);
        }

        // Records without a length word are 80 bytes, except an image view data record, whose
        // size follows from its three length fields.
        private int UnframedLength(byte[] data, int pos, Encoding enc)
        {
            // Too few bytes for a type, or any type other than 52, gives 80.
            if (pos + 2 > data.Length || enc.GetString(data, pos, 2) != "52") return 80;
            // From offset 101 come three lengths of 4, 5 and 7 digits, each followed by that many
            // data bytes. Lengths 0000, 00010 and 0000020 give 101+4+0+5+10+7+20 = 147 bytes, and
            // a non-numeric length counts as 0.
            int len = 101, n;
            foreach (int digits in new[] { 4, 5, 7 })
            {
                // If a length field would run past the end of the data, the record takes the rest
                // of it.
                if (pos + len + digits > data.Length) return data.Length - pos;
                int.TryParse(enc.GetString(data, pos + len, digits), out n);
                len += digits + n;
            }
            return len;
        }

        private static string[] SplitCsv(string line)
        {
            var cells = new List<string>();
            var cell = new StringBuilder();
            bool quoted = false;
            foreach (char c in line)
            {
                // A quote toggles quoting and is dropped, so commas inside quotes stay in the
                // cell. A doubled quote toggles twice and leaves nothing.
                if (c == '"') quoted = !quoted;
                else if (c == ',' && !quoted) { cells.Add(cell.ToString()); cell.Clear(); }
                else cell.Append(c);
            }
            // The last cell is added after the loop, so every line yields at least one cell.
            cells.Add(cell.ToString());
            return cells.ToArray();
        }

        /// <summary>
        /// Splits the records into fields by the standard's layouts and builds the tree. With
        /// absolute indices, items are numbered through the file, otherwise within their bundle.
        /// </summary>
        public void Parse(ProgressCallback progress, UserContext context, bool useAbsoluteIndices)
        {
            // Each Parse starts again from m_raw, so changes made to decoded fields since the last
            // Parse are dropped.
            m_records.Clear();
            for (int i = 0; i < m_raw.Count; i++)
            {
                m_records.Add(BaseRecord.Decode(Standard, m_raw[i], CodePage));
                if (context.Report(progress, i + 1, m_raw.Count)) break;
            }
            BuildTree(useAbsoluteIndices);
        }

        public bool UseAbsoluteIndices { get; private set; }

        /// <summary>
        /// Walks the records once, keeping the open cash letter, bundle and item. Records 10, 20,
        /// 25, 31 and 61 open a new node, 70 and 90 close their bundle or cash letter, and any
        /// other record joins the innermost open node. A record out of place attaches to the
        /// nearest open level, falling back to the file.
        /// </summary>
        private void BuildTree(bool useAbsoluteIndices)
        {
            UseAbsoluteIndices = useAbsoluteIndices;
            var file = new x9File { Name = Path.GetFileName(FileName), IsCanadian = IsCanadian, Index = 1 };
            m_items.Clear();
            x9Obj cashLetter = null, bundle = null, item = null;
            int cashLetters = 0, bundles = 0, bundleItems = 0;
            for (int i = 0; i < m_records.Count; i++)
            {
                BaseRecord rec = m_records[i];
                // Index is the record's 1-based position in the file.
                rec.Index = i + 1;
                switch (rec.Type)
                {
                    case "10":
                        // Cash letters and bundles are numbered through the whole file; bundle
                        // numbers do not restart within each cash letter.
                        cashLetter = new x9CashLetter { Name = "Cash Letter " + (++cashLetters), Index = cashLetters };
                        file.Add(cashLetter);
                        bundle = item = null;
                        cashLetter.Add(rec);
                        continue;
                    case "20":
                        // Each bundle restarts bundleItems, so BundleItemIndex counts within the
                        // bundle while Index counts through the file.
                        bundle = new x9Bundle { Name = "Bundle " + (++bundles), Index = bundles };
                        (cashLetter ?? file).Add(bundle);
                        item = null;
                        bundleItems = 0;
                        bundle.Add(rec);
                        continue;
                    case "25":
                    case "31":
                    case "61":
                        var it = new x9Item { BundleItemIndex = ++bundleItems, Index = m_items.Count + 1 };
                        it.Name = "Item " + (useAbsoluteIndices ? it.Index : it.BundleItemIndex);
                        m_items.Add(it);
                        item = it;
                        (bundle ?? cashLetter ?? (x9Obj)file).Add(item);
                        item.Add(rec);
                        continue;
                    case "70":
                        // The 70 joins the bundle it closes, and then no bundle is open, so
                        // records before the next 20 go to the cash letter.
                        item = null;
                        (bundle ?? cashLetter ?? (x9Obj)file).Add(rec);
                        bundle = null;
                        continue;
                    case "90":
                        // The 90 joins its cash letter and closes it, along with any open bundle
                        // and item.
                        item = bundle = null;
                        (cashLetter ?? file).Add(rec);
                        cashLetter = null;
                        continue;
                    case "01":
                    case "99":
                        // Records 01 and 99 close every level and join the file itself.
                        item = bundle = cashLetter = null;
                        file.Add(rec);
                        continue;
                }
                (item ?? bundle ?? cashLetter ?? (x9Obj)file).Add(rec);
            }
            Root = file;
        }

        /// <summary>
        /// Makes this file a copy of the records of another that are not deleted, to be parsed under
        /// the target standard; record 01 gets the target's standard level.
        /// </summary>
        public void Convert(Standard target, ImageFile source)
        {
            // The source's records that are not deleted are re-encoded in the source's code page
            // as raw records. Decoded records and items are cleared, so Parse must run before the
            // file is used.
            Standard = target;
            FileName = source.FileName;
            CodePage = source.CodePage;
            ByteOrder = source.ByteOrder;
            StreamType = File_Types.x9StreamType.Image;
            m_raw = source.m_records.Where(r => !r.IsDeleted).Select(r =>
            {
                byte[] b = r.Encode(CodePage);
                // Bytes 2–3 of record 01, the level, are overwritten with the first two characters
                // of target.Level.
                if (r.Type == "01" && b.Length >= 4) BaseRecord.GetEncoding(CodePage).GetBytes(target.Level, 0, 2, b, 2);
                return b;
            }).ToList();
            m_records.Clear();
            m_items.Clear();
        }

        /// <summary>
        /// Writes the records that are not deleted. Addendum counts follow the items when fields are
        /// updated, and the control records follow what is written when totals are updated.
        /// </summary>
        public void Save(string fileName, File_Types.x9StreamType type, File_Types.x9StreamOptions options, ByteOrder byteOrder, CodePage codePage, ProgressCallback progress, UserContext context)
        {
            if (m_readOnly) throw new InvalidOperationException("The file was opened read-only.");
            ApplicationSettings settings = ApplicationSettings.GetSettings();
            // Addendum counts run when either this file's flag or the setting is on; totals depend
            // on the setting alone. Counts are updated before totals.
            if (UpdateFields || settings.UpdateFields) UpdateItemFields();
            if (settings.UpdateTotals) UpdateTotals();
            // Deleted records are left out. The totals also count only records and items that are
            // not deleted, so the 99 record count matches what is written.
            List<BaseRecord> records = m_records.Where(r => !r.IsDeleted).ToList();
            using (var stream = File.Create(fileName))
            {
                for (int i = 0; i < records.Count; i++)
                {
                    // CSV is always written as UTF-8 lines ending in CRLF, whatever codePage is;
                    // other stream types use codePage.
                    byte[] b = type == File_Types.x9StreamType.Csv ? Encoding.UTF8.GetBytes(records[i].ToCsv() + "\r\n") : records[i].Encode(codePage);
                    if (type == File_Types.x9StreamType.Image)
                    {
                        int n = b.Length;
                        // The length word does not count itself: an 80-byte record is preceded by
                        // 00 00 00 50 big endian or 50 00 00 00 little endian.
                        byte[] len = { (byte)(n >> 24), (byte)(n >> 16), (byte)(n >> 8), (byte)n };
                        if (byteOrder == ByteOrder.LittleEndian) Array.Reverse(len);
                        stream.Write(len, 0, 4);
                    }
                    stream.Write(b, 0, b.Length);
                    // Cancelling throws and leaves a part-written file. FileName and the format
                    // properties change only after a complete write.
                    if (context.Report(progress, i + 1, records.Count)) throw new OperationCanceledException();
                }
            }
            FileName = fileName;
            StreamType = type;
            ByteOrder = byteOrder;
            CodePage = codePage;
        }

        /// <summary>
        /// For a 25 record, field 12 is set to the count of its 26, 27 and 28 records. For a 31
        /// record, field 6 is set to the count of its 32 to 35 records. Other item types are left
        /// alone.
        /// </summary>
        private void UpdateItemFields()
        {
            foreach (x9Item item in m_items)
            {
                BaseRecord d = item.Detail;
                if (d.Type == "25") d.SetNumber(12, item.Records.Count(r => r.Type == "26" || r.Type == "27" || r.Type == "28"));
                if (d.Type == "31") d.SetNumber(6, item.Records.Count(r => string.CompareOrdinal(r.Type, "32") >= 0 && string.CompareOrdinal(r.Type, "35") <= 0));
            }
        }

        /// <summary>
        /// Each computed total is written into its control field, zero-padded to the field's
        /// length. Fractions of a cent are cut off by SetNumber's cast to long.
        /// </summary>
        private void UpdateTotals()
        {
            foreach (Totals t in ComputeTotals())
            {
                for (int i = 0; i < t.Fields.Length; i++)
                {
                    if (t.Fields[i] >= 0) t.Control.SetNumber(t.Fields[i], t.Values[i]);
                }
            }
        }

        /// <summary>
        /// A control record with the field indices it totals and the values computed from the
        /// records that are not deleted.
        /// </summary>
        internal class Totals
        {
            public BaseRecord Control;
            /// <summary>
            /// Fields and Values run in parallel: Values[i] belongs in field Fields[i].
            /// </summary>
            public int[] Fields;
            public decimal[] Values;
        }

        /// <summary>
        /// Lazily yields one Totals for each bundle with a 70, cash letter with a 90 and file with
        /// a 99, where the owner is not deleted. Items that are deleted or credits are left out of
        /// every count, amount and image total.
        /// </summary>
        internal IEnumerable<Totals> ComputeTotals()
        {
            var live = new Func<x9Obj, IEnumerable<x9Item>>(o => o.Items.Where(i => !i.IsDeleted && !i.IsCredit));
            // The image count is the number of 52 records in the counted items.
            var images = new Func<x9Obj, int>(o => live(o).Sum(i => i.Records.Count(r => r.Type == "52")));
            var all = new List<x9Obj>();
            Action<x9Obj> walk = null;
            // Collects the tree depth first so each node is visited once.
            walk = o => { all.Add(o); foreach (x9Obj c in o.Children) walk(c); };
            if (Root != null) walk(Root);
            foreach (x9Obj o in all.Where(o => !o.IsDeleted))
            {
                var items = live(o).ToList();
                decimal amount = items.Sum(i => (decimal)i.Amount);
                BaseRecord c;
                if (o is x9Bundle && (c = o.Record("70")) != null)
                {
                    // The MICR-valid amount sums only items whose 25 record has "1" in field 10.
                    decimal micrValid = items.Where(i => i.Detail.Type == "25" && i.Detail[10].Text == "1").Sum(i => (decimal)i.Amount);
                    // The 70 fields 1–4 get item count, amount in cents, MICR-valid amount in
                    // cents and images. For example, counted items of 10.00 and 2.50 give 2 and
                    // 1250.
                    yield return new Totals { Control = c, Fields = new[] { 1, 2, 3, 4 }, Values = new[] { items.Count, amount * 100, micrValid * 100, images(o) } };
                }
                else if (o is x9CashLetter && (c = o.Record("90")) != null)
                {
                    // The 90 fields 1–4 get the bundles directly under the cash letter that are
                    // not deleted, then item count, amount in cents and images.
                    yield return new Totals { Control = c, Fields = new[] { 1, 2, 3, 4 }, Values = new decimal[] { o.Children.OfType<x9Bundle>().Count(b => !b.IsDeleted), items.Count, amount * 100, images(o) } };
                }
                else if (o is x9File && (c = o.Record("99")) != null)
                {
                    // The 99 fields 1–4 get the cash letters directly under the file that are not
                    // deleted, then every record not deleted, item count and amount in cents.
                    yield return new Totals { Control = c, Fields = new[] { 1, 2, 3, 4 }, Values = new decimal[] { o.Children.OfType<x9CashLetter>().Count(l => !l.IsDeleted), m_records.Count(r => !r.IsDeleted), items.Count, amount * 100 } };
                }
            }
        }
    }
}
