/*
 * Runs x9Cmd's Open, Save and Main through reflection against a small X9.37 file that each test
 * instance writes to its own temporary folder. MakeX937 builds that file from fixed-width text
 * records encoded as EBCDIC, each with a big-endian length word. Open leaves the parsed file in
 * Program's static m_file, which OpenedFile reads. The Save calls here pass no source of their
 * own, so each one follows an Open.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using x9View;
using Xunit;

namespace x9core.Tests
{
    /// <summary>
    /// x9Cmd's jobs entered behind its licence check: Program.Open and Program.Save are called as
    /// Main calls them once the check passes, and the selection runs as Main runs it.
    /// </summary>
    public class x9CmdTests : IDisposable
    {
        /// <summary>
        /// Resolved by assembly-qualified name, so the x9Cmd assembly must be loadable; otherwise
        /// Type.GetType returns null and every reflection call below fails.
        /// </summary>
        private static readonly Type Program = Type.GetType("x9Cmd.Program, x9Cmd");
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own GUID folder and
        /// never shares input or output files with another.
        /// </summary>
        private readonly string m_dir = Path.Combine(Path.GetTempPath(), "x9core.Tests." + Guid.NewGuid().ToString("N"));
        private readonly string m_src;

        public x9CmdTests()
        {
            Directory.CreateDirectory(m_dir);
            m_src = Path.Combine(m_dir, "in.x937");
            File.WriteAllBytes(m_src, MakeX937());
        }

        public void Dispose()
        {
            // The recursive delete also removes any log, .sem or saved file that a test left
            // beside the source.
            Directory.Delete(m_dir, true);
        }

        /// <summary>
        /// Numbers are zero-padded on the left and text is space-padded on the right, so F(1250L,
        /// 10) gives "0000001250" and F("G", 1) gives "G"; neither branch truncates, so an
        /// over-wide value lengthens the record.
        /// </summary>
        private static string F(object value, int width)
        {
            string s = value.ToString();
            return value is int || value is long ? s.PadLeft(width, '0') : s.PadRight(width);
        }

        /// <summary>
        /// Arguments alternate value and width, so each width must be a boxed int and the count
        /// must be even; the first record's widths sum to 80, the length word the ASCII test reads
        /// back.
        /// </summary>
        private static string Rec(params object[] valueWidth)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < valueWidth.Length; i += 2) sb.Append(F(valueWidth[i], (int)valueWidth[i + 1]));
            return sb.ToString();
        }

        /// <summary>
        /// One cash letter, one bundle, two checks of 12.50 and 30.00 with an addendum A each and
        /// an image on the first; EBCDIC, big-endian length words. The second check's
        /// documentation type indicator is blank, which only the UCD 187 standards require.
        /// </summary>
        private static byte[] MakeX937()
        {
            var recs = new List<byte[]>();
            Encoding ebcdic = Encoding.GetEncoding(37);
            Action<string> add = s => recs.Add(ebcdic.GetBytes(s));
            add(Rec("01", 2, "30", 2, "T", 1, "123456780", 9, "987654320", 9, "20240105", 8, "1200", 4, "N", 1, "DEST BANK", 18, "ORIGIN BANK", 18, "A", 1, "US", 2, "", 4, "", 1));
            add(Rec("10", 2, "01", 2, "123456780", 9, "987654320", 9, "20240105", 8, "20240105", 8, "1200", 4, "I", 1, "G", 1, "CL000001", 8, "CONTACT", 14, "5551234567", 10, "", 1, "", 2, "", 1));
            add(Rec("20", 2, "01", 2, "123456780", 9, "987654320", 9, "20240105", 8, "20240105", 8, "B1", 10, "0001", 4, "01", 2, "", 9, "", 5, "", 12));
            string[] docType = { "G", " " };
            long[] amounts = { 1250, 3000 };
            for (int i = 0; i < 2; i++)
            {
                add(Rec("25", 2, "", 15, "", 1, "11100002", 8, "5", 1, "12345/", 20, amounts[i], 10, "00000000000000" + (i + 1), 15, docType[i], 1, "", 1, "1", 1, "Y", 1, 1, 2, "", 1, "", 1));
                // Field 9 of this record is "N", which the selection rule's NOT (26,9 = "Y") lets
                // through.
                add(Rec("26", 2, 1, 1, "987654320", 9, "20240105", 8, "00000000000000" + (i + 1), 15, "", 18, "", 5, "", 15, "N", 1, "", 1, "", 1, "", 1, "", 3));
                // Only the first check gets image records, so the file holds twelve records and
                // one image, the figures carried by the 70, 90 and 99 records.
                if (i > 0) continue;
                add(Rec("50", 2, 1, 1, "987654320", 9, "20240105", 8, "00", 2, "00", 2, 4, 7, 0, 1, "00", 2, 0, 1, "", 2, "", 5, "", 7, "", 7, 0, 1, "", 8, "", 15));
                // The last field, 4 in width 7, counts the four raw bytes appended after the
                // encoded text.
                byte[] head = ebcdic.GetBytes(Rec("52", 2, "987654320", 9, "20240105", 8, "01", 2, "000000000000001", 15, "", 16, "", 16, "", 16, 0, 1, 0, 4, 0, 4, 0, 4, 0, 4, 0, 4, 0, 5, 4, 7));
                recs.Add(head.Concat(new byte[] { 0x49, 0x49, 0x2A, 0x00 }).ToArray());
            }
            // The control totals agree with the items: 1250 + 3000 = 4250 over two items.
            add(Rec("70", 2, 2, 4, 4250L, 12, 4250L, 12, 1, 5, "", 20, "", 25));
            add(Rec("90", 2, 1, 6, 2, 8, 4250L, 14, 1, 9, "ECE NAME", 18, "20240105", 8, "", 15));
            add(Rec("99", 2, 1, 6, 12, 8, 2, 8, 4250L, 16, "CONTACT", 14, "5551234567", 10, "", 16));
            var file = new List<byte>();
            // The 80-byte first record gets the prefix 00 00 00 50.
            foreach (byte[] r in recs) file.AddRange(new[] { (byte)(r.Length >> 24), (byte)(r.Length >> 16), (byte)(r.Length >> 8), (byte)r.Length }.Concat(r));
            return file.ToArray();
        }

        /// <summary>
        /// Invokes a non-public static Program method that takes the parameter dictionary and
        /// returns its result boxed.
        /// </summary>
        private static object Call(string method, Dictionary<string, object> parameters)
        {
            return Program.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { parameters });
        }

        /// <summary>
        /// This field persists across calls, so it always holds whatever the most recent Open
        /// loaded.
        /// </summary>
        private static ImageFile OpenedFile
        {
            get { return (ImageFile)Program.GetField("m_file", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null); }
        }

        [Fact]
        public void StartRefusesWithoutLicence()
        {
            var output = new StringWriter();
            TextWriter console = Console.Out;
            string cwd = Environment.CurrentDirectory;
            // Console output and the working directory are process-wide, so both are restored in
            // finally even if Main throws.
            Console.SetOut(output);
            // Relative paths: x9Cmd takes an argument that starts with '/' for a switch.
            Environment.CurrentDirectory = m_dir;
            try
            {
                Program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new[] { "-v", "ucd", "-a", "log.csv", "in.x937" } });
            }
            finally
            {
                Console.SetOut(console);
                Environment.CurrentDirectory = cwd;
            }
            Assert.Contains("ERROR: required license not present.", output.ToString());
            // The missing log shows that Main stopped before the analysis that -a requests.
            Assert.False(File.Exists(Path.Combine(m_dir, "log.csv")));
        }

        [Fact]
        public void AnalysisAgainstUcdLogsTheBlankMandatoryField()
        {
            string log = Path.Combine(m_dir, "log.csv");
            Assert.True((bool)Call("Open", new Dictionary<string, object> { { "src", m_src }, { "ver", Standard.Find("ucd") }, { "ana", log } }));
            Assert.Equal(2, OpenedFile.ItemCount);
            Assert.True(File.Exists(log + ".sem"));
            string[] lines = File.ReadAllLines(log);
            // Header, then exactly one finding; the header's last cell is the count.
            Assert.Equal(2, lines.Length);
            Assert.StartsWith("\"Item\",\"Cash Letter\",\"Bundle\",\"Record\",\"Record In Group\",\"Field\",\"Field Value\",\"Message\",", lines[0]);
            Assert.EndsWith(",\"1\"", lines[0]);
            // Records count from 1 in file order (01, 10, 20, 25, 26, 50, 52, 25), so record 8 is
            // the second check and field 9 is its blank indicator.
            Assert.StartsWith("\"2\",\"1\",\"1\",\"8\",\"1\",\"9\",\" \",\"Documentation Type Indicator is mandatory but blank.\",", lines[1]);
            Assert.Contains("\"000000000000002\"", lines[1]);
        }

        [Fact]
        public void SelectionKeepsMatchingItemsAndSavesTheirTotals()
        {
            var parameters = new Dictionary<string, object> { { "src", m_src }, { "dst", Path.Combine(m_dir, "sel.x937") } };
            Call("Open", parameters);
            ImageFile file = OpenedFile;
            var rule = new Rule();
            // Record 25's field 7 is the amount and record 26's field 9 holds "N", so only the
            // 30.00 check matches.
            rule.Parse("25,7 > 2000 AND NOT (26,9 = \"Y\")");
            // The root is deleted first and matching items are then restored, so only restored
            // items reach Save.
            file.Root.Delete();
            for (int i = 0; i < file.ItemCount; i++)
                if (rule.IsMatch(file.Standard, file.GetItem(i).Components)) file.GetItem(i).Restore();
            Assert.True((bool)Call("Save", parameters));

            var saved = new ImageFile();
            saved.Open(Path.Combine(m_dir, "sel.x937"), null, null, new UserContext(), false);
            saved.Parse(null, new UserContext(), false);
            Assert.Equal(1, saved.ItemCount);
            Assert.Equal(30.00m, (decimal)saved.GetItem(0).Amount);
            // GetRecord counts from 0; the saved file is 01, 10, 20, 25, 26, 70, 90, 99, so index
            // 5 is the bundle control and index 7 the file control, recomputed for one item of
            // 3000, no images and eight records.
            Assert.Equal(new[] { "0001", "000000003000", "000000003000", "00000" }, saved.GetRecord(5).Fields.Skip(1).Take(4).Select(f => f.Text));
            Assert.Equal(new[] { "000001", "00000008", "00000001", "0000000000003000" }, saved.GetRecord(7).Fields.Skip(1).Take(4).Select(f => f.Text));
        }

        [Fact]
        public void ConvertsToAsciiLittleEndianAndBack()
        {
            string ascii = Path.Combine(m_dir, "ascii.x937"), back = Path.Combine(m_dir, "back.x937");
            Call("Open", new Dictionary<string, object> { { "src", m_src } });
            Assert.True((bool)Call("Save", new Dictionary<string, object> { { "dst", ascii } }));
            byte[] a = File.ReadAllBytes(ascii);
            // With only a destination given, the output is ASCII with little-endian length words:
            // 80, 0, 0, 0, then "0130".
            Assert.Equal(new byte[] { 80, 0, 0, 0, (byte)'0', (byte)'1', (byte)'3', (byte)'0' }, a.Take(8));

            Call("Open", new Dictionary<string, object> { { "src", ascii } });
            Assert.Equal(CodePage.ASCII, OpenedFile.CodePage);
            Assert.Equal(ByteOrder.Intel, OpenedFile.ByteOrder);
            Call("Save", new Dictionary<string, object> { { "dst", back }, { "byteOrder", ByteOrder.Motorola }, { "codepage", CodePage.EBCDIC } });
            // Converting back to EBCDIC and big-endian reproduces the source byte for byte.
            Assert.Equal(File.ReadAllBytes(m_src), File.ReadAllBytes(back));
        }

        [Fact]
        public void RuleRejectsBadTextAndUnknownFields()
        {
            // Parse rejects malformed text at once: a missing right operand, a record without a
            // field number, or an unclosed parenthesis.
            Assert.Throws<FormatException>(() => new Rule().Parse("25,7 >"));
            Assert.Throws<FormatException>(() => new Rule().Parse("25 > 3"));
            Assert.Throws<FormatException>(() => new Rule().Parse("(25,7 = 1"));
            Call("Open", new Dictionary<string, object> { { "src", m_src } });
            var rule = new Rule();
            // This text parses, but MakeX937 writes only fifteen fields for record 25, so field 16
            // is rejected only when IsMatch checks it against the standard.
            rule.Parse("25,16 = 1 OR 25,9 = G");
            Assert.Throws<ArgumentException>(() => rule.IsMatch(OpenedFile.Standard, OpenedFile.GetItem(0).Components));
            // "|" is accepted as OR; item 0's indicator is G and item 1's is blank, so only item 0
            // matches.
            rule.Parse("25,9 = G | 25,9 = K");
            Assert.True(rule.IsMatch(OpenedFile.Standard, OpenedFile.GetItem(0).Components));
            Assert.False(rule.IsMatch(OpenedFile.Standard, OpenedFile.GetItem(1).Components));
        }
    }
}
