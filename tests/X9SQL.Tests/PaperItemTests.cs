/*
 * Checks that a preliminary forward paper item added through the client keeps its amount. It
 * builds the item with a fresh sequence number, adds it, and reads ItemAmt back from the forward
 * item table using the returned identifier.
 */
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using System;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>Manual paper capture (ElleDexClient): a preliminary forward item stored in today's paper file.</summary>
    public class PaperItemTests
    {
        public PaperItemTests() { Db.Init(); }

        [Fact]
        public void PreliminaryPaperItemKeepsItsAmount()
        {
            var seq = LoadTests.NewSeq();
            // The same fresh sequence number appears in the on-us field and the endorsing sequence
            // number, so the item is distinct from items other tests add.
            var info = new PaperItemInfo { IsReturn = false, ItemAmount = 12.50m, RoutingNum = X9FileGen.Rt9, OnUs = "5555/" + seq, EndoringSeqNum = seq };
            Assert.True(ElleDexClient.AddPeliminaryPaperItem(info, out ItemIdentifier iid));
            Assert.Equal(12.50m, Convert.ToDecimal(Db.Scalar("SELECT ItemAmt FROM _X937_25_Item WHERE ItemID = @p0", iid.ForwardItemIDAsNeg1)));
        }
    }
}
