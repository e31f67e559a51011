// Stands in for the native Ax9Lib64.dll: an X9.37 file in memory. Each record is a 4-byte length
// (big- or little-endian) and the record bytes, text in EBCDIC (code page 037) or ASCII; the image
// data of a record 52 is binary and passes through untouched.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Ax9Lib
{
    /// <summary>One record: its text (one char per byte, ASCII) and, for a 52, the image bytes.</summary>
    class Rec
    {
        public string Text;
        public byte[] Image;
        public string Type => Text.Length >= 2 ? Text.Substring(0, 2) : Text;
        public int TypeNo => int.TryParse(Type, out var n) ? n : -1;
        public Rec(string text, byte[] image = null) { Text = text; Image = image; }
        public Rec Copy() => new Rec(Text, Image);

        /// <summary>Field widths of this record (variable fields resolved from the text); field 19 of a 52 is the image.</summary>
        public int[] Widths()
        {
            if (Type == "52")
            {
                int key = Num(101, 4), w = new[] { 2, 9, 8, 2, 15, 16, 16, 16, 1, 4, 4, 4, 4, 4 }.Sum() + key;
                int sig = Num(w, 5);
                return new[] { 2, 9, 8, 2, 15, 16, 16, 16, 1, 4, 4, 4, 4, 4, key, 5, sig, 7 };
            }
            if (Type == "27" || Type == "34")
                return new[] { 2, 1, 15, 4, Num(18, 4), 15, 4, 5 };
            return Fields.Widths.TryGetValue(Type, out var widths) ? widths : new[] { 2, Math.Max(0, Text.Length - 2) };
        }

        int Num(int at, int len) => Text.Length >= at + len && int.TryParse(Text.Substring(at, len), out var n) ? n : 0;

        /// <summary>Field n (1-based) as text; field 19 of a 52 is the image length.</summary>
        public string Get(int field)
        {
            var w = Widths();
            if (field < 1 || field > w.Length) return Type == "52" && field == 19 ? (Image?.Length ?? 0).ToString() : null;
            int at = w.Take(field - 1).Sum();
            if (at >= Text.Length) return "";
            return Text.Substring(at, Math.Min(w[field - 1], Text.Length - at));
        }

        /// <summary>Sets field n to the value fitted to the field's width: digits into a field of digits right-justified with zeros, anything else left-justified with spaces.</summary>
        public bool Set(int field, string value)
        {
            var w = Widths();
            if (field < 1 || field > w.Length) return false;
            int at = w.Take(field - 1).Sum(), width = w[field - 1];
            var text = Text.PadRight(at + width);
            var old = text.Substring(at, width);
            value ??= "";
            if (value.Length > width) value = value.Substring(0, width);
            bool digits = value.Length > 0 && value.All(char.IsDigit) && old.Trim().Length > 0 && old.All(char.IsDigit);
            value = digits ? value.PadLeft(width, '0') : value.PadRight(width);
            Text = text.Substring(0, at) + value + text.Substring(at + width);
            return true;
        }

        public long Amount(int field) => long.TryParse(Get(field)?.Trim(), out var a) ? a : 0;
    }

    class X9File
    {
        public List<Rec> Records = new List<Rec>();
        public bool Ebcdic = true;
        public bool BigEndian = true;

        static readonly byte[] E2A = Convert.FromHexString(
            "000102039c09867f978d8e0b0c0d0e0f101112139d8508871819928f1c1d1e1f80818283840a171b88898a8b8c050607909116939495960498999a9b14159e1a" +
            "20a0e2e4e0e1e3e5e7f1a22e3c282b7c26e9eaebe8edeeefecdf21242a293bac2d2fc2c4c0c1c3c5c7d1a62c255f3e3ff8c9cacbc8cdcecfcc603a2340273d22" +
            "d8616263646566676869abbbf0fdfeb1b06a6b6c6d6e6f707172aabae6b8c6a4b57e737475767778797aa1bfd0dddeae5ea3a5b7a9a7b6bcbdbe5b5dafa8b4d7" +
            "7b414243444546474849adf4f6f2f3f57d4a4b4c4d4e4f505152b9fbfcf9faff5cf7535455565758595ab2d4d6d2d3d530313233343536373839b3dbdcd9da9f");
        static readonly byte[] A2E = new byte[256];
        static X9File() { for (int i = 0; i < 256; i++) A2E[E2A[i]] = (byte)i; }

        public static string Decode(byte[] b, int at, int len, bool ebcdic)
        {
            var chars = new char[len];
            for (int i = 0; i < len; i++) chars[i] = (char)(ebcdic ? E2A[b[at + i]] : b[at + i]);
            return new string(chars);
        }

        public static byte[] Encode(string s, bool ebcdic)
        {
            var b = new byte[s.Length];
            for (int i = 0; i < s.Length; i++) { var c = (byte)s[i]; b[i] = ebcdic ? A2E[c] : c; }
            return b;
        }

        public static X9File Load(string path)
        {
            var data = File.ReadAllBytes(path);
            var f = new X9File();
            if (data.Length < 6) throw new InvalidDataException("Not an X9 file: " + path);
            f.BigEndian = Length(data, 0, true) is > 0 and < 100000 && Length(data, 0, true) + 4 <= data.Length;
            f.Ebcdic = data[4] == 0xF0;
            if (!f.Ebcdic && data[4] != (byte)'0') throw new InvalidDataException("Not an X9 file: " + path);
            int pos = 0;
            while (pos + 4 <= data.Length)
            {
                int len = Length(data, pos, f.BigEndian);
                if (len <= 0 || pos + 4 + len > data.Length) throw new InvalidDataException($"Bad record length at byte {pos} of {path}");
                pos += 4;
                var rec = new Rec(Decode(data, pos, len, f.Ebcdic));
                if (rec.Type == "52")
                {
                    int textLen = Math.Min(len, rec.Widths().Sum());
                    rec.Text = rec.Text.Substring(0, textLen);
                    rec.Image = data.AsSpan(pos + textLen, len - textLen).ToArray();
                }
                f.Records.Add(rec);
                pos += len;
            }
            return f;
        }

        static int Length(byte[] d, int at, bool big) =>
            big ? d[at] << 24 | d[at + 1] << 16 | d[at + 2] << 8 | d[at + 3]
                : d[at + 3] << 24 | d[at + 2] << 16 | d[at + 1] << 8 | d[at];

        public void Save(string path)
        {
            using var s = new FileStream(path, FileMode.Create, FileAccess.Write);
            foreach (var r in Records)
            {
                if (r.Type == "52") r.Set(18, (r.Image?.Length ?? 0).ToString("0000000"));
                var text = Encode(r.Text, Ebcdic);
                int len = text.Length + (r.Image?.Length ?? 0);
                var prefix = BigEndian
                    ? new[] { (byte)(len >> 24), (byte)(len >> 16), (byte)(len >> 8), (byte)len }
                    : new[] { (byte)len, (byte)(len >> 8), (byte)(len >> 16), (byte)(len >> 24) };
                s.Write(prefix);
                s.Write(text);
                if (r.Image != null) s.Write(r.Image);
            }
        }

        /// <summary>Each record with its 1-based cash letter, bundle and item numbers (0 outside one).</summary>
        public IEnumerable<(Rec rec, int cl, int bu, int item, int index)> Walk()
        {
            int cl = 0, bu = 0, item = 0;
            for (int i = 0; i < Records.Count; i++)
            {
                var r = Records[i];
                switch (r.Type)
                {
                    case "10": cl++; bu = 0; item = 0; break;
                    case "20": bu++; item = 0; break;
                    case "25": case "31": case "61": item++; break;
                }
                bool inItem = Fields.ItemLevel(r.Type);
                bool inBundle = inItem || r.Type == "20" || r.Type == "70";
                bool inCl = inBundle || r.Type == "10" || r.Type == "90" || r.Type == "85" || r.Type == "75";
                yield return (r, inCl ? cl : 0, inBundle ? bu : 0, inItem ? item : 0, i);
            }
        }

        /// <summary>The items: from a 25/31/61 up to the next item or control record.</summary>
        public List<List<Rec>> ItemsOf(int start, int end)
        {
            var items = new List<List<Rec>>();
            for (int i = start; i < end; i++)
            {
                var t = Records[i].Type;
                if (t == "25" || t == "31" || t == "61") items.Add(new List<Rec>());
                if (items.Count > 0 && Fields.ItemLevel(t)) items[^1].Add(Records[i]);
            }
            return items;
        }

        /// <summary>The record of the given type at (cash letter, bundle, item, occurrence); 0 matches any.</summary>
        public Rec Find(int cl, int bu, int item, int type, int occurrence)
        {
            int seen = 0;
            foreach (var w in Walk())
            {
                if (w.rec.TypeNo != type) continue;
                if ((cl != 0 && w.cl != cl) || (bu != 0 && w.bu != bu) || (item != 0 && w.item != item)) continue;
                if (++seen >= Math.Max(1, occurrence)) return w.rec;
            }
            return null;
        }
    }
}
