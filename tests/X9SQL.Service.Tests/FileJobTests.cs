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
            string folder = Service.Folder("s3");
            string file = Path.Combine(folder, "s3_" + DateTime.Now.Ticks + ".937");
            File.Move(MelsaRia.IRDPrint.Tests.X937Maker.Write(folder), file);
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
            Assert.Equal(2L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_25_Item i JOIN _X937_20_Bundle b ON b.BundleID = i.BundleID JOIN _X937_10_CashLetter c ON c.CLID = b.CLID WHERE c.FileID = @p0", icl.FileID)));
        }
    }
}
