using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using System;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>Sequence numbers, item neighbours and business dates of the X9SQL library.</summary>
    public class X9Sql017Tests
    {
        public X9Sql017Tests() { Db.Init(); }

        [Fact]
        public void SequenceNumberEndingInOneLetterWritesThatLetter()
        {
            var t = typeof(X9Settings).Assembly.GetType("MelsaRia.X9SQL.Import.SeqNumGenerator");
            var g = Activator.CreateInstance(t);
            t.GetProperty("Format").SetValue(g, "YYMMDDC");
            t.GetProperty("ID").SetValue(g, 7L);
            var id = (string)t.GetMethod("GenerateID").Invoke(g, null);
            // SeqNumFormatAddLeading0or1 (on by default) turns the lone counter digit into the marker.
            Assert.Equal(DateTime.Now.ToString("yyMMdd") + "1", id);
        }

        [Fact]
        public void AfterBundleItemIsTheFirstItemOfTheNextBundle()
        {
            Db.Scalar("DELETE FROM _X937_01_File WHERE FileID = 9017");
            Db.Scalar("INSERT INTO _X937_01_File (FileID, FileName, RecdDtTm) VALUES (9017, 'b9017.icl', @p0)", DateTime.Now);
            Db.Scalar("INSERT INTO _X937_10_CashLetter (CLID, FileID, BusinessDt) VALUES (9017, 9017, @p0)", DateTime.Today);
            Db.Scalar("INSERT INTO _X937_20_Bundle (BundleID, CLID) VALUES (9017001, 9017), (9017002, 9017)");
            Db.Scalar("INSERT INTO _X937_25_Item (ItemID, BundleID, ItemAmt) VALUES (9017001, 9017001, 10.00), (9017002, 9017002, 20.00)");

            var first = new ItemDetail { ItemID = 9017001 };
            Assert.Equal(9017002L, first.AfterBundleItemID);
            Assert.Equal(20.00m, first.AfterBundleItemAmount);
        }

        [Fact]
        public void LinqBusinessDateRollsAWeekendBackLikeTheLoop()
        {
            var useLinq = X9Settings.UseLINQForBusinessDay;
            try
            {
                X9Settings.UseLINQForBusinessDay = true;
                Assert.Equal(new DateTime(2024, 1, 4), X9Calendar.GetBusinessDate(new DateTime(2024, 1, 6), -1));
            }
            finally
            {
                X9Settings.UseLINQForBusinessDay = useLinq;
            }
        }
    }
}
