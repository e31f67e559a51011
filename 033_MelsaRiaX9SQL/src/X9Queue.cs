/*
 * Turns requests for export, letter, report, archive, retry and purge work into task objects and
 * hands their text to X9TaskQueue.TaskSend on the export, letter or file-load queue. Each request
 * writes an audit entry through DBLogger. Instance methods use the connection in Conn, while the
 * static retry and purge methods use X9Settings.ConnectionString. Failure handling differs: some
 * methods throw through IsReady, some log a disabled Service Broker and return, and some catch
 * every exception and only log it.
 */
using System;
using MelsaRia.Internal;
using MelsaRia.X9SQL.Database;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;

namespace MelsaRia.X9SQL
{
    public class X9Queue
    {
        /// <summary>
        /// Conn is public and settable. Each public instance method validates it, directly or
        /// through IsReady, before building a query or task.
        /// </summary>
        public ConnectionInfo Conn { get; set; }
        private void Init()
        {

        }
        public X9Queue()
        {
            Conn = new ConnectionInfo();
            Init();
        }

        public X9Queue(string strConnection)
        {
            Conn = new ConnectionInfo(strConnection);
            Init();
        }

        /// <summary>
        /// Reports problems by throwing rather than by a return value: first when Conn fails
        /// validation, then when Service Broker is not enabled. Methods that start with IsReady
        /// therefore fail before any logger or task is created.
        /// </summary>
        public void IsReady()
        {
            Conn.Validate();

            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
                throw new Exception("Service broker is disabled");
            
        }


        #region Generate Return ICL File (Task)
        /// <summary>
        /// calendarDaysAgo defaults to -1 and is copied to the task unchanged. Unlike most methods
        /// here, every exception is caught and logged rather than thrown, including a failed
        /// validation, and there is no Service Broker check.
        /// </summary>
        public void QueueGenerateReturnICLFile(int calendarDaysAgo = -1)
        {
            DBLogger log = new DBLogger("Generate Return ICL File");

            try
            {
                log.AuditType = EAuditType.Export;
                Benchmark bm = new Benchmark();

                Conn.Validate();

                X9Query query = new X9Query(Conn);
                log.TechyInfo = query.GetVersions();

                X9TaskQueue tq = new X9TaskQueue();
                ReturnTask t = new ReturnTask();
                t.IclFormat = X9Settings.DefaultIclFormat;
                t.DaysAgo = calendarDaysAgo;
                X9TaskQueue.TaskSend(Conn.ConnectionString, t.XmlTask, EQueueType.ExportQueue);


                // TechyInfo first holds the database versions, so an error logged before this
                // point records them. On success it is replaced by the task's text before the
                // information entry is written.
                log.TechyInfo = t.ToString();
                log.ForceTechyInfo = true;
                log.Benchmark = bm.Duration;
                log.LogInformationMessage("Queued Generate Return ICL File");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to queue Generate Return ICL File");
            }
        }


        #endregion


        #region Extract Z Images (Task)
        /// <summary>
        /// When Service Broker is disabled, this method logs an error and returns without throwing.
        /// Otherwise it flags every file found for task.CashLetterDate as processing and then sends
        /// the task.
        /// </summary>
        public void QueueExtractImages(ExportImagesTask task)
        {
            Benchmark bm = new Benchmark();

            Conn.Validate();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Extract Images";

            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
            {
                log.Benchmark = bm.Duration;
                log.LogErrorMessage("Service broker is disabled");
                return;
            }

            // Here the files are flagged before the task is sent; QueueGenerateICLFile flags its
            // file only after sending.
            FileDetail[] files = query.GetFiles(new QueryOptions(), task.CashLetterDate, true);
            foreach (var file in files)
            {
                X9Update.UpdateFile(Conn, file.FileID, isProcessing: true);
            }            

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = bm.Duration;
            log.LogInformationMessage(string.Format("Queued Extract Images for {0}", task.CashLetterDate.ToShortDateString()));
        }

        #endregion


        #region Generate ICL File (Task)
        /// <summary>
        /// This overload also sets RemoveDuplicateItems; the single-argument overload leaves it at
        /// ExportICLTask's default.
        /// </summary>
        public void QueueGenerateICLFile(long _FileID, bool _RemoveDuplicates)
        {
            ExportICLTask task = new ExportICLTask();
            task.FileID = _FileID;
            task.RemoveDuplicateItems = _RemoveDuplicates;

            QueueGenerateICLFile(task);
        }

        public void QueueGenerateICLFile(long _FileID)
        {
            ExportICLTask task = new ExportICLTask();
            task.FileID = _FileID;

            QueueGenerateICLFile(task);
        }

