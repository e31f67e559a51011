/*
 * Exercises X9Lib and X9qLib end to end on small files made by X9Maker in a fresh temporary folder
 * per test. The tests cover CSV conversion both ways, field reads and writes, balancing, bundle
 * splitting, qualification with bad-character correction, and the licence queries. Most tests pass
 * a file path in and compare result codes. They then read the output back with X9Maker.Read, or
 * read ax9lib.err, which the library writes in its WorkingDirectory.
 */
using System;
using System.IO;
using System.Linq;
using MelsaRia.X9Lib;
using Xunit;

namespace Ax9LibNet.Tests
{
    public class X9LibTests : IDisposable
    {
        readonly string dir = X9Maker.Folder();

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// Each test's library works in that test's own folder, so its error file and outputs are
        /// deleted with it.
        /// </summary>
        X9Lib Lib() => new X9Lib { WorkingDirectory = dir };

        /// <summary>The qualifier's X9.37 record format test (TTP_X937FORMAT).</summary>
        const int RecordFormat = 0x10;

        [Fact]
        public void CsvRoundTripGivesTheSameFile()
        {
            var source = X9Maker.Write(Path.Combine(dir, "in.x9"), X9Maker.Records(new[] { new long[] { 1000, 2550 } }));
            var x9 = Lib();
            x9.DestinationFile = Path.Combine(dir, "in.csv");
            Assert.Equal(X9Result.Success, x9.ConvertToCsvSit(source));
            // The first CSV line splits the 80-character 01 header into comma-separated fields,
            // starting with its record type and ending this prefix at the destination routing.
            Assert.StartsWith("01,03,T,987654320,", File.ReadAllLines(x9.DestinationFile)[0]);

            x9.DestinationFile = Path.Combine(dir, "back.x9");
            Assert.Equal(X9Result.Success, x9.ConvertFromCsv(Path.Combine(dir, "in.csv"), X9CharType.Ebcdic, X9ByteOrder.Motorola, X9ByteOrder.Intel));
            // The file written back from CSV must hold the very same records as the EBCDIC source,
            // compared after decoding both.
            Assert.Equal(X9Maker.Read(source), X9Maker.Read(x9.DestinationFile));
        }

        [Fact]
        public void CsvWithoutRecordTypeIsRejected()
        {
            File.WriteAllLines(Path.Combine(dir, "bad.csv"), new[] { "xx,1,2" });
            var x9 = Lib();
            x9.DestinationFile = Path.Combine(dir, "bad.x9");
            Assert.Equal(X9Result.CsvSourceFormatError, x9.ConvertFromCsv(Path.Combine(dir, "bad.csv"), X9CharType.Ascii, X9ByteOrder.Motorola, X9ByteOrder.Intel));
            // The reason for the rejection goes to ax9lib.err in the working directory, while the
            // result code only gives its kind.
            Assert.Contains("no record type", File.ReadAllText(Path.Combine(dir, "ax9lib.err")));
        }

        [Fact]
        public void ConvertFromMalCallsTheMalReader()
        {
            File.WriteAllText(Path.Combine(dir, "in.mal"), "25,072000018,12345678/,0000001000\n");
            // the stand-in converts no MAL files; its error file names the entry point called
            Assert.Equal(X9Result.FunctionNotAvailable, Lib().ConvertFromMal(Path.Combine(dir, "in.mal")));
            Assert.Contains("ax9ReadMalWrite937:", File.ReadAllText(Path.Combine(dir, "ax9lib.err")));
        }

        [Fact]
        public void AddRecord28FailsOnAShortRecord25AndKeepsTheLines()
        {
            var lines = new[] { "01,03,T", "25,1,2", "50,1" };
            // The 25 line has only two fields after its type. The call must fail and leave the
            // array passed by ref with its three lines.
            Assert.Equal(X9Result.CsvSourceFormatError, Lib().AddRecord28(ref lines, false, "987654320", Record28Type.Dstu937));
            Assert.Equal(3, lines.Length);
        }

        [Fact]
        public void SetFieldThenGetFieldReadsTheNewValue()
        {
            var file = X9Maker.Write(Path.Combine(dir, "f.x9"), X9Maker.Records(new[] { new long[] { 100, 200, 300 } }), ebcdic: false);
            var x9 = Lib();
            Assert.Equal(X9Result.Success, x9.SetField(file, 1, 1, 2, 25, 6, 1, "999/"));
            Assert.Equal(X9Result.Success, x9.GetField(file, 1, 1, 2, 25, 6, 1, out var onUs));
            // GetField returns the whole field: the new value right-padded to the 20-character
            // on-us width that X9Maker gives the 25 record.
            Assert.Equal("999/".PadRight(20), onUs);
            Assert.Equal(X9Result.Success, x9.GetField(file, 0, 0, 0, 99, 4, 1, out var items));
            // Field 4 of record 99 is the eight-digit item count X9Maker writes, so 3 items give
            // 00000003.
            Assert.Equal("00000003", items);
            // The file holds only three items, so asking for 9 where 2 was asked above gives
            // ItemNotFound.
            Assert.Equal(X9Result.ItemNotFound, x9.GetField(file, 1, 1, 9, 25, 6, 1, out _));
        }

