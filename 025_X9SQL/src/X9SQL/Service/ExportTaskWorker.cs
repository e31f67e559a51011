using System;
using System.Xml.Linq;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Tasks;
using System.Threading;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace X9SQL.Service
{
    /// <summary>
    /// Export tasks can take a long time to run, so we want to queue up and process several 
    /// of them at a time. This allows for exports to run in parallel to each other as well as keeping the 
    /// tasks queue fresh.
    /// </summary>
    public class ExportTaskWorker : BaseThreadWorker
    {
        #region Properties
        public ExportOptions ExportOptions { get; set; }
        public int NumberOfRetries { get; set; }
        public int WaitBetweenRetriesMs { get; set; }
        #endregion

        #region Initializer
        /// <summary>
        /// With these defaults, a task that keeps hitting a busy database runs 10 times, with 9
        /// waits of 10000 ms, about 90 s in total, before the error is logged.
        /// </summary>
        public ExportTaskWorker()
            : base()
        {
            this.DBConnection = ServiceSettings.m_strDBConnection;
            NumberOfRetries = 10;
            WaitBetweenRetriesMs = 10000;
        }
        #endregion

        protected override bool DoIdleWork()
        {
            // There is no idle work, just work we need to do
            return true;
        }

        /// <summary>
        /// Handles at most one queued task per call, or performs idle housekeeping when the queue
        /// is empty. This method returns false on every path shown. Errors are logged here and are
        /// never passed to the caller.
        /// </summary>
        protected override bool DoWork()
        {
            bool returnValue = false;

            try
            {
                // If we are doing maintenance, there cannot be any export tasks, just skip this cycle
                if (X9Maintain.IsDoingMaintenance())
                {
                    return false;
                }

                if (X9Settings.Stopping)
                {
                    return false;
                }

                // See if we have any work
                XElement xml = X9TaskQueue.TaskReceive(DBConnection, EQueueType.Export);
                // A NumberOfRetries of 0 or less skips the loop entirely, so a received task is
                // not processed.
                for (int i = 0; i < NumberOfRetries; ++i)
                {
                    try
                    {
                        // Since we use the option to omit _ in the filenames, we need to clone the ExportOptions
                        ExportOptions exportOptions = new ExportOptions(this.ExportOptions);
                        exportOptions.InsertLetter = false;		// don't use _ in the filename
                        exportOptions.SpecificItem = null;	// we only want a specific item if it was asked for

                        if (xml != null)
                        {
                            m_Log.Subject = "Export";
                            exportOptions.GeneratingReturn = false; // defaults to false, but it manages itself if the user was a return item exporter

                            // build a good status message and log it
                            m_Log.FileID = BaseTask.GetFileID(xml);
                            string type = X9TaskQueue.GetTaskType(xml).InsertSpacesBeforeCaps().Replace("ICLFile", "ICL File"); // use spaces and a proper case file
                            // A LoadItem task is parsed here for logging and parsed again in its
                            // case below.
                            if (X9TaskQueue.GetTaskType(xml) == "LoadItem")
                            {
                                ItemLoadTask load = new ItemLoadTask(); load.XmlTask = xml; m_Log.Subject = "Load Item";
                                m_Log.Item = new ItemIdentifier(EItemType.ForwardItem, load.ItemID);
                                m_Log.LogInformationMessage($"Received Load Item for {load.SequenceNum}");
                            }
                            else
                            {
                                m_Log.LogInformationMessage($"Received {type}");
                            }

                            // Process items in the work queue.
                            switch (X9TaskQueue.GetTaskType(xml))
                            {
                                case "GenerateReports":
                                    ReportTask reportTask = new ReportTask();
                                    reportTask.XmlTask = xml;	// don't know what we requested, so show it to the engine too
                                    X9Export exportReport = new X9Export(DBConnection);
                                    exportOptions.ExportDestinationFolder = ServiceSettings.ReportDestinationFolder;
                                    exportOptions.MaxLinesPerPage = ServiceSettings.MaxLinesPerPage;
                                    exportOptions.DaysAgo = reportTask.DaysAgo;
                                    exportReport.GenerateReports(exportOptions, reportTask.IncludeLetterGenReport);
                                    break;
                                case "GenerateAdjustmentFile":	// Do Adjustment
                                    AdjustmentTask adjustmentTask = new AdjustmentTask();
                                    adjustmentTask.XmlTask = xml;	// don't know what Adjustments to include, so show it
                                    X9Export exportAdjustment = new X9Export(DBConnection);
                                    exportOptions.CompletedFolder = ServiceSettings.AdjustmentDestinationFolder;
                                    exportOptions.ExportDestinationFolder = ServiceSettings.ReportDestinationFolder;
                                    exportOptions.MaxLinesPerPage = ServiceSettings.MaxLinesPerPage;
                                    exportOptions.DaysAgo = adjustmentTask.DaysAgo;
                                    exportAdjustment.GenerateAdjustmentFile(exportOptions);
                                    break;
                                case "GenerateReturnICLFile":   // Do Return
                                    ReturnTask returnTask = new ReturnTask();
                                    returnTask.XmlTask = xml;	// don't know what Return Items to include, so show it
                                    exportOptions.DaysAgo = returnTask.DaysAgo;
                                    exportOptions.IclFormatName = returnTask.IclFormat;
                                    exportOptions.GeneratingReturn = true; // don't need this since is set in the option, but being explicit for clarity
                                    exportOptions.ProcessVendors = this.ExportOptions.ProcessVendors;
                                    exportOptions.UseCLBusDateForFileCreationDate = false;
                                    exportOptions.ConvertToECP = false;
                                    new X9Export(DBConnection).GenerateReturnICLFile(exportOptions);
                                    break;
                                case "GenerateICLFile": // Do ICL
                                    new X9Export(DBConnection).GenerateICLFile(xml, exportOptions);
                                    break;
                                case "ExtractImages":
                                    ExportImagesTask eit = new ExportImagesTask();
                                    eit.XmlTask = xml;	// don't know what format or what Items to include, so show it
                                    X9Export exportImages = new X9Export(DBConnection);
                                    if (!eit.ArchivePayed && !eit.ArchiveReturned)
                                    {
                                        exportImages.ExtractImages(xml, exportOptions);
                                    }
                                    else
                                    {
                                        exportImages.ArchiveImages(eit, exportOptions);
                                    }
                                    break;
                                case "RetryItemsTask":
                                    RetryItemsTask rit = new RetryItemsTask(); rit.XmlTask = xml;
                                    X9Maintain.RetryItems(rit);
                                    break;
                                case "LoadItem":
                                    m_Log.Subject = "Load Item";
                                    ItemLoadTask itemLoadTask = new ItemLoadTask(); itemLoadTask.XmlTask = xml;
                                    new ElleDex().ProcessPaperTask(itemLoadTask, X9Settings.ScannerUploadFolder, ServiceSettings.ServiceLoadOptions);
                                    break;
                                default:
                                    // An unknown task type is not a busy-database error, so it is
                                    // rethrown at once without retries and then logged by the
                                    // outer catch.
                                    throw new Exception(X9TaskQueue.GetTaskType(xml) + " not supported");
                            }
                        }
                        else // no task, so: idle time
                        {
                            // The idle branch sits inside the retry loop, so a busy database
                            // during housekeeping is retried in the same way as a task.
                            X9Calc.RecalcItemSummary(DBConnection, true, true, null);	//recalc for any Adjustment items
                            X9Reserve.ReleaseStaleReservations(); // release any stale reservations
                            X9Settings.ReloadSettings(true);
                        }
                        // Any successful attempt, whether a task or idle work, leaves the retry
                        // loop here.
                        break; // correct place
                    }
                    catch (Exception ex)
                    {
                        if (DBHelper.DatabaseIsBusy(ex))
                        {
                            // The last attempt is index NumberOfRetries - 1. With 10 retries,
                            // attempts 0 to 8 sleep and retry, and attempt 9 rethrows.
                            if (i >= NumberOfRetries - (1))
                            { 
                                // out of retries, rethrow for normal processing
                                throw;
                            }
                            m_Log.LogTechyMessage($"Database is busy. Attempt {i + 1} failed for {X9TaskQueue.GetTaskType(xml)}.  Trying again in {WaitBetweenRetriesMs}ms...");
                            Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                        { 
                            // all other exceptions are hard errors we just need to log
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // All failures end here as a logged error, including busy errors after the retries
                // run out, so the worker keeps running for the next cycle.
                m_Log.LogErrorMessage(ex);
            }
            return returnValue;
        }
    }
}
