using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Query;
using System.Linq;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>A loaded item's account and check number, parsed from its on-us and aux on-us (X9Micr through X9Lib.ParseAccount).</summary>
    public class AccountParseTests
    {
        public AccountParseTests() { Db.Init(); }

        [Fact]
        public void LoadedItemsKeepAccountAndCheckNumberAndAreFoundByThem()
        {
            string s1 = LoadTests.NewSeq(), s2 = LoadTests.NewSeq();
            var recs = X9FileGen.File(s1.Substring(s1.Length - 8), false, (s1, 700), (s2, 800));
            // the second check is a business check: on-us "account/transcode", the check number in the aux on-us
            recs[recs.FindLastIndex(r => r is X937Record25)] = X9FileGen.Rec("25", "@AuxOnUs", "4321", "@RoutingNum", X9FileGen.Rt, "@CheckDigit", "0",
                "@OnUs", "777-88/12", "@ItemAmt", "800", "@SequenceNum", s2, "@DocTypeIndicator", "G", "@BOFDIndicator", "Y", "@RecAddendumCount", "1", "@ArchiveTypeIndicator", "B");
            var f = LoadTests.Load(X9FileGen.WriteFile(LoadTests.Dir, "acct" + s1 + ".icl", recs));
            Assert.True(f.LastOperationResult == ResultCode.Success, f.ErrorMessage);

            Assert.Equal(("5555", s1), ((string)Db.Scalar("SELECT AccountNum FROM _X937_25_Item WHERE SequenceNum = @p0", s1), (string)Db.Scalar("SELECT CheckNum FROM _X937_25_Item WHERE SequenceNum = @p0", s1)));
            Assert.Equal(("777-88", "4321"), ((string)Db.Scalar("SELECT AccountNum FROM _X937_25_Item WHERE SequenceNum = @p0", s2), (string)Db.Scalar("SELECT CheckNum FROM _X937_25_Item WHERE SequenceNum = @p0", s2)));

            // the find page's criteria: the account by its ending, the check number as a number
            var q = new X9Query(Db.Conn);
            var inFile = new ItemDetailCriteria(EItemDetailField.FileID, f.FileID.ToString());
            var byAccount = q.GetItemDetailP(new QueryOptions(), new[] { inFile, new ItemDetailCriteria(EItemDetailField.AccountNum, "88", EFieldCompareMethod.Right, EFieldOrder.NoOrder) }.ToList(), null, EItemType.ForwardItem);
            Assert.Equal(s2, byAccount.Single().SequenceNum);
            var byCheck = q.GetItemDetailP(new QueryOptions(), new[] { inFile, new ItemDetailCriteria(EItemDetailField.CheckNum, s1, s1, EFieldCompareMethod.Numeric, EFieldOrder.NoOrder) }.ToList(), null, EItemType.ForwardItem);
            Assert.Equal(s1, byCheck.Single().SequenceNum);
        }
    }
}
