using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Query;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The item query the web's item pages use (X9Query.GetItemDetailP), in the MultiSuspect system mode.</summary>
    public class MultiSuspectItemTests
    {
        public MultiSuspectItemTests() { Db.Init(); }

        /// <summary>
        /// A loaded file whose second item the TIFF pass picked (cash letter 1, bundle 1, item 2) gets its suspect imported
        /// as the suspect worker imports it; the item query with all fields, filtered on the IQA suspect status waiting
        /// for review (the browse page's scanning errors), finds that item alone.
        /// </summary>
        [Fact]
        public void ItemQueryFindsAnImportedSuspect()
        {
            string s1 = LoadTests.NewSeq(), s2 = LoadTests.NewSeq();
            string path = X9FileGen.WriteFile(LoadTests.Dir, "susp" + s1 + ".icl", X9FileGen.File(s1.Substring(s1.Length - 8), false, (s1, 1250), (s2, 4000)));
            // loaded as X9Loader does after its licence check, with the file reference the suspect passes name
            var f = new X9File(new ConnectionInfo(Db.Conn)) { FileName = path, ChannelID = 1, FileRef = long.Parse(s1) };
            Assert.Equal(ResultCode.Success, typeof(X9File).GetMethod("LoadFileToDB", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { new LoadOptions { SourceFileName = path } }));
            string pickList = Path.Combine(LoadTests.Dir, "susp" + s1 + ".txt");
            File.WriteAllText(pickList, $"1,1,2,,{X9FileGen.Rt},5555/,4000\r\n");

            var mode = Convert.ToInt32(Db.Scalar("SELECT SystemMode FROM _DBVersion"));
            Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0", (int)ESystemMode.MultiSuspect);
            X9Settings.LoadSettingsFromDb();
            try
            {
                Assert.Equal(ResultCode.Success, new X9Suspect(Db.Conn).ImportSuspects(pickList, null, f.FileRef, EValidationMode.Tiff));
                var items = new X9Query(Db.Conn).GetItemDetailP(new QueryOptions(), new[] {
                    new ItemDetailCriteria(EItemDetailField.FileID, f.FileID.ToString()),
                    new ItemDetailCriteria(EItemDetailField.IqaSuspectStatus, ((int)ESuspectStatus.WaitingForReview).ToString()) }.ToList(), null, EItemType.ForwardItem);
                Assert.Equal(s2, Assert.Single(items).SequenceNum);
            }
            finally
            {
                Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0", mode);
                X9Settings.LoadSettingsFromDb();
            }
        }

        /// <summary>Of a file's two imported suspects, the one already accepted is not reserved for review with the All type.</summary>
        [Fact]
        public void ReviewWithAllTypesReservesOnlyWaitingSuspects()
        {
            string s1 = LoadTests.NewSeq(), s2 = LoadTests.NewSeq();
            string path = X9FileGen.WriteFile(LoadTests.Dir, "rsv" + s1 + ".icl", X9FileGen.File(s1.Substring(s1.Length - 8), false, (s1, 1250), (s2, 4000)));
            var f = new X9File(new ConnectionInfo(Db.Conn)) { FileName = path, ChannelID = 1, FileRef = long.Parse(s1) };
            Assert.Equal(ResultCode.Success, typeof(X9File).GetMethod("LoadFileToDB", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { new LoadOptions { SourceFileName = path } }));
            string pickList = Path.Combine(LoadTests.Dir, "rsv" + s1 + ".txt");
            File.WriteAllText(pickList, $"1,1,1,,{X9FileGen.Rt},5555/,1250\r\n1,1,2,,{X9FileGen.Rt},5555/,4000\r\n");

            var mode = Convert.ToInt32(Db.Scalar("SELECT SystemMode FROM _DBVersion"));
            Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0", (int)ESystemMode.MultiSuspect);
            X9Settings.LoadSettingsFromDb();
            try
            {
                var x9s = new X9Suspect(Db.Conn);
                Assert.Equal(ResultCode.Success, x9s.ImportSuspects(pickList, null, f.FileRef, EValidationMode.Tiff));
                var accepted = (long?)Convert.ToInt64(Db.Scalar("SELECT ItemID FROM _X937_25_Item WHERE SequenceNum = @p0", s1));
                Db.Scalar("UPDATE _ItemSuspect SET SuspectStatus = @p0 WHERE ItemID = @p1", (int)ESuspectStatus.Accept, accepted);
                var ids = x9s.GetNextItemForReview(0, null, ESuspectType.All, 100000).Select(i => i.ItemID).ToList();
                Assert.Contains((long?)Convert.ToInt64(Db.Scalar("SELECT ItemID FROM _X937_25_Item WHERE SequenceNum = @p0", s2)), ids);
                Assert.DoesNotContain(accepted, ids);
            }
            finally
            {
                Db.Scalar("UPDATE _DBVersion SET SystemMode = @p0", mode);
                X9Settings.LoadSettingsFromDb();
            }
        }

        /// <summary>Of two files with a suspect waiting each, the review of the first file takes that file's suspect alone.</summary>
        [Fact]
        public void ReviewOfOneFileTakesOnlyItsSuspects()
        {
            var files = new long[2];
            var x9s = new X9Suspect(Db.Conn);
            for (int n = 0; n < 2; n++)
            {
                string s1 = LoadTests.NewSeq(), s2 = LoadTests.NewSeq();
                string path = X9FileGen.WriteFile(LoadTests.Dir, "rvf" + s1 + ".icl", X9FileGen.File(s1.Substring(s1.Length - 8), false, (s1, 1250), (s2, 4000)));
                var f = new X9File(new ConnectionInfo(Db.Conn)) { FileName = path, ChannelID = 1, FileRef = long.Parse(s1) };
                Assert.Equal(ResultCode.Success, typeof(X9File).GetMethod("LoadFileToDB", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { new LoadOptions { SourceFileName = path } }));
                string pickList = Path.Combine(LoadTests.Dir, "rvf" + s1 + ".txt");
                File.WriteAllText(pickList, $"1,1,2,,{X9FileGen.Rt},5555/,4000\r\n");
                Assert.Equal(ResultCode.Success, x9s.ImportSuspects(pickList, null, f.FileRef, EValidationMode.Tiff));
                files[n] = f.FileID;
            }
            var items = x9s.GetNextItemForReview(0, files[0], ESuspectType.Iqa, 100000);
            Assert.Equal(files[0], Assert.Single(items).FileID);
        }
    }
}
