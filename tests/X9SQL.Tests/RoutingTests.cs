using MelsaRia.X9SQL;
using System;
using System.IO;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>Routing a loaded return item by the routing rules (X9Routing.RouteItemSync, as the WCF service calls it).</summary>
    public class RoutingTests
    {
        public RoutingTests() { Db.Init(); }

        [Fact]
        public void UnmatchedReturnIsRoutedToTheUnmatchedQueue()
        {
            // Routing runs in the return-deposit system mode, with the business units of config/BusinessUnits.xml.
            Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0, BusinessUnits = @p1", (int)ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards, File.ReadAllText(Path.Combine(X9Settings.ConfigDir, "BusinessUnits.xml")));
            X9Settings.LoadSettingsFromDb();
            try { Route(); }
            finally
            {
                Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0, BusinessUnits = NULL", (int)ESystemMode.X9Returns_InForwards_OutReturns);
                X9Settings.LoadSettingsFromDb();
            }
        }

        private static void Route()
        {
            var s = LoadTests.NewSeq();
            var f = LoadTests.Load(X9FileGen.WriteFile(LoadTests.Dir, "route" + s + ".icl", X9FileGen.File(s.Substring(s.Length - 8), true, (s, 4200))));
            Assert.Equal(ResultCode.Success, f.LastOperationResult);
            var id = Convert.ToInt64(Db.Scalar("SELECT ReturnItemID FROM _X937_31_ReturnItem WHERE SequenceNum = @p0", s));

            // The core-banking service off line (a configuration without its address): nothing is found there.
            var config = Path.Combine(LoadTests.Dir, "soa.config");
            File.WriteAllText(config, "<configuration><appSettings/></configuration>");
            X9Calendar.GetBusinessDate(DateTime.Now, 0); // the business days, loaded before the service is on
            X9ServerGlobals.AccountingServiceConfig = config;
            X9Settings.EnableSOA = true;
            try
            {
                var r = new X9Routing().RouteItemSync(null, id, false, false);
                Assert.True(ERoutingRule.Unmatched == r.RoutingRule, r.RoutingRule + " " + r.Message);
                Assert.Equal(EItemStatus.Unmatched, r.ItemStatus);
                Assert.Equal(X9Settings.RoutingRules.UnmatchedItemCategoryID, r.ItemCategoryID);
                Assert.Equal((int)EItemStatus.Unmatched, Convert.ToInt32(Db.Scalar("SELECT ItemStatus FROM _X937_31_ReturnItem WHERE ReturnItemID = @p0", id)));
            }
            finally { X9Settings.EnableSOA = false; }
        }
    }
}