        [Fact]
        public void BalanceMendsWrongTotals()
        {
            // Both the 90 and 99 totals carry 3500 + 77 = 3577, while each 70 record holds its own
            // right sum.
            var file = X9Maker.Write(Path.Combine(dir, "unbalanced.x9"), X9Maker.Records(new[] { new long[] { 1000, 2000 }, new long[] { 500 } }, totalOffset: 77));
            var x9 = Lib();
            Assert.NotEqual(X9Result.Success, x9.TestBalance(file));
            Assert.Equal(X9Result.Success, x9.Balance(file));
            Assert.Equal(X9Result.Success, x9.TestBalance(file));
            var records = X9Maker.Read(file);
            // The 90 record's total sits at offset 16 (2+6+8) for 14 digits, padded to 17 to match
            // the expected string.
            Assert.Equal("00000000000003500", records.Single(r => r.StartsWith("90")).Substring(16, 14).PadLeft(17, '0'));
            Assert.Equal(X9Result.Success, x9.GetItemsInFile(file, out var count, out var cashLetters, out _, out var amount));
            // There are two bundles but one cash letter, since all items sit under the single 10
            // record.
            Assert.Equal((3, 1, 3500L), (count, cashLetters, amount));
        }

        [Fact]
        public void LimitBundlesSplitsLargeBundles()
        {
            var file = X9Maker.Write(Path.Combine(dir, "big.x9"), X9Maker.Records(new[] { new long[] { 1, 2, 3, 4, 5 } }));
            var x9 = Lib();
            x9.MaxBundleItems = 2;
            x9.DestinationFile = Path.Combine(dir, "limited.x9");
            Assert.Equal(X9Result.Success, x9.LimitBundles(file, X9CharType.Unknown, X9ByteOrder.Unknown, X9ByteOrder.Unknown, false, false));
            var records = X9Maker.Read(x9.DestinationFile);
            // Five items with at most two per bundle give bundles of 2, 2 and 1, read from each 70
            // record's item count at offset 2.
            Assert.Equal(new[] { "0002", "0002", "0001" }, records.Where(r => r.StartsWith("70")).Select(r => r.Substring(2, 4)));
            // The single source bundle numbered 0001 becomes three bundles numbered 0001 to 0003
            // at offset 48 of their 20 records.
            Assert.Equal(new[] { "0001", "0002", "0003" }, records.Where(r => r.StartsWith("20")).Select(r => r.Substring(48, 4)));
            Assert.Equal(X9Result.Success, x9.TestBalance(x9.DestinationFile));
        }

        [Fact]
        public void QualifyFindsBadCharacterAndCorrectionReplacesIt()
        {
            var records = X9Maker.Records(new[] { new long[] { 10, 20 } });
            // records[3] is the first 25 record. Offset 40 lies inside its on-us field (27 to 46),
            // so a control character there makes it the one bad item out of two.
            records[3] = records[3].Substring(0, 40) + "\u0001" + records[3].Substring(41);
            var file = X9Maker.Write(Path.Combine(dir, "bad.x9"), records, ebcdic: false);
            var q = new X9qLib { WorkingDirectory = dir, PickFile = Path.Combine(dir, "bad.pick") };
            Assert.Equal(X9Result.InvalidCharsInSourceFile, q.TestExchangeReadyEx(file, 0, RecordFormat, 0, out var nonConforming, out var report, out var items));
            Assert.Equal((1, 2), (nonConforming, items));
            Assert.Contains("invalid characters", report);
            // the file, then the item's position and its MICR fields as they stand (aux on-us, routing, on-us, amount)
            var check = records[3];
            // The substrings cut the 25 record at the widths X9Maker writes, so the on-us part
            // still holds the control character.
            Assert.Equal(new[] { file, string.Join(",", "1,1,1", check.Substring(2, 15), check.Substring(18, 9), check.Substring(27, 20), check.Substring(47, 10)) }, File.ReadAllLines(q.PickFile));

            q.DestinationFile = Path.Combine(dir, "fixed.x9");
            Assert.Equal(X9Result.InvalidCharsInSourceFile, q.BadCharCorrection(file));
            // Although the result code repeats the finding, DestinationFile is written with an
            // asterisk in place of the control character.
            Assert.Equal('*', X9Maker.Read(q.DestinationFile, ebcdic: false)[3][40]);
            q.PickFile = "";
            Assert.Equal(X9Result.Success, q.TestExchangeReadyEx(q.DestinationFile, 0, RecordFormat, 0, out nonConforming, out _, out _));
            Assert.Equal(0, nonConforming);
        }

        [Fact]
        public void QualifyReportsRecordOutOfOrder()
        {
            var records = X9Maker.Records(new[] { new long[] { 10 } });
            // Index 2 is the 20 bundle header, so the 25 record now comes straight after the 10
            // record.
            records.RemoveAt(2);
            var file = X9Maker.Write(Path.Combine(dir, "order.x9"), records);
            var q = new X9qLib { WorkingDirectory = dir };
            Assert.Equal(X9Result.NonConforming, q.TestExchangeReadyEx(file, 0, RecordFormat, 0, out var nonConforming, out var report, out _));
            Assert.Contains("item record 25 after 10", report);
        }

        [Fact]
        public void LicenceIsFreeVersionAndNotLicensed()
        {
            var x9 = Lib();
            // The overload with an X9LicenseInfo out gives LicenseRequired, while the
            // string-and-bits overload succeeds with Free Version and no bits set.
            Assert.Equal(X9Result.LicenseRequired, x9.GetLicenseInfo(out X9LicenseInfo _));
            Assert.Equal(X9Result.Success, x9.GetLicenseInfo(out string expires, out uint bits));
            Assert.Equal(("Free Version", 0u), (expires, bits));
            Assert.Equal(X9Result.Success, x9.GetLicenseAvailability(LicProductCode.Ax9Lib, out var availability, out _));
            Assert.Equal(LicAvailability.NotAvailable, availability);
            // UsersAvailable fails with SystemIsNotLicensed, in line with the NotAvailable
            // availability above.
            Assert.Equal(X9Result.SystemIsNotLicensed, x9.UsersAvailable(out _, out _));
        }
    }
}
