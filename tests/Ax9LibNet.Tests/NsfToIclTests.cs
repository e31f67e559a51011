/*
 * Runs the NSF-to-ICL converter over a two-item deposit and checks the output with X9Lib and
 * X9Maker.Read. The output must balance, carry a 61 credit for the sum of the items and hold two
 * 52 records. Every 20 record must also carry the routing set as R20F10_ReturnRouting.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System;
using System.IO;
using System.Linq;
using MelsaRia.Icl;
using MelsaRia.Tools;
using MelsaRia.X9Lib;
using Xunit;

namespace Ax9LibNet.Tests
{
    public class NsfToIclTests : IDisposable
    {
        readonly string dir = X9Maker.Folder();

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// Builds one comma-separated item line. The amount is zero-padded to ten digits (1500
        /// gives 0000001500), and the last field is 700 plus n as fifteen digits, so the two items
        /// get 701 and 702.
        /// </summary>
        static string Item(int n, long amount) =>
            string.Join(",", n, "072000018", "", 0, 0, "", 0, 0, amount.ToString("0000000000"), "4455/", "", "", "G", " ", "1", "Y", " ", " ",
                "20240102", "B1", "CL1", "20240102", X9Maker.Origin, X9Maker.Dest, "01", "01", "", (700 + n).ToString("000000000000000"));

        [Fact]
        public void CreateIclFileBuildsABalancedIclWithTheCredit()
        {
            var config = Path.Combine(dir, "config");
            Directory.CreateDirectory(config);
            // Two blank white 240 by 100 TIFFs are written into the config folder before the
            // converter runs.
            foreach (var name in new[] { "front61.tif", "back61.tif" })
                using (var bmp = new Bitmap(240, 100))
                {
                    using (var g = Graphics.FromImage(bmp)) g.Clear(Color.White);
                    bmp.Save(Path.Combine(config, name), ImageFormat.Tiff);
                }
            var nsf = Path.Combine(dir, "deposit.nsf");
            File.WriteAllLines(nsf, new[] { "deposit,,0,0", Item(1, 1500), Item(2, 2500) });
            var settings = new IclSettings { WorkFolder = Path.Combine(dir, "work"), ConfigFolder = config, Log = new FileLogger(dir), FileWaitBetweenRetriesMs = 10 };
            var icl = Path.Combine(dir, "out.icl");

            var result = new NsfToICL(new IclFormat { CreditAccount = "55555", R20F10_ReturnRouting = X9Maker.Origin }, nsf, icl, settings).CreateICLFile();

            // The converter reports Ok, while the balance check below reports Success.
            Assert.Equal(X9Result.Ok, result);
            Assert.Equal(X9Result.Success, new X9Lib { WorkingDirectory = dir }.TestBalance(icl));
            var records = X9Maker.Read(icl, ebcdic: false);
            var credit = records.Single(r => r.StartsWith("61"));
            // 1500 plus 2500 gives 4000, read from the credit's ten-character field at offset 47.
            Assert.Equal("0000004000", credit.Substring(47, 10));
            Assert.Equal(2, records.Count(r => r.StartsWith("52")));
            Assert.Equal("T", records[0].Substring(4, 1));
            // In X9Maker's own 20 records offset 54 holds Dest; here it must hold Origin, the
            // value given as R20F10_ReturnRouting.
            Assert.All(records.Where(r => r.StartsWith("20")), r => Assert.Equal(X9Maker.Origin, r.Substring(54, 9)));
        }
    }
}
