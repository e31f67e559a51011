/*
 * Writes every record type in Types with the project's writer and parses it back, for each of the
 * four mixes of EBCDIC or ASCII text and big- or little-endian length prefixes. Each record is
 * filled with generated values, written alone, and checked for its length prefix and first type
 * byte. It is then parsed by the class the factory picks from its first two characters. Every
 * generated value must read back unchanged, and writing the parsed record again must give the same
 * bytes.
 */
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Utils;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>Every record type written with the project's writers and parsed back by its own record class.</summary>
    public class RecordTests
    {
        private static readonly string[] Types = { "01", "10", "20", "25", "26", "27", "28", "31", "32", "33", "34", "35", "40", "41", "50", "52", "54", "61", "68", "70", "75", "85", "90", "99" };

        /// <summary>
        /// Builds a test value for field i, or null to keep the record's own value. Length fields
        /// get zeros and eight-character dates get a fixed date. N-type fields repeat a digit
        /// cycling 1 to 9 by index: index 3 of width 4 gives "4444". B-type fields become blanks,
        /// which Trim turns into "". Other fields repeat a letter cycling by index: index 27 gives
        /// 'B'.
        /// </summary>
        private static string Value(X9SQLField f, int i)
        {
            if (f.Label == "Record Type" || f.Length <= 0) return null;
            if (f.Label.Contains("Length")) return new string('0', f.Length);
            if (f.DBDataType == System.Data.SqlDbType.SmallDateTime && f.Length == 8) return "20240102";
            var c = f.Type.StartsWith("N") ? (char)('1' + i % 9) : f.Type == "B" ? ' ' : (char)('A' + i % 26);
            return new string(c, f.Length).Trim();
        }

        [Theory]
        [InlineData(false, true)]
        [InlineData(false, false)]
        [InlineData(true, true)]
        [InlineData(true, false)]
        public void EveryRecordTypeWritesAndParsesBack(bool ebcdic, bool bigEndian)
        {
            Db.Init(); // record 61 takes its layout from the channel's settings
            Encoding enc = ebcdic ? new EBCDICEncoding() : (Encoding)new ASCIIEncoding();
            foreach (var type in Types)
            {
                var rec = X9FileGen.Rec(type);
                var values = rec.InternalFields.Select((f, i) => f.IsX937Field ? Value(f, i) : null).ToArray();
                // Null entries fall back to the record's current field, so SetData gets a value
                // for every field.
                rec.SetData(rec.InternalFields.Select((f, i) => values[i] ?? rec.Field(i)).ToArray());
                var bytes = X9FileGen.Write(new[] { rec }, ebcdic, bigEndian);

                var br = bigEndian ? new BigEndianReader(new MemoryStream(bytes)) : new BinaryReader(new MemoryStream(bytes));
                var len = br.ReadInt32();
                // The prefix must equal all bytes after its own four, so the writer emits exactly
                // one record and nothing else.
                Assert.Equal(bytes.Length - 4, len);
                // Byte 4 is the first digit of the type. EBCDIC digits are 0xF0 plus the digit, so
                // type "52" gives 0xF5, while ASCII keeps the character '5'.
                Assert.Equal(ebcdic ? 0xF0 + type[0] - '0' : type[0], bytes[4]);
                var buf = br.ReadBytes(len);
                var parsed = RecordFactory.GetRecord(enc.GetString(buf, 0, 2), "", "x.icl", "", 0, 0, "", 1);
                parsed.Parse(buf, len, enc, true);

                Assert.Equal(type, parsed.RecordTypeString);
                // Fields whose label ends in "Index" are skipped, along with fields that kept
                // their own value.
                for (var i = 0; i < values.Length; i++)
                    if (values[i] != null && !rec.InternalFields[i].Label.EndsWith("Index"))
                        Assert.True(values[i] == parsed.Field(i), $"{type} {rec.InternalFields[i].Label}: '{values[i]}' read as '{parsed.Field(i)}'");
                Assert.Equal(bytes, X9FileGen.Write(new[] { parsed }, ebcdic, bigEndian));
            }
        }

        [Fact]
        public void AmountWithADecimalPointIsWrittenInCentsInAnyCulture()
        {
            // The thread's culture is saved and restored in finally, so later code on the same
            // thread sees the original culture.
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("fr-FR"); // its decimal point is a comma
            try
            {
                // Under fr-FR, "12.34" must still become 1234 cents, written zero-padded as
                // "0000001234".
                var bytes = X9FileGen.Write(new[] { X9FileGen.Rec("25", "@ItemAmt", "12.34") }, false, false);
                Assert.Contains("0000001234", Encoding.ASCII.GetString(bytes));
            }
            finally { Thread.CurrentThread.CurrentCulture = culture; }
        }
    }
}