        /// <summary>
        /// Sends o.Task rather than XmlTask, then marks the file as processing, so the file is
        /// flagged only after its task is handed to the queue. The log subject is the file name
        /// looked up by id. When Service Broker is disabled, the method logs an error and returns
        /// without sending or flagging.
        /// </summary>
        public void QueueGenerateICLFile(ExportICLTask o)
        {
            Conn.Validate();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            log.FileID = o.FileID;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();
            
            log.Subject = FileHelper.GetFileName(o.FileID, Conn);

            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
            {
                log.LogErrorMessage("Service broker is disabled");
                return;
            }

            X9TaskQueue.TaskSend(Conn.ConnectionString, o.Task, EQueueType.ExportQueue);
            X9Update.UpdateFile(Conn, o.FileID, isProcessing: true);

            log.LogInformationMessage("Queued Generate ICL File");
        }


        #endregion


        #region Redeposit File (Task)
        /// <summary>
        /// Goes through IsReady, so a disabled broker throws here. The redeposit task goes to the
        /// letter queue, not the export queue.
        /// </summary>
        public void QueueRedepositFile(int calendarDaysAgo)
        {
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Redeposit File";
            RedepositTask task = new RedepositTask();
            task.DaysAgo = calendarDaysAgo;
            
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.LetterQueue);
            log.LogInformationMessage("Queued Redeposit File");
        }


        #endregion


        #region Archive Images (Task)
        /// <summary>
        /// Turns the two flags into a label for log text, and forPayed false takes precedence.
        /// (true,true) gives All Items, (false,true) and (false,false) both give Returned Items,
        /// and (true,false) gives Payed Items.
        /// </summary>
        public static string GetArchiveType(bool forPayed, bool forReturned)
        {
            if (forPayed && forReturned)
                return "All Items";
            else if (!forPayed)
                return "Returned Items";
            else
                return "Payed Items";
        }

        /// <summary>
        /// Null arguments fall back to defaults: 0 days, archivePayed false and archiveReturned
        /// true. So QueueArchiveImages(null, null, null, null) queues returned items for 0 days
        /// ago. FileID is assigned only when fileID has a value; otherwise it keeps
        /// ExportImagesTask's default.
        /// </summary>
        public void QueueArchiveImages(long? fileID, int? calendarDaysAgo, bool? archivePayed, bool? archiveReturned)
        {
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            log.FileID = fileID;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Archive Images";
            ExportImagesTask task = new ExportImagesTask();
            if (fileID.HasValue)
                task.FileID = (long)fileID;
            
            task.DaysAgo = calendarDaysAgo ?? 0;
            task.ArchivePayed = archivePayed ?? false;
            task.ArchiveReturned = archiveReturned ?? true;
            
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            if (fileID.HasValue)
                log.LogInformationMessage("Queued Archive Images for file");
            else
                log.LogInformationMessage("Queued Archive Images for " + GetArchiveType(task.ArchivePayed, task.ArchiveReturned));
        }


        #endregion


