using System;
using System.IO;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class FileJobTests
    {
        /// <summary>S1: an ICL dropped into the watch folder is picked up and pre-loaded into a load task.</summary>
        [Fact]
        public void DroppedIclIsPreLoadedIntoALoadTask()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            string source = MelsaRia.IRDPrint.Tests.X937Maker.Write(Service.Folder("s1"));
            long queued = Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload"));
            object watcher = Service.Create("X9FileWorker");
            object worker = Service.Create("PreFileLoadTaskWorker");
            Assert.True((bool)Service.Call(watcher, "InitializeWatchDirectories"));
            Service.Call(worker, "Start", 1);
            try
            {
                string dropped = Path.Combine(ServiceSettings.m_strInboundX937WatchDir, "s1_" + DateTime.Now.Ticks + ".937");
                File.Copy(source, dropped);
                Assert.True(Service.WaitFor(() => !File.Exists(dropped)));
                Assert.True(Service.WaitFor(() => Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload")) > queued));
            }
            finally
            {
                Service.Call(watcher, "ReleaseWatchDirectories");
                Service.Call(worker, "Stop");
            }
        }

        /// <summary>
        /// S3: the FileLoad worker's load, entered behind X9Loader's licence check (what LoadFileToDB runs
        /// after it, with the worker's load options), stores the ICL's file and items.
        /// </summary>
        [Fact]
        public void FileLoadStoresTheIcl()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            X9File icl = Load("s3");
            Assert.Equal(2L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_25_Item i JOIN _X937_20_Bundle b ON b.BundleID = i.BundleID JOIN _X937_10_CashLetter c ON c.CLID = b.CLID WHERE c.FileID = @p0", icl.FileID)));
        }

        /// <summary>S3's load (behind X9Loader's licence check) of a two-item ICL written in a fresh folder.</summary>
        internal static X9File Load(string name)
        {
            string folder = Service.Folder(name);
            string file = Path.Combine(folder, name + "_" + DateTime.Now.Ticks + ".937");
            File.Move(MelsaRia.IRDPrint.Tests.X937Maker.Write(folder), file);
            // A creation time of its own (record 01, bytes 35-38), so the duplicate-file check sees a new file.
            byte[] bytes = File.ReadAllBytes(file);
            var rnd = new Random();
            System.Text.Encoding.ASCII.GetBytes(string.Format("{0:00}{1:00}", rnd.Next(24), rnd.Next(60))).CopyTo(bytes, 35);
            File.WriteAllBytes(file, bytes);
            var o = ServiceSettings.m_LoadOptions;
            o.SourceFileName = file;
            o.ChannelID = 1;
            o.FileRef = 0;
            o.ReturnDepositMode = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
            var icl = new X9File(new ConnectionInfo(X9Settings.ConnectionString))
            {
                FinalFileRestingDirectory = o.FinalFileRestingDirectory,
                FileName = file,
                FileRef = o.FileRef,
            };
            Assert.True((bool)Service.Call(icl, "ProcessChannelInFileName", o));
            Assert.Equal(ResultCode.Success, Service.Call(icl, "LoadFileToDB", o));
            return icl;
        }

        /// <summary>
        /// S6: the export worker's return-ICL task, entered behind X9Export's licence check with the worker's options:
        /// the items marked for return become a return file in the database and are marked returned.
        /// </summary>
        [Fact]
        public void ReturnIclTaskBuildsTheReturnFile()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            X9File icl = Load("s6");
            Service.Scalar("UPDATE _X937_25_Item SET ItemStatus = @p0, MarkedForReturnReason = 'A' WHERE BundleID IN " +
                "(SELECT b.BundleID FROM _X937_20_Bundle b JOIN _X937_10_CashLetter c ON c.CLID = b.CLID WHERE c.FileID = @p1)",
                (int)EItemStatus.MarkedForReturn, icl.FileID);
            var o = new MelsaRia.X9SQL.Export.ExportOptions(ServiceSettings.ExportOptions) { DaysAgo = -1, GeneratingReturn = true, ConvertToECP = false };
            Type x9Return = typeof(X9File).Assembly.GetType("MelsaRia.X9SQL.X9Return");
            var args = new object[] { new ConnectionInfo(X9Settings.ConnectionString), o, new DBLogger("Test"), true, null };
            long returnFileID = (long)x9Return.GetMethod("GenerateReturnICLFileInDB", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).Invoke(null, args);
            Assert.NotEqual(-1L, returnFileID);
            Assert.Equal(2L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_31_ReturnItem r JOIN _X937_20_Bundle b ON b.BundleID = r.BundleID JOIN _X937_10_CashLetter c ON c.CLID = b.CLID WHERE c.FileID = @p0", returnFileID)));
        }
    }
}
