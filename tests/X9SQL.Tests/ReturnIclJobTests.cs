/*
 * Checks that the return ICL job keeps each item's own return reason. It loads a file with two
 * forward items and marks each for return with reason A or B. Each item gets an internal 28
 * addendum before the job runs. The job's non-public static method is then called through
 * reflection, and each item's internal 28 must hold the reason given to that item.
 */
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using System;
using System.Collections.Generic;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The return ICL job (X9Return) on forward items marked for return with different reasons.</summary>
    public class ReturnIclJobTests
    {
        public ReturnIclJobTests() { Db.Init(); }

        [Fact]
        public void EachReturnedItemKeepsItsOwnReturnReason()
        {
            // Two fresh sequence numbers, one per item. The last eight digits of the first one
            // become part of the file's header values.
            string s1 = LoadTests.NewSeq(), s2 = LoadTests.NewSeq();
            var f = LoadTests.Load(X9FileGen.WriteFile(LoadTests.Dir, "rsn" + s1 + ".icl", X9FileGen.File(s1.Substring(s1.Length - 8), false, (s1, 1500), (s2, 2500))));
            Assert.Equal(ResultCode.Success, f.LastOperationResult);
            var conn = new ConnectionInfo(Db.Conn);
            Db.Scalar("UPDATE _X937_25_Item SET ItemStatus = 0 WHERE ItemStatus IN (1, 4)"); // other tests' items marked (or invalid) for return
            var ids = new List<long>();
            foreach (var (seq, reason) in new[] { (s1, 'A'), (s2, 'B') })
            {
                var id = Convert.ToInt64(Db.Scalar("SELECT ItemID FROM _X937_25_Item WHERE SequenceNum = @p0", seq));
                Db.Scalar("INSERT INTO _X937_28_AddendumC (ItemID, AddendRecordNum, EndorsingRoutingNum, EndorsingBankDt, EndorsingSeqNum, TruncationIndicator, EndorsingConversionIndicator, EndorsingCorrectionIndicator, IsInternal) " +
                          "VALUES (@p0, 2, '123456780', @p1, @p2, 'Y', '2', '0', @p3)", id, DateTime.Today, seq, true); // the internal 28 that carries the return reason
                // RequireNoReservation lets the status and reason update go ahead with no
                // reservation on the item.
                X9Update.UpdateItem(conn, new ItemUpdateInfo { ItemIdentifier = new ItemIdentifier(EItemType.ForwardItem, id), ItemStatus = EItemStatus.MarkedForReturn, MarkedForReturnReason = reason, Reservation = EReservation.RequireNoReservation });
                ids.Add(id);
            }

            var o = new ExportOptions { CreateDateTime = DateTime.Now, GeneratingReturn = true, DaysAgo = -1, StartDate = DateTime.Today.AddDays(-1), EndDate = DateTime.Today.AddDays(1), WorkFolder = LoadTests.Dir, CompletedFolder = LoadTests.Dir };
            // The values match the job method's parameters in order and are passed to Invoke as
            // one array.
            var args = new object[] { conn, o, new DBLogger("Return reason test"), true, null };
            // The method is static and non-public on a type found by name in the export assembly.
            // A null from GetType or GetMethod fails the test with an exception, and so does any
            // exception the job throws.
            var fileID = (long)typeof(X9Export).Assembly.GetType("MelsaRia.X9SQL.X9Return").GetMethod("GenerateReturnICLFileInDB", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).Invoke(null, args);

            Assert.True(fileID > 0);
            // ids[0] belongs to s1, which was marked with reason 'A', and ids[1] to s2 with reason
            // 'B'.
            Assert.Equal("A", Db.Scalar("SELECT ReturnReason FROM _X937_28_AddendumC WHERE ItemID = @p0 AND IsInternal = 1", ids[0]));
            Assert.Equal("B", Db.Scalar("SELECT ReturnReason FROM _X937_28_AddendumC WHERE ItemID = @p0 AND IsInternal = 1", ids[1]));
        }
    }
}