        #region Prepare Letters (Task)
        /// <summary>
        /// Builds the same GramTask as QueuePrintLetters with PrepareLetters set instead of
        /// PrintLetters. Without redoFileID, FileID is sent as -1. QueuePrintLetters also records a
        /// Benchmark, which starts before IsReady, so its duration includes validation and the
        /// version query.
        /// </summary>
        public void QueuePrepareLetters(int calendarDaysAgo, bool redo, ELettersToProcess lettersToProcess, long? redoFileID = null)
        {
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.LetterGen;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Prepare Letters";
            GramTask task = new GramTask();
            task.DaysAgo = calendarDaysAgo;
            task.PrepareLetters = true;
            task.PrintLetters = false;
            task.Redo = redo;
            task.LettersToProcess = lettersToProcess;
            task.FileID = !redoFileID.HasValue ? -1 : redoFileID.Value;

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.LetterQueue);
            log.LogInformationMessage("Queued Prepare Notification Letters");
        }


        #endregion


        #region Print Letters (Task)
        public void QueuePrintLetters(int calendarDaysAgo, bool redo, ELettersToProcess lettersToProcess, long? redoFileID = null)
        {
            Benchmark bm = new Benchmark();

            IsReady();


            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.LetterGen;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Print Letters";
            GramTask task = new GramTask();
            task.DaysAgo = calendarDaysAgo;
            task.PrepareLetters = false;
            task.PrintLetters = true;
            task.Redo = redo;
            task.LettersToProcess = lettersToProcess;
            task.FileID = !redoFileID.HasValue ? -1 : redoFileID.Value;

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.LetterQueue);
            log.Benchmark = bm.Duration;
            log.LogInformationMessage("Queued Print Notification Letters");
        }


        #endregion


        #region Reports (Task)
        /// <summary>
        /// IncludeLetterGenReport is carried on the task. The task goes to the export queue under
        /// the Export audit type even when the letter report is included.
        /// </summary>
        public void QueueReports(int calendarDaysAgo, bool includeLetterGenReport)
        {
            Benchmark bm = new Benchmark();

            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Reports";
            ReportTask task = new ReportTask();
            task.DaysAgo = calendarDaysAgo;
            task.IncludeLetterGenReport = includeLetterGenReport;

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = bm.Duration;
            log.LogInformationMessage("Queued Reports");
        }


        #endregion


        #region Adjustment File (Task)
        /// <summary>
        /// calendarDaysAgo defaults to 0. The log subject is "Reports", the same text QueueReports
        /// uses, so only the message tells the two entries apart.
        /// </summary>
        public void QueueAdjustmentFile(int calendarDaysAgo = 0)
        {
            Benchmark bm = new Benchmark();

            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;

            X9Query query = new X9Query(Conn);
            log.TechyInfo = query.GetVersions();

            log.Subject = "Reports";
            AdjustmentTask task = new AdjustmentTask();
            task.DaysAgo = calendarDaysAgo;

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = bm.Duration;
            log.LogInformationMessage("Queued Adjustment File");
        }


        #endregion



        #region Retry Items (Task)
        /// <summary>
        /// Static, so it uses X9Settings.ConnectionString, does no validation and no Service Broker
        /// check, and catches and logs any exception. The four retry methods each build a
        /// RetryItemsTask and set a single flag on it; apart from that they differ only in the
        /// logger subject and audit type.
        /// </summary>
        public static void QueueRematchUnmatchedItems(long fileID)
        {
            DBLogger log = new DBLogger("Queue Rematch");

            try
            {
                log.FileID = fileID;
                RetryItemsTask task = new RetryItemsTask();
                task.FileID = fileID;
                task.RematchUnmatchedItems = true;

                X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.XmlTask, EQueueType.ExportQueue);

                log.LogInformationMessage("Queued rematching of items that are currently unmatched");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing rematch");
            }
        }

        public static void QueueRetryPostingNoteFailures(long fileID)
        {
            DBLogger log = new DBLogger("Queue Retry Posting Notes");

            try
            {
                log.FileID = fileID;
                RetryItemsTask task = new RetryItemsTask();
                task.FileID = fileID;
                task.RetryPostingNoteFailures = true;

                X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.XmlTask, EQueueType.ExportQueue);

                log.LogInformationMessage("Queued retry posting notes that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for posting note failures");
            }
        }

        /// <summary>
        /// The Redeposit audit type is set before the try block, so it applies to both the success
        /// entry and the error entry.
        /// </summary>
        public static void QueueRetryHoldFailures(long fileID)
        {
            DBLogger log = new DBLogger("Queue Retry Holds");
            log.AuditType = EAuditType.Redeposit;

            try
            {
                log.FileID = fileID;
                RetryItemsTask task = new RetryItemsTask();
                task.FileID = fileID;
                task.RetryHoldFailures = true;

                X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.XmlTask, EQueueType.ExportQueue);

                log.LogInformationMessage("Queued retry holds that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for hold failures");
            }
        }

        public static void QueueRetryMemberAdjustFailures(long fileID)
        {
            // The logger subject matches QueueRematchUnmatchedItems; the Adjustment audit type and
            // the message distinguish these entries.
            DBLogger log = new DBLogger("Queue Rematch");
            log.AuditType = EAuditType.Adjustment;

            try
            {
                log.FileID = fileID;
                RetryItemsTask task = new RetryItemsTask();
                task.FileID = fileID;
                task.RetryMemberAdjustFailures = true;

                X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.XmlTask, EQueueType.ExportQueue);

                log.LogInformationMessage("Queued retry member adjustments that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for member adjustment failures");
            }
        }
        #endregion


        #region Purge Files (task)
        /// <summary>
        /// Sends PurgeTask's Task text, not XmlTask, to the file-load queue; no other method in
        /// this class uses that queue. No properties are set on the task before it is sent.
        /// </summary>
        public static void QueueDailyPurge()
        {
            DBLogger log = new DBLogger("Queue Daily Purge");
            log.AuditType = EAuditType.Purge;

            try
            {
                PurgeTask task = new PurgeTask();

                X9TaskQueue.TaskSend(X9Settings.ConnectionString, task.Task, EQueueType.FileLoadQueue);

                log.LogInformationMessage("Queued Daily Purge");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing Retry Items");
            }
        }

        #endregion
    }
}
