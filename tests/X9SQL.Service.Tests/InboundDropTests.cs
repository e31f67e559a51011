/*
 * Drops the same generated file twice under one name into the inbound watch folder. It then checks
 * that the watcher and the pre-load worker, both created by type name through Service, handle both
 * drops.
 */
using System;
using System.IO;
using MelsaRia.X9SQL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class InboundDropTests
    {
        /// <summary>
        /// A file dropped under the name of one already pre-loaded (moved out of the watch folder) is pre-loaded
        /// too: it leaves the folder and its load task is queued.
        /// </summary>
        [Fact]
        public void FileDroppedAgainUnderTheSameNameIsPreLoaded()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            // Ticks make the name unique for each run.
            string name = "s1again_" + DateTime.Now.Ticks + ".937";
            string source = MelsaRia.IRDPrint.Tests.X937Maker.Write(Service.Folder("s1again"));
            // This count is the baseline that the queue waits below compare against.
            long queued = Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload"));
            object watcher = Service.Create("X9FileWorker");
            object worker = Service.Create("PreFileLoadTaskWorker");
            Assert.True((bool)Service.Call(watcher, "InitializeWatchDirectories"));
            Service.Call(worker, "Start", 1);
            try
            {
                string dropped = Path.Combine(ServiceSettings.m_strInboundX937WatchDir, name);
                // The second copy reuses the name of a file that the first pass has already moved
                // out of the folder.
                for (int n = 1; n <= 2; n++)
                {
                    File.Copy(source, dropped);
                    Assert.True(Service.WaitFor(() => !File.Exists(dropped)));
                    // Each pass must raise the queue to at least the baseline plus n; using >=
                    // tolerates extra rows.
                    Assert.True(Service.WaitFor(() => Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload")) >= queued + n));
                }
            }
            finally
            {
                // Releasing the watch and stopping the worker in finally keeps them from handling
                // later tests' files.
                Service.Call(watcher, "ReleaseWatchDirectories");
                Service.Call(worker, "Stop");
            }
        }
    }
}
