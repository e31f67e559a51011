using System;
using System.IO;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class FileJobTests
    {
        /// <summary>An ICL dropped into the watch folder is picked up and pre-loaded into a load task.</summary>
        [Fact]
        public void DroppedIclIsPreLoadedIntoALoadTask()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            string source = MelsaRia.IRDPrint.Tests.X937Maker.Write(Service.Folder("s1"));
            long queued = Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload"));
            object watcher = Service.Create("X9FileWorker");
            object worker = Service.Create("PreFileLoadTaskWorker");
            Assert.True((bool)Service.Call(watcher, "InitializeWatchDirectories"));
            int tries = X9Settings.CompleteFileTries;
            X9Settings.CompleteFileTries = 10; // the worker's wait for a file it cannot open ends within the test's (Stop joins it)
            Service.Call(worker, "Start", 1);
            try
            {
                string dropped = Path.Combine(ServiceSettings.m_strInboundX937WatchDir, "s1_" + DateTime.Now.Ticks + ".937");
                File.Copy(source, dropped);
                Assert.True(Service.WaitFor(() => !File.Exists(dropped)));
                Assert.True(Service.WaitFor(() => Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _taskqueue_fileload")) > queued));
                // this mode does not route: the check list's routing step does not wait
                Assert.Equal((int)ECheckListStatus.DoNotRun, Service.Scalar("SELECT RoutingPass FROM _FileCheckList WHERE ReceivedFileName = @p0", Path.GetFileName(dropped)));
            }
            finally
            {
                Service.Call(watcher, "ReleaseWatchDirectories");
                Service.Call(worker, "Stop");
                X9Settings.CompleteFileTries = tries;
            }
        }

        /// <summary>
        /// The FileLoad worker's load, entered behind X9Loader's licence check (what LoadFileToDB runs
        /// after it, with the worker's load options), stores the ICL's file and items.
        /// </summary>
        [Fact]
        public void FileLoadStoresTheIcl()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            X9File icl = Load("s3");
            Assert.Equal(2L, Convert.ToInt64(Service.Scalar("SELECT COUNT(*) FROM _X937_25_Item i JOIN _X937_20_Bundle b ON b.BundleID = i.BundleID JOIN _X937_10_CashLetter c ON c.CLID = b.CLID WHERE c.FileID = @p0", icl.FileID)));
        }

        /// <summary>
        /// In routing mode, after the FileLoad worker's load, the worker writes the duplicate report (ExportItemDuplicates); an item
        /// loaded again lists its original. The files are deleted and the X9 Returns mode put back after.
        /// </summary>
        [Fact]
        public void DuplicateReportIsWrittenAfterALoadInRoutingMode()
        {
            WithDuplicateChecks(ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards, "s3dup", (seq, folder, ids) =>
            {
                foreach (string cl in new[] { "A", "B" })
                    ids.Add(LoadFile(X9SQL.Tests.X9FileGen.WriteFile(folder, cl + seq + ".icl", X9SQL.Tests.X9FileGen.File(cl + seq.Substring(seq.Length - 7), false, (seq, 4200)))).FileID);
                string report = Path.Combine(folder, "B" + seq + "_DUP_.xml");
                new MelsaRia.X9SQL.Export.X9Export(X9Settings.ConnectionString).ExportItemDuplicates(report, ids[1]);
                Assert.Contains("<OriginalItem", File.ReadAllText(report));
            });
        }

        /// <summary>
        /// The FileLoad worker's load with the duplicate-item checks on, then the duplicates page's count (X9Wrapper.DuplicatesListCount) of the
        /// second file, its cash letter and its bundle: the pairs the duplicate list shows, the item loaded again with its
        /// original and with itself (the MICR pairs: the load flags no image duplicates).
        /// </summary>
        [Fact]
        public void DuplicateCountIsThePairsListedAfterALoad()
        {
            WithDuplicateChecks(ESystemMode.X9Returns_InForwards_OutReturns, "s3dupcount", (seq, folder, ids) =>
            {
                ids.Add(LoadFile(X9SQL.Tests.X9FileGen.WriteFile(folder, "A" + seq + ".icl", X9SQL.Tests.X9FileGen.File("A" + seq.Substring(8), false, (seq, 4200)))).FileID);
                ids.Add(LoadFile(X9SQL.Tests.X9FileGen.WriteFile(folder, "B" + seq + ".icl", X9SQL.Tests.X9FileGen.File("B" + seq.Substring(8), false, (seq, 4200), ("9" + seq.Substring(1), 4300)))).FileID);
                long clid = Convert.ToInt64(Service.Scalar("SELECT CLID FROM _X937_10_CashLetter WHERE FileID = @p0", ids[1]));
                long bundle = Convert.ToInt64(Service.Scalar("SELECT BundleID FROM _X937_20_Bundle WHERE CLID = @p0", clid));
                var q = new MelsaRia.X9SQL.Query.X9Query(X9Settings.ConnectionString);
                foreach (var (by, id) in new[] { (EByID.FileID, ids[1]), (EByID.CLID, clid), (EByID.BundleID, bundle) })
                {
                    Assert.Equal(2, q.GetDuplicateItemDetail(new MelsaRia.X9SQL.Query.QueryOptions(), by, id, false, null).Count);
                    Assert.Equal(2L, q.CountDuplicateItemDetail(new MelsaRia.X9SQL.Query.QueryOptions(), by, id, null));
                }
            });
        }

        /// <summary>
        /// Runs a test in the given mode with the duplicate-item checks on (a fresh folder and a time stamp for its files,
        /// the ids of the files it loads); then puts the checks back, deletes the files and goes back to X9 Returns mode.
        /// </summary>
        private static void WithDuplicateChecks(ESystemMode mode, string name, Action<string, string, System.Collections.Generic.List<long>> test)
        {
            Service.Setup(mode);
            string seq = DateTime.Now.ToString("yyMMddHHmmssfff"), folder = Service.Folder(name);
            var o = ServiceSettings.m_LoadOptions;
            bool items = o.CheckForDuplicateItems, micr = o.CheckForDuplicateMicr;
            o.CheckForDuplicateItems = o.CheckForDuplicateMicr = true;
            var ids = new System.Collections.Generic.List<long>();
            try
            {
                test(seq, folder, ids);
            }
            finally
            {
                o.CheckForDuplicateItems = items;
                o.CheckForDuplicateMicr = micr;
                ids.ForEach(id => MelsaRia.X9SQL.Maintain.X9Maintain.DeleteFile(new ConnectionInfo(X9Settings.ConnectionString), id, true));
                Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            }
        }

        /// <summary>The FileLoad worker's load (behind X9Loader's licence check) of a two-item ICL written in a fresh folder.</summary>
        internal static X9File Load(string name)
        {
            string folder = Service.Folder(name);
            string file = Path.Combine(folder, name + "_" + DateTime.Now.Ticks + ".937");
            File.Move(MelsaRia.IRDPrint.Tests.X937Maker.Write(folder), file);
            return LoadFile(file);
        }

        /// <summary>The load behind the check, then the account numbers' removal the worker runs after a load.</summary>
        internal static X9File LoadFile(string file, long fileRef = 0)
        {
            // A creation time of its own (record 01, bytes 35-38), so the duplicate-file check sees a new file.
            byte[] bytes = File.ReadAllBytes(file);
            var rnd = new Random();
            System.Text.Encoding.ASCII.GetBytes(string.Format("{0:00}{1:00}", rnd.Next(24), rnd.Next(60))).CopyTo(bytes, 35);
            File.WriteAllBytes(file, bytes);
            var o = ServiceSettings.m_LoadOptions;
            o.SourceFileName = file;
            o.ChannelID = 1;
            o.FileRef = fileRef;
            o.ReturnDepositMode = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
            var icl = new X9File(new ConnectionInfo(X9Settings.ConnectionString))
            {
                FinalFileRestingDirectory = o.FinalFileRestingDirectory,
                FileName = file,
                FileRef = o.FileRef,
            };
            Assert.True((bool)Service.Call(icl, "ProcessChannelInFileName", o));
            Assert.Equal(ResultCode.Success, Service.Call(icl, "LoadFileToDB", o));
            Assert.True(MelsaRia.X9SQL.Import.X9Loader.RemoveAccountNums(o, file));
            return icl;
        }

        /// <summary>
        /// The scheduler's return-ICL task is received by the export worker and handed to X9Export, which stops at
        /// its licence check (the return file built behind the check is X9SQL.Tests' ReturnTests).
        /// </summary>
        [Fact]
        public void ExportWorkerRunsTheReturnIclTask()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            DateTime since = DateTime.Now.AddSeconds(-1);
            var worker = new ExportTaskWorker { ExportOptions = ServiceSettings.ExportOptions };
            new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueGenerateReturnICLFile();
            worker.Start(1);
            try
            {
                Assert.True(Service.WaitFor(() => Service.Logged("Received Generate Return ICL File", since)));
                Assert.True(Service.WaitFor(() => Service.Logged("The current MelsaRia license does not include AMPSQL.", since)));
            }
            finally
            {
                worker.Stop();
            }
        }
    }
}
