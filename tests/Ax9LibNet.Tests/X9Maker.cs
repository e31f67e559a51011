/*
 * Records builds one cash letter whose 70, 90 and 99 totals match the given amounts unless
 * totalOffset skews the 90 and 99. Write encodes each record behind a length prefix, and Read
 * reverses that when given the same encoding flag. Folder gives each test instance its own empty
 * temporary directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Ax9LibNet.Tests
{
    /// <summary>Writes small X9.37 files: one cash letter of bundles of checks, totals right unless asked otherwise.</summary>
    static class X9Maker
    {
        public const string Dest = "987654320", Origin = "123456780";

        /// <summary>
        /// P right-pads with spaces and cuts to exactly w. N left-pads with zeros but does not
        /// shorten a value longer than w.
        /// </summary>
        static string P(object v, int w) => v.ToString().PadRight(w).Substring(0, w);
        static string N(long v, int w) => v.ToString().PadLeft(w, '0');

        public static List<string> Records(long[][] bundles, long totalOffset = 0)
        {
            var r = new List<string> { "0103T" + Dest + Origin + "202401021200N" + P("DEST BANK", 18) + P("ORIGIN BANK", 18) + "AUS     " };
            r.Add("1001" + Dest + Origin + "2024010220240102" + "1200IG" + P("CL000001", 8) + P("CONTACT", 14) + "5551234567C   ");
            int seq = 0;
            for (int b = 0; b < bundles.Length; b++)
            {
                r.Add("2001" + Dest + Origin + "2024010220240102" + P("B" + (b + 1), 10) + N(b + 1, 4) + "01" + Dest + new string(' ', 17));
                foreach (var amount in bundles[b])
                    r.Add("25" + new string(' ', 16) + "07200001" + "8" + P("12345678/", 20) + N(amount, 10) + N(++seq, 15) + "G 1Y00  ");
                r.Add("70" + N(bundles[b].Length, 4) + N(bundles[b].Sum(), 12) + N(0, 12) + N(0, 5) + new string(' ', 45));
            }
            // totalOffset enters only the 90 and 99 totals, leaving each 70 record's sum right.
            long total = bundles.SelectMany(x => x).Sum() + totalOffset;
            r.Add("90" + N(bundles.Length, 6) + N(seq, 8) + N(total, 14) + N(0, 9) + P("ECE", 18) + "20240102" + new string(' ', 15));
            // r.Count + 1 counts the 99 itself: for the bundles above, 10 records come before it,
            // so 11 is written.
            r.Add("99" + N(1, 6) + N(r.Count + 1, 8) + N(seq, 8) + N(total, 16) + new string(' ', 40));
            return r;
        }

        /// <summary>Each record: a 4-byte big-endian length, then its text in EBCDIC (code page 037) or ASCII.</summary>
        public static string Write(string path, IEnumerable<string> records, bool ebcdic = true)
        {
            var encoding = ebcdic ? Encoding.GetEncoding(37) : Encoding.GetEncoding(28591);
            using (var s = File.Create(path))
                foreach (var rec in records)
                {
                    var b = encoding.GetBytes(rec);
                    // Shifting and casting to byte lays the length out high byte first, so an
                    // 80-character header gets 00 00 00 50.
                    s.Write(new[] { (byte)(b.Length >> 24), (byte)(b.Length >> 16), (byte)(b.Length >> 8), (byte)b.Length }, 0, 4);
                    s.Write(b, 0, b.Length);
                }
            return path;
        }

        public static List<string> Read(string path, bool ebcdic = true)
        {
            var encoding = ebcdic ? Encoding.GetEncoding(37) : Encoding.GetEncoding(28591);
            var data = File.ReadAllBytes(path);
            var records = new List<string>();
            for (int pos = 0; pos < data.Length;)
            {
                // Each pass reads a four-byte length and moves past that record, so the data must
                // be whole records back to back.
                int len = data[pos] << 24 | data[pos + 1] << 16 | data[pos + 2] << 8 | data[pos + 3];
                records.Add(encoding.GetString(data, pos + 4, len));
                pos += 4 + len;
            }
            return records;
        }

        public static string Folder()
        {
            // The N format gives 32 hex digits without hyphens, so each test instance gets a
            // distinct folder.
            var dir = Path.Combine(Path.GetTempPath(), "ax9test-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }
    }
}
