using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace x9View
{
    /// <summary>
    /// The value of one field. Text fields keep their text; binary fields (image data, digital
    /// signature) keep their bytes, and their Text is a short description.
    /// </summary>
    public class FieldData
    {
        private string m_text;

        public FieldDef Def { get; private set; }
        public byte[] Bytes { get; internal set; }
        public string OriginalText { get; private set; }
        public bool IsModified { get { return m_text != OriginalText; } }
        public string Description { get { return Def.Name; } }

        internal FieldData(FieldDef def, string text, byte[] bytes)
        {
            Def = def;
            Bytes = bytes;
            m_text = OriginalText = bytes != null ? "<" + bytes.Length + " bytes>" : text;
        }

        public string Text
        {
            get { return m_text; }
            set { if (Bytes == null) m_text = value; }
        }

        /// <summary>The text padded or cut to the field's length; a variable field keeps its own length.</summary>
        internal string Padded
        {
            get { return Def.Length <= 0 || m_text.Length == Def.Length ? m_text : m_text.PadRight(Def.Length).Substring(0, Def.Length); }
        }
    }

    /// <summary>
    /// One record of the file: field 0 is the record type, the others follow the standard's layout.
    /// </summary>
    public class BaseRecord
    {
        private readonly FieldData[] m_fields;

        public RecordDef Def { get; private set; }
        /// <summary>1-based position of the record in the file.</summary>
        public int Index { get; internal set; }
        /// <summary>The length the record had in the file it was read from.</summary>
        public int RawLength { get; private set; }
        public x9Obj Owner { get; internal set; }

        public string Type { get { return Def.Type; } }
        public string Name { get { return Def.Type + " " + Def.Name; } }
        public FieldData[] Fields { get { return m_fields; } }
        public int FieldCount { get { return m_fields.Length; } }
        public FieldData this[int index] { get { return m_fields[index]; } }
        public bool IsDeleted { get { return Owner != null && Owner.IsDeleted; } }

        private BaseRecord(RecordDef def, FieldData[] fields, int rawLength)
        {
            Def = def;
            m_fields = fields;
            RawLength = rawLength;
        }

        internal static Encoding GetEncoding(CodePage cp)
        {
            return Encoding.GetEncoding(cp == CodePage.EBCDIC ? 37 : 28591);
        }

        /// <summary>
        /// Splits one record's bytes into the fields of its layout. A short record leaves the last
        /// fields short or empty, which the analysis reports.
        /// </summary>
        internal static BaseRecord Decode(Standard std, byte[] raw, CodePage cp)
        {
            Encoding enc = GetEncoding(cp);
            string type = enc.GetString(raw, 0, Math.Min(2, raw.Length));
            RecordDef def = std.GetRecordDef(type);
            var fields = new FieldData[def.Fields.Length];
            int pos = 0;
            for (int i = 0; i < fields.Length; i++)
            {
                FieldDef fd = def.Fields[i];
                int len = fd.Length;
                if (len < 0)
                {
                    int.TryParse(fields[i - 1].Text.Trim(), out len);
                }
                else if (len == 0)
                {
                    len = raw.Length - pos;
                }
                len = Math.Max(0, Math.Min(len, raw.Length - pos));
                if (fd.IsBinary)
                {
                    byte[] b = new byte[len];
                    Array.Copy(raw, pos, b, 0, len);
                    fields[i] = new FieldData(fd, null, b);
                }
                else
                {
                    fields[i] = new FieldData(fd, enc.GetString(raw, pos, len), null);
                }
                pos += len;
            }
            return new BaseRecord(def, fields, raw.Length);
        }

        /// <summary>
        /// Builds a record from the cells of a CSV line; binary cells are Base64.
        /// </summary>
        internal static BaseRecord FromCells(Standard std, string[] cells)
        {
            RecordDef def = std.GetRecordDef(cells[0]);
            var fields = new FieldData[def.Fields.Length];
            int length = 0;
            for (int i = 0; i < fields.Length; i++)
            {
                string cell = i < cells.Length ? cells[i] : "";
                FieldDef fd = def.Fields[i];
                fields[i] = fd.IsBinary ? new FieldData(fd, null, Convert.FromBase64String(cell)) : new FieldData(fd, cell, null);
                length += fd.IsBinary ? fields[i].Bytes.Length : cell.Length;
            }
            return new BaseRecord(def, fields, length);
        }

        internal byte[] Encode(CodePage cp)
        {
            Encoding enc = GetEncoding(cp);
            var bytes = new List<byte>();
            foreach (FieldData f in m_fields)
            {
                bytes.AddRange(f.Bytes ?? enc.GetBytes(f.Padded));
            }
            return bytes.ToArray();
        }

        internal string ToCsv()
        {
            return string.Join(",", m_fields.Select(f => "\"" + (f.Bytes != null ? Convert.ToBase64String(f.Bytes) : f.Text) + "\""));
        }

        /// <summary>
        /// Sets a numeric field right-aligned with leading zeros; returns true when it changed.
        /// </summary>
        internal bool SetNumber(int index, decimal value)
        {
            string text = ((long)value).ToString().PadLeft(m_fields[index].Def.Length, '0');
            if (m_fields[index].Text == text) return false;
            m_fields[index].Text = text;
            return true;
        }
    }
}
