/*
 * Turns requests for exports, letters, archives, reports, retries and purges into task messages
 * and sends them to database Service Broker queues with X9TaskQueue.TaskSend. Most instance
 * methods validate the ConnectionInfo in Conn, confirm Service Broker is enabled, record database
 * versions from X9Query for the audit log, fill in a task object, send its XML to the export or
 * letter queue and log that it was queued. The static methods skip those checks, send over
 * X9Settings.ConnectionString instead of Conn, and catch and log their own errors.
 */
using System;
using System.Data.SqlClient;
using MelsaRia.Internal;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Database;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;

namespace MelsaRia.X9SQL.Export
{
    public class X9Queue
    {
        /// <summary>
        /// Connection details used by the instance methods; the static methods do not read it.
        /// </summary>
        public ConnectionInfo Conn { get; set; }
        private void Init()
        {
          
        }

        
        /// <summary>
        /// Builds ConnectionInfo without a string; the queueing methods call Validate on it before
        /// using it.
        /// </summary>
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
        /// Throws when Conn fails validation or when Service Broker is disabled for its database.
        /// Callers use it as a guard, so nothing is queued in either case.
        /// </summary>
        public void IsReady()
        {
            Conn.Validate();
            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
            {
                throw new Exception("Service broker is disabled");
            }
        }



        /// <summary>
        /// Queues a ReturnTask on the export queue with the default ICL format, passing the default
        /// of -1 to DaysAgo unchanged. Every exception, including a failed Conn validation, is
        /// caught and logged and not rethrown. Unlike most methods here, it does not check that
        /// Service Broker is enabled before sending.
        /// </summary>
        public void QueueGenerateReturnICLFile(int calendarDaysAgo = -1)
        {
            DBLogger log = new DBLogger("Generate Return ICL File");

            try
            {
                log.AuditType = EAuditType.Export;
                Benchmark b = new Benchmark();
                Conn.Validate();

                X9Query q = new X9Query(Conn);
                log.TechyInfo = q.GetVersions();

                X9TaskQueue queue = new X9TaskQueue();
                ReturnTask task = new ReturnTask();
                task.IclFormat = X9Settings.DefaultIclFormat;
                task.DaysAgo = calendarDaysAgo;
                X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);

                // The versions text stored earlier is replaced here by the task's own text before
                // the message is logged.
                log.TechyInfo = task.ToString();
                log.ForceTechyInfo = true;
                log.Benchmark = b.Duration;
                log.LogInformationMessage("Queued Generate Return ICL File");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to queue Generate Return ICL File");
            }
        }


        
        /// <summary>
        /// Queues an image export for the cash letter date in task. Before sending, each file for
        /// that date returned by GetFiles is passed to X9Update.UpdateFile with the final flag set.
        /// If Service Broker is disabled, an error is logged and the method returns without
        /// updating or sending. Other failures are not caught and reach the caller.
        /// </summary>
        public void QueueExtractImages(ExportImagesTask task)
        {
            Benchmark b = new Benchmark();
            Conn.Validate();
            
            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();
            log.Subject = "Extract Images";

            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
            {
                log.Benchmark = b.Duration;
                log.LogErrorMessage("Service broker is disabled");
                return;
            }

            var files = q.GetFiles(new QueryOptions(), task.CashLetterDate, true);
            foreach(FileDetail fd in files)
            {
                X9Update.UpdateFile(Conn, fd.FileID, null, null, null, null,true);
            }

            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = b.Duration;
            log.LogInformationMessage(string.Format("Queued Extract Images for {0}", task.CashLetterDate.ToShortDateString()));
        }


        /// <summary>
        /// queues a task to generate icl files for a file
        /// </summary>
        /// <param name="_FileID"></param>
        /// <param name="_RemoveDuplicates"></param>
        public void QueueGenerateICLFile(long _FileID, bool _RemoveDuplicates)
        {
            // Both long-based overloads only build the task and delegate to
            // QueueGenerateICLFile(ExportICLTask), so all checks and logging happen there.
            ExportICLTask task = new ExportICLTask();
            task.FileID = _FileID;
            task.RemoveDuplicateItems = _RemoveDuplicates;
            QueueGenerateICLFile(task);
        }


        /// <summary>
        /// queues a task to generate icl files for a file
        /// </summary>
        /// <param name="_FileID"></param>
        public void QueueGenerateICLFile(long _FileID)
        {
            // RemoveDuplicateItems keeps whatever default ExportICLTask gives it.
            ExportICLTask task = new ExportICLTask();
            task.FileID = _FileID;
            QueueGenerateICLFile(task);
        }


