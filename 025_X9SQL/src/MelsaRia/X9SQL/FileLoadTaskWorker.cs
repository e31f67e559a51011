/*
 * Runs tasks from the file-load queue. A "LoadFile" task loads an inbound X9 file into the
 * database, moves the source file to the system archive and records the outcome in the file's
 * checklist. It then writes a duplicate report and sends notifications, and may queue export or
 * image-archive work. A "DailyPurge" task clears expired and incomplete data and then reindexes.
 * LoadFileToDB fills the duplicate XML, stats and error-message fields that LoadFile reads right
 * after it, so the two must run in that order within the same task.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using X9SQL.Service;

namespace MelsaRia.X9SQL
{
    internal class FileLoadTaskWorker : BaseTaskWorker<FileLoadTask>
    {
        /// <summary>
        /// Holds the duplicate report returned by the most recent LoadFileToDB call; LoadFile saves
        /// it to disk when a report path could be built.
        /// </summary>
        private XmlDocument m_oDuplicateXml;

        public FileLoadTaskWorker()
        {
            // X9Query in LoadFile opens against this connection, while the loader, exporters and
            // queues read ServiceSettings directly.
            DBConnection = ServiceSettings.m_strDBConnection;
            TaskQueueType = EQueueType.FileLoad;

            WorkerName = "File Load Worker";
            TaskDescription = "File Load Task";
        }

        protected override FileLoadTask OnGetTask(XElement x)
        {
            return new FileLoadTask { XmlTask = x };
        }

        protected override XElement OnGetElement(FileLoadTask Task)
        {
            return Task.XmlTask;
        }

        protected override bool DoIdleWork()
        {
            // Background block deletion runs whenever the queue has no task to process.
            X9Maintain.BackgroundDeleteBlock();
            return true;
        }

        protected override bool OnDoTaskWork(FileLoadTask Task)
        {
            // Set first so that every message logged for this task, whatever its type, carries the
            // file reference.
            m_Log.FileRef = Task.FileRef;
            // Tasks are dispatched on the TaskType string; an unrecognised type is logged as an
            // error and still counts as handled.
            switch (Task.TaskType)
            {
                case "LoadFile":
                    m_Log.TechyInfo = Path.GetFileName(Task.FileName);
                    m_Log.Subject = $"{X9Common.DisplayFileName(Task.FileName)}";
                    m_Log.AuditType = EAuditType.FileLoad;
                    m_Log.LogInformationMessage("Starting to load file...");
                    LoadFile(Task);
                    break;
                case "DailyPurge":
                    m_Log.Subject = "Received Daily Purge";
                    m_Log.AuditType = EAuditType.Purge;

                    // A count of zero means no processed business days are stored, so the item
                    // counts and both purge calls are skipped.
                    var nBusinessDayCount = X9Calendar.ProcessedBusinessDayCount;
                    if (nBusinessDayCount == 0)
                        m_Log.LogInformationMessage("No files in the database to purge");
                    else
                    {
                        m_Log.LogInformationMessage(
                            $"Before purge, the system has {X9Maintain.ForwardItemCount()} forward items and {X9Maintain.ReturnItemCount()} return items. {nBusinessDayCount} business days from {X9Calendar.EarliestBusinessDay} to {X9Calendar.LatestBusinessDay}.");

                        // Incomplete files are purged before the general purge, and both use the
                        // same configured purge options.
                        X9Maintain.PurgeIncompleteFiles(new ConnectionInfo(), ServiceSettings.PurgeOptions, true);

                        X9Maintain.Purge(ServiceSettings.PurgeOptions);
                    }

                    // Runs whether or not any purge happened.
                    X9Maintain.AutoCloseIncompleteItems();

                    // doing this after we have cleeared the expired data
                    X9Maintain.ReIndex(ServiceSettings.m_strDBConnection);
                    break;
                default:
                    m_Log.LogErrorMessage(
                        string.Format("Ignoring task in FileLoadWorker. Task {0} is unknown",
                        Task.TaskType));
                    break;
            }

            // Always true: load failures are reported through the log and notifications, not
            // through the return value.
            return true;
        }

        private void LoadFile(FileLoadTask Task)
        {
            // Started before loading, so the reported duration covers the database load, the
            // checks and the duplicate export.
            Benchmark oBenchmark = new Benchmark();

            m_Log.Subject = Path.GetFileName(Task.FileName);
            m_Log.DBConnection = ServiceSettings.m_strDBConnection;
            m_Log.AuditType = EAuditType.FileLoad;

            X9Query oQuery = new X9Query(DBConnection);
            FileCheckList oFileCheckList = new FileCheckList();

            // load the data
            long nFileID = -1;
            var nResult = LoadFileToDB(Task, out nFileID, out var items, out var duplicates, out var bIsReturnFile);

            m_Log.FileID = nFileID;

            // A failed result is logged but processing continues, so the checklist below still
            // records the failure.
            if (nResult != ResultCode.Success)
                m_Log.LogErrorMessage($"Error {nResult} loading file to database. {m_strErrorMessage}");

            oFileCheckList.FileRef = Task.FileRef;
            // A positive file ID marks the load as successful; with the initial -1 the checklist
            // gets Error, and RoutingPass gets DoNotRun.
            oFileCheckList.DatabaseLoad = nFileID > 0 ? ECheckListStatus.Success : ECheckListStatus.Error;

            if (X9Settings.BusinessQueuesAndRouting)
                oFileCheckList.RoutingPass = nFileID > 0 ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;

            // The SOA health check runs only for files with return items while SOA is enabled. An
            // unhealthy result or an exception is logged (and an exception also notified), but the
            // load is not stopped here.
            if (bIsReturnFile && X9Settings.EnableSOA)
            {
                try
                {
                    var oAccountingService = X9ServerGlobals.AccountingService;
                    if (oAccountingService != null)
                    {
                        Benchmark oSoaBenchmark = new Benchmark();
                        if (!oAccountingService.IsSOAHealthy(false))
                        {
                            m_Log.Benchmark = oSoaBenchmark.Duration;
                            m_Log.LogErrorMessage("SOA is down. Processing will be suspended until SOA is healthy");
                        }
                        else
                        {
                            m_Log.Benchmark = oSoaBenchmark.Duration;
                            m_Log.LogTechyMessage("SOA system is healthy and the return file is ready for routing ");
                        }
                    }
                }
                catch (Exception ex)
                {
                    m_Log.LogErrorMessage(ex, "Unable to confirm if SOA is healthy. This is most likely a configuration issue");
                    Notification.Error(ex, m_Log.Subject, m_Log.LastMessage, false);
                }
            }

            // The checklist is written before the early exit below, so a failed load is recorded
            // too.
            oQuery.UpdateFileCheckList(oFileCheckList);

            // Without a valid file ID nothing else can run, so an error notification is sent and
            // processing ends.
            if (nFileID < 1)
            {
                m_Log.LogErrorMessage("File processing has stopped.");
                Notification.Error("File Load", m_Log.LastMessage + " ICL File: " + m_Log.Subject);
                return;
            }

            //  create the dup xml
            string strOutFile = string.Empty;

            // The report name is the source file name without its extension, plus "_DUP_" and a
            // yyyyMMddHHmmss timestamp, with an .xml extension. If the directory is missing, the
            // path stays empty.
            if (Directory.Exists(ServiceSettings.m_strInboundX937ReportDir))
            {
                var strDateTime = DateTime.Now.ToString("yyyyMMddHHmmss");
                strOutFile = Path.Combine(ServiceSettings.m_strInboundX937ReportDir,
                    Path.GetFileNameWithoutExtension(Task.FileName) + "_DUP_" + strDateTime + ".xml");
            }
            else
            {
                m_Log.LogWarningMessage("The report directory (" + ServiceSettings.m_strInboundX937ReportDir +
                                   ") does not exist or is inaccessible.  The duplicate XML document can not be created.)");

            }

            // The report is saved only when the loader produced one and a path exists.
            if (m_oDuplicateXml != null && !string.IsNullOrEmpty(strOutFile)) 
                m_oDuplicateXml.Save(strOutFile);

            // Both conditions are needed because LoadFileToDB can return a file ID together with a
            // non-success result. Such a file goes to the error branch.
            if (nFileID > 0 && nResult == ResultCode.Success)
            {
                var oExport = new X9Export(ServiceSettings.m_strDBConnection);
                var oQueue = new X9Queue(ServiceSettings.m_strDBConnection);

                oExport.ExportItemDuplicates(strOutFile, nFileID);


                string strMsg = m_strStats;
                int nIndex = strMsg.IndexOf("UpdateIsDuplicate Image Details:");
                if (nIndex >= 0)
                    strMsg = strMsg.Substring(0, nIndex);

                m_Log.Benchmark = oBenchmark.Duration;
                var oMessage = new StringBuilder();

                // The summary can be null, in which case no load-rate info is attached. A missing
                // load time span shows as -1 minutes.
                var oFileSummary = oQuery.GetItemSummaryByFile(nFileID);
                if (oFileSummary != null)
                {
                    m_Log.TechyInfo = $"Load Rate Per Minute:{oFileSummary.ItemLoadRatePerMinute:000} Total Mins:{(oFileSummary.DatabaseLoadTimeSpan.HasValue ? oFileSummary.DatabaseLoadTimeSpan.Value.TotalMinutes : -1):0.00}";
                    m_Log.ForceTechyInfo = true;
                }
                // The file counts as a return file when its load statistics reported return items.
                if (bIsReturnFile)
                {
                    oMessage.AppendFormat("Successfully loaded X9 return file. Items:{0}.  The system currently has {1} return items.", items,
                        X9Maintain.ReturnItemCount());

                    m_Log.LogInformationMessage(oMessage.ToString());

                    Notification.ReturnLoaded(nFileID, items, duplicates);

                    // Return ICL files are generated straight away here, whereas the forward file
                    // below is only queued.
                    if (ServiceSettings.m_LoadOptions.AutoGenReturnFileAfterIngest)
                    {
                        var oExporter = new X9Export(ServiceSettings.m_strDBConnection);

                        oExporter.GenerateReturnICLFile(ServiceSettings.ExportOptions);
                        m_Log.LogInformationMessage("Generated Return ICL File(s)");
                    }
                }
                else
                {
                    oMessage.AppendFormat("Successfully loaded X9 file. Items:{0} Duplicates:{1}. {2}.  The system currently has {3} forward items.\n", items, duplicates,
                        oBenchmark.Duration, X9Maintain.ForwardItemCount());

                    m_Log.LogInformationMessage(oMessage.ToString());

                    // The forward-loaded notification is skipped when the inclearing posting file
                    // is configured to export after ingest.
                    if (!X9Settings.ExportInclearingPostingFileAfterIngest)
                        Notification.ForwardLoaded(nFileID, items, duplicates);

                    if (ServiceSettings.m_LoadOptions.AutoGenForwardFileAfterIngest)
                    {
                        var oExportQueue = new X9Queue(ServiceSettings.m_strDBConnection);
                        // The queued export drops returned items and items marked for return but
                        // keeps duplicates.
                        var oTask = new ExportICLTask
                        {
                            FileID = nFileID,
                            RemoveDuplicateItems = false,
                            RemoveReturnedItems = true,
                            RemoveMarkedForReturnItems = true
                        };

                        oExportQueue.QueueGenerateICLFile(oTask);
                        m_Log.LogInformationMessage("Queued Generating ICL File");

                    }

                    // Image archiving is queued for this file only; the other filters are left
                    // null.
                    if (X9Settings.ArchiveImagesAfterFileLoad)
                    {
                        var oExportQueue = new X9Queue(ServiceSettings.m_strDBConnection);
                        oExportQueue.QueueArchiveImages(nFileID, null, null, null);
                    }
                }
            }
            else
            {
                StringBuilder oMsg = new StringBuilder();
                oMsg.Append("Error processing Inbound X9 file. ");
                oMsg.AppendFormat("{0}", m_strErrorMessage);

                m_Log.Subject = Path.GetFileName(Task.FileName);
                m_Log.LogErrorMessage(oMsg.ToString());

                // A vendor ID found in the file name selects the vendor-specific error
                // notification; otherwise the generic load error is sent.
                var vendorID = X9File.GetVendorIDFromFile(Path.GetFileName(Task.FileName));
                if (!string.IsNullOrWhiteSpace(vendorID))
                {
                    Notification.VendorLoadError(vendorID, Task.FileName, oMsg.ToString());
                }
                else
                {
                    Notification.LoadError(Task.FileName, oMsg.ToString());
                }

            }
        }

        /// <summary>
        /// Outputs start at -1 for the file ID, zero counts and false for the return flag, so early
        /// returns and exceptions leave them like that. Any exception becomes UnknownError, with
        /// its message kept as the error text.
        /// </summary>
        private ResultCode LoadFileToDB(FileLoadTask Task, out long nFileID, out long nItems, out long nDuplicates, out bool bIsReturnFile)
        {
            ResultCode nReturn = ResultCode.Success;

            nFileID = -1;
            nItems = 0;
            bIsReturnFile = false;
            nDuplicates = 0;
            try
            {
                m_strStats = "";

                // Checked before any loader is created, so the file ID stays -1 and the file is
                // not moved.
                if (ServiceSettings.m_strDBConnection == string.Empty)
                {
                    m_strErrorMessage = "Empty database connection string.";
                    return ResultCode.NoDatabaseServer;
                }


                var oLoader = new X9Loader(ServiceSettings.m_strDBConnection);
                oLoader.WriteToEventLog = false;
                X9File oLoadedFile = null;

                // Per-task values are written onto the service's load options before the load
                // starts.
                var oLoadOptions = ServiceSettings.m_LoadOptions;
                oLoadOptions.SourceFileName = Task.FileName;
                oLoadOptions.ChannelID = Task.ChannelID;
                oLoadOptions.FileRef = Task.FileRef;
                oLoadOptions.ReturnDepositMode = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;

                oLoadedFile = oLoader.LoadFileToDB(oLoadOptions);

                // The file ID and duplicate XML are taken before the result is checked, so a
                // failed load can still report an ID.
                nFileID = oLoadedFile.FileID;
                m_oDuplicateXml = oLoadedFile.DuplicateXml;
                nReturn = oLoadedFile.LastOperationResult;

                if (nReturn == ResultCode.Success)
                {
                    nFileID = oLoadedFile.FileID;
                    bIsReturnFile = oLoadedFile.LoadStatistics.ContainsReturnItems;
                    // Account numbers are removed from the source file before it is moved to the
                    // archive.
                    X9Loader.RemoveAccountNums(oLoadOptions, Task.FileName);
                    try
                    {
                        // A failed move is only logged; the successful result and the statistics
                        // below are unaffected.
                        axFile.MoveFile(Task.FileName, X9Archive.SystemArchiveDir, X9Settings.CompleteFileSleepMs,
                            X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs,
                            X9Settings.CompleteFileConfirmTries);
                    }
                    catch (Exception e)
                    {
                        m_Log.LogErrorMessage(e);
                    }

                    m_strErrorMessage = "";
                    m_strStats = oLoadedFile.LoadStatistics.ToString();
                    nItems = oLoadedFile.LoadStatistics.ItemsSaved;
                    nDuplicates = oLoadedFile.LoadStatistics.DuplicateItemCount;
                }
                else
                {
                    // On failure the loader's error message is kept for LoadFile, and the source
                    // file is moved to the archive just as after a success.
                    m_strErrorMessage = oLoadedFile.ErrorMessage;
                    try
                    {
                        axFile.MoveFile(Task.FileName, X9Archive.SystemArchiveDir, X9Settings.CompleteFileSleepMs,
                            X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs,
                            X9Settings.CompleteFileConfirmTries);
                    }
                    catch (Exception e)
                    {
                        m_Log.LogErrorMessage(e);
                    }
                }

                // Dispose is reached only when no exception was thrown above.
                oLoadedFile.Dispose();
                oLoadedFile = null;
            }
            catch (Exception ex)
            {
                // Any output already set, such as the file ID, keeps its value; only the result
                // and the error text are overwritten.
                m_strErrorMessage = ex.Message;
                nReturn = ResultCode.UnknownError;
            }

            return nReturn;
        }

        private void RetryItems(RetryItemsTask t)
        {
            X9Maintain.RetryItems(t);
        }

    }
}
