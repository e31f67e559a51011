using System;
using System.IO;
using MelsaRia.X9SQL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class PreLoadChannelTests
    {
        /// <summary>
        /// A load that meets a new sequence prefix adds a channel without a key pattern; a file whose name has four
        /// dot-separated parts (the fourth names the channel) is then still pre-loaded on the default channel: its
        /// check-list row is written and its load task queued.
        /// </summary>
        [Fact]
        public void FourPartNameIsPreLoadedBesideAChannelWithoutKeyPattern()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            Assert.NotEqual(1, X9Settings.GetChannelIDWithSequenceNum("987654321"));
            string name = "s1c." + DateTime.Now.Ticks + ".937.NOSUCH";
            string source = MelsaRia.IRDPrint.Tests.X937Maker.Write(Service.Folder("s1c"));
            long queued = Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload"));
            object watcher = Service.Create("X9FileWorker");
            object worker = Service.Create("PreFileLoadTaskWorker");
            Assert.True((bool)Service.Call(watcher, "InitializeWatchDirectories"));
            Service.Call(worker, "Start", 1);
            try
            {
                File.Copy(source, Path.Combine(ServiceSettings.m_strInboundX937WatchDir, name));
                Assert.True(Service.WaitFor(() => Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _FileCheckList WHERE ReceivedFileName = @p0", name)) == 1));
                Assert.True(Service.WaitFor(() => Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload")) > queued));
            }
            finally
            {
                Service.Call(watcher, "ReleaseWatchDirectories");
                Service.Call(worker, "Stop");
            }
        }
    }
}