        /// <summary>
        /// Sends o.Task, not XmlTask, to the export queue, and then marks the file through
        /// X9Update.UpdateFile. Because of this order, if UpdateFile throws, the task is already
        /// queued. If Service Broker is disabled, the error is logged under the file name and
        /// nothing is sent or updated.
        /// </summary>
        public void QueueGenerateICLFile(ExportICLTask o)
        {
            Conn.Validate();
            
            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            log.FileID = o.FileID;
            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();
            // The subject comes from a file-name lookup, which runs before the Service Broker
            // check.
            log.Subject = FileHelper.GetFileName(o.FileID, Conn);

            if (!X9TaskQueue.IsServiceBrokerEnabled(Conn.ConnectionString))
            {
                log.LogErrorMessage("Service broker is disabled");
                return;
            }

            X9TaskQueue.TaskSend(Conn.ConnectionString, o.Task, EQueueType.ExportQueue);
            X9Update.UpdateFile(Conn, o.FileID,null,null,null,null,true);
            log.LogInformationMessage("Queued Generate ICL File");
        }

        /// <summary>
        /// Queues a RedepositTask on the letter queue rather than the export queue. IsReady throws
        /// first if the connection or Service Broker is not usable.
        /// </summary>
        public void QueueRedepositFile(int calendarDaysAgo)
        {
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;


            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

            log.Subject = "Redeposit File";

            RedepositTask task = new RedepositTask();
            task.DaysAgo = calendarDaysAgo;
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.LetterQueue);
            
