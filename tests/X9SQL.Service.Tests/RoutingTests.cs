using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using MelsaRia.X9SQL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class RoutingTests
    {
        /// <summary>
        /// The routing worker routes a loaded return whose account was entered by hand, looking the account up in the
        /// core-banking SOA (the stand-in): the member's accounts and access number are stored with the item, which has no
        /// clearing history and so goes to the unmatched queue. A later pass, with nothing left to route, completes the
        /// file's routing step on its check list.
        /// </summary>
        [Fact]
        public void RoutingWorkerRoutesAReturnWithTheSoa()
        {
            Service.Setup(ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards);
            string seq = DateTime.Now.ToString("yyMMddHHmmssfff");
            string file = X9SQL.Tests.X9FileGen.WriteFile(Service.Folder("s8"), "s8_" + seq + ".icl", X9SQL.Tests.X9FileGen.File(seq.Substring(seq.Length - 8), true, (seq, 4200)));
            long fileRef = long.Parse(seq);
            new MelsaRia.X9SQL.Query.X9Query(X9Settings.ConnectionString).UpdateFileCheckList(new MelsaRia.X9SQL.Query.FileCheckList
                { FileRef = fileRef, ReceivedFileName = Path.GetFileName(file), DatabaseLoad = ECheckListStatus.Success, RoutingPass = ECheckListStatus.WaitingToRun });
            Assert.Equal(ResultCode.Success, FileJobTests.LoadFile(file, fileRef).LastOperationResult);
            long id = Convert.ToInt64(Service.Scalar("SELECT ReturnItemID FROM _X937_31_ReturnItem WHERE SequenceNum = @p0", seq));
            X9Update.UpdateItem(new ConnectionInfo(X9Settings.ConnectionString), new ItemUpdateInfo
            {
                ItemIdentifier = new ItemIdentifier(EItemType.ReturnItem, id),
                MatchAccountNum = "1234567890",
                MatchType = EMatchType.ManualMatchAccountManuallyEntered,
                ItemStatus = EItemStatus.Unmatched,
                Reservation = EReservation.RequireNoReservation,
            });
            Service.Scalar("UPDATE _X937_31_ReturnItem SET ReturnRef = ReturnItemID + 5000 WHERE ReturnItemID = @p0", id); // its return reference (RRN)
            X9ServerGlobals.AccountingServiceConfig = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOA_Dll_Blast_Config.config");
            X9Settings.EnableSOA = true;
            // Mono's SOAP client swaps in System.Web's configuration system (no app.config for later tests): put it back.
            FieldInfo config = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static);
            object system = config.GetValue(null);
            try
            {
                object worker = Service.Create("RoutingWorker");
                Service.Call(worker, "DoWork");
                Assert.Equal(3L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _ItemMemberAccount WHERE ReturnItemID = @p0", id)));
                Assert.Equal("700100", Service.Scalar("SELECT AccessNumber FROM _ItemAccount WHERE ReturnItemID = @p0", id));
                Assert.Equal(X9Settings.RoutingRules.UnmatchedItemCategoryID, Convert.ToInt32(Service.Scalar("SELECT ItemCategoryID FROM _X937_31_ReturnItem WHERE ReturnItemID = @p0", id)));
                Assert.True(Service.WaitFor(() => Service.Call(worker, "DoWork") is bool && (int)Service.Scalar("SELECT RoutingPass FROM _FileCheckList WHERE FileRef = @p0", fileRef) == (int)ECheckListStatus.Success));
            }
            finally
            {
                X9Settings.EnableSOA = false;
                config.SetValue(null, system);
                Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            }
        }

        /// <summary>
        /// The routing worker routes two returns that the load matched to one forward item (its deposit account in
        /// record 26). Each one's clearing history holds the deposit and both returns: the first counts two returns (Second)
        /// and leaves the Matched Only category's load status for a sub-queue of the business unit that serves that queue
        /// (the shipped settings had none: "Business unit is not found", stuck in Research); the second is the newest row of
        /// its own history with the other return, not a deposit, next: a return duplicate, whose clearing status the routing
        /// leaves Unknown (Unmatched, Research).
        /// </summary>
        [Fact]
        public void RoutingWorkerRoutesMatchedReturnsInTheirQueue()
        {
            RouteMatchedReturns("s9", 2, seq =>
            {
                BusinessUnit unit = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.MatchedOnlyItemCategoryID);
                Assert.Equal(1L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_31_ReturnItem WHERE SequenceNum = @p0 AND MatchType = @p1 AND ItemCategoryID = @p2 AND ItemStatus = @p3 AND ReturnStatus = @p4",
                    seq, (int)EMatchType.MatchedWithFullMicr, X9Settings.RoutingRules.MatchedOnlyItemCategoryID, (int)EItemStatus.Exceptions, (int)EReturnClearingStatus.Second)));
                Assert.Equal(1L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_31_ReturnItem WHERE SequenceNum = @p0 AND IsReturnDuplicate = @p1 AND ItemCategoryID = @p2 AND ItemStatus = @p3",
                    seq, true, X9Settings.RoutingRules.UnmatchedItemCategoryID, (int)EItemStatus.Research)));
                Assert.True(unit != null && unit.SubQueues.Contains((int)EItemStatus.Exceptions));
            });
        }

        /// <summary>
        /// #40: a single return matched to a forward item is routed as a first return: its clearing history holds its own
        /// row besides the deposit's, one return (First), so it is not sent to Unmatched / Research as an unknown history.
        /// </summary>
        [Fact]
        public void RoutingWorkerRoutesASingleMatchedReturnAsFirst()
        {
            RouteMatchedReturns("s9one", 1, seq => Assert.Equal(1L, Convert.ToInt64(Service.Scalar(
                "SELECT COUNT(*) FROM _X937_31_ReturnItem WHERE SequenceNum = @p0 AND ReturnStatus = @p1 AND ItemCategoryID = @p2 AND ItemStatus = @p3",
                seq, (int)EReturnClearingStatus.First, X9Settings.RoutingRules.MatchedOnlyItemCategoryID, (int)EItemStatus.Exceptions))));
        }

        /// <summary>
        /// Loads a forward file of one item with its deposit account in record 26 and a return file returning it the given
        /// number of times, runs the routing worker once and checks the returns (by their sequence number) in routing mode.
        /// </summary>
        private static void RouteMatchedReturns(string name, int returns, Action<string> check)
        {
            Service.Setup(ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards);
            string seq = DateTime.Now.ToString("yyMMddHHmmssfff"), folder = Service.Folder(name);
            var forward = X9SQL.Tests.X9FileGen.File(seq.Substring(seq.Length - 8), false, (seq, 4300));
            forward[forward.FindIndex(r => r.Type == MelsaRia.X9SQL.ICL.X937RecordType.X937Record26)] = X9SQL.Tests.X9FileGen.Rec("26", "@AddendRecordNum", "1",
                "@BOFDRoutingNum", X9SQL.Tests.X9FileGen.Rt9, "@BOFDBusinessDt", X9SQL.Tests.X9FileGen.Day, "@BOFDSeqNum", seq, "@BOFDDepAccntNum", "1234567890");
            FileJobTests.LoadFile(X9SQL.Tests.X9FileGen.WriteFile(folder, name + "f_" + seq + ".icl", forward));
            var items = new (string, long)[returns];
            for (int i = 0; i < returns; i++) items[i] = (seq, 4300);
            FileJobTests.LoadFile(X9SQL.Tests.X9FileGen.WriteFile(folder, name + "r_" + seq + ".icl", X9SQL.Tests.X9FileGen.File(seq.Substring(seq.Length - 7) + "1", true, items)));
            // One routing thread: two would add the returns' new channel (their sequence number's first digits) to the
            // channel cache at once, and the second item's history would fail.
            int threads = ServiceSettings.m_nItemRoutingThreads;
            ServiceSettings.m_nItemRoutingThreads = 1;
            X9ServerGlobals.AccountingServiceConfig = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOA_Dll_Blast_Config.config");
            X9Settings.EnableSOA = true;
            FieldInfo config = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static);
            object system = config.GetValue(null);
            try
            {
                Service.Call(Service.Create("RoutingWorker"), "DoWork");
                check(seq);
            }
            finally
            {
                ServiceSettings.m_nItemRoutingThreads = threads;
                X9Settings.EnableSOA = false;
                config.SetValue(null, system);
                Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            }
        }
    }
}