            log.LogInformationMessage("Queued Redeposit File");
        }

        /// <summary>
        /// Picks the log wording from the two flags. Both true gives "All Items". Otherwise,
        /// forPayed false gives "Returned Items" whatever forReturned is, so false and false also
        /// gives "Returned Items". Only true and false gives "Payed Items".
        /// </summary>
        public static string GetArchiveType(bool forPayed, bool forReturned)
        {
            return forPayed == true && forReturned == true
                      ? "All Items"
                      : forPayed == false ? "Returned Items" 
                      : "Payed Items";
        }


        /// <summary>
        /// Null arguments take defaults: no FileID is set, DaysAgo becomes 0, ArchivePayed becomes
        /// false and ArchiveReturned becomes true. A call with all nulls therefore queues a task
        /// with only ArchiveReturned set and logs "Queued Archive Images for Returned Items". When
        /// fileID is given, the log mentions the file but not the archive type.
        /// </summary>
        public void QueueArchiveImages(long? fileID, int? calendarDaysAgo, bool? archivePayed, bool? archiveReturned)
        {
           

            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;
            log.FileID = fileID;

            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

            log.Subject = "Archive Images";
            ExportImagesTask task = new ExportImagesTask();
            if (fileID.HasValue)
            {
                task.FileID = fileID.GetValueOrDefault();
            }
            
            task.DaysAgo = calendarDaysAgo.GetValueOrDefault();
            task.ArchivePayed = archivePayed.GetValueOrDefault();
            task.ArchiveReturned = archiveReturned.GetValueOrDefault(true);
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.LogInformationMessage(fileID.HasValue ? "Queued Archive Images for file" : "Queued Archive Images for " + GetArchiveType(task.ArchivePayed, task.ArchiveReturned));
        }

        /// <summary>
        /// Queues a GramTask that prepares but does not print letters; QueuePrintLetters sets the
        /// two flags the other way. A missing redoFileID is sent as FileID -1.
        /// </summary>
        public void QueuePrepareLetters(int calendarDaysAgo, bool redo, ELettersToProcess lettersToProcess, long? redoFileID = null)
        {
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.LetterGen;


            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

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

        /// <summary>
        /// Sends the same task as QueuePrepareLetters but with PrintLetters set instead. The
        /// benchmark starts before IsReady, so the logged duration includes the readiness check.
        /// </summary>
        public void QueuePrintLetters(int calendarDaysAgo, bool redo, ELettersToProcess lettersToProcess, long? redoFileID = null)
        {
            Benchmark b = new Benchmark();
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.LetterGen;


            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

            log.Subject = "Print Letters";

            GramTask task = new GramTask();
            task.DaysAgo = calendarDaysAgo;
            task.PrepareLetters = false;
            task.PrintLetters = true;
            task.Redo = redo;
            task.LettersToProcess = lettersToProcess;
            task.FileID = !redoFileID.HasValue ? -1 : redoFileID.Value;
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.LetterQueue);
            log.Benchmark = b.Duration;
            log.LogInformationMessage("Queued Print Notification Letters");
        }



        /// <summary>
        /// Queues a ReportTask on the export queue, passing includeLetterGenReport through as
        /// IncludeLetterGenReport.
        /// </summary>
        public void QueueReports(int calendarDaysAgo, bool includeLetterGenReport)
        {
            Benchmark b = new Benchmark();
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;


            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

            log.Subject = "Reports";

            ReportTask task = new ReportTask();
            task.DaysAgo = calendarDaysAgo;
            task.IncludeLetterGenReport = includeLetterGenReport;
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = b.Duration;
            log.LogInformationMessage("Queued Reports");
        }

        /// <summary>
        /// Queues an AdjustmentTask on the export queue; with no argument, DaysAgo is 0.
        /// </summary>
        public void QueueAdjustmentFile(int calendarDaysAgo=0)
        {
            Benchmark b = new Benchmark();
            IsReady();

            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Export;


            X9Query q = new X9Query(Conn);
            log.TechyInfo = q.GetVersions();

            log.Subject = "Reports";

            AdjustmentTask task = new AdjustmentTask();
            task.DaysAgo = calendarDaysAgo;
            X9TaskQueue.TaskSend(Conn.ConnectionString, task.XmlTask, EQueueType.ExportQueue);
            log.Benchmark = b.Duration;
            log.LogInformationMessage("Queued Adjustment File");
        }

        /// <summary>
        /// The four retry methods each queue a RetryItemsTask for one file with exactly one retry
        /// flag set, using X9Settings.ConnectionString rather than an instance connection. None of
        /// them checks Service Broker first, and any failure is logged and not rethrown.
        /// </summary>
        public static void QueueRematchUnmatchedItems(long fileID)
        {
            DBLogger log = new DBLogger("Queue Rematch");

            try
            {
                log.FileID = fileID;
                RetryItemsTask t = new RetryItemsTask();
                t.FileID = fileID;
                t.RematchUnmatchedItems = true;
                X9TaskQueue.TaskSend(X9Settings.ConnectionString, t.XmlTask, EQueueType.ExportQueue);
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
                RetryItemsTask t = new RetryItemsTask();
                t.FileID = fileID;
                t.RetryPostingNoteFailures = true;
                X9TaskQueue.TaskSend(X9Settings.ConnectionString, t.XmlTask, EQueueType.ExportQueue);
                log.LogInformationMessage("Queued retry posting notes that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for posting note failures");
            }
        }

        /// <summary>
        /// Logged under the Redeposit audit type, whereas the rematch and posting-note methods do
        /// not set AuditType.
        /// </summary>
        public static void QueueRetryHoldFailures(long fileID)
        {
            DBLogger log = new DBLogger("Queue Retry Holds");
            log.AuditType = EAuditType.Redeposit;

            try
            {
                log.FileID = fileID;
                RetryItemsTask t = new RetryItemsTask();
                t.FileID = fileID;
                t.RetryHoldFailures = true;
                X9TaskQueue.TaskSend(X9Settings.ConnectionString, t.XmlTask, EQueueType.ExportQueue);
                log.LogInformationMessage("Queued retry holds that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for hold failures");
            }
        }

        public static void QueueRetryMemberAdjustFailures(long fileID)
        {
            DBLogger log = new DBLogger("Queue Rematch");
            log.AuditType = EAuditType.Adjustment;

            try
            {
                log.FileID = fileID;
                RetryItemsTask t = new RetryItemsTask();
                t.FileID = fileID;
                t.RetryMemberAdjustFailures = true;
                X9TaskQueue.TaskSend(X9Settings.ConnectionString, t.XmlTask, EQueueType.ExportQueue);
                log.LogInformationMessage("Queued retry member adjustments that previously failed");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing retry for member adjustment failures");
            }
        }

        /// <summary>
        /// Sends PurgeTask.Task on the file-load queue, the only method here that uses that queue;
        /// errors are logged and not rethrown.
        /// </summary>
        public static void QueueDailyPurge()
        {

            DBLogger log = new DBLogger("Queue Daily Purge");
            log.AuditType = EAuditType.Purge;
            
            try
            {
                PurgeTask t = new PurgeTask();
                X9TaskQueue.TaskSend(X9Settings.ConnectionString,t.Task, EQueueType.FileLoadQueue);
                log.LogInformationMessage("Queued Daily Purge");
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error queuing Retry Items");
            }
        }




    }
}
