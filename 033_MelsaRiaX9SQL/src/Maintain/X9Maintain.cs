/*
 * Runs housekeeping for an archive of ICL files and their items. It covers database and disk
 * purges by business-day age, log and calendar purges, index rebuilds, retries of failed item
 * work, background deletion of flagged files and automatic closing of stale return items. Purge
 * drives the main chain: it loads business days into X9Calendar, purges forward then return files,
 * then logs and calendar, then checks free space. The file purges read X9Calendar's processed
 * business-day count and delete nothing until it exceeds the retention setting. Each routine
 * builds its own DBLogger, and the longer ones catch and log their own errors instead of
 * rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using System.IO;


namespace MelsaRia.X9SQL.Maintain
{
    /// <summary>
    /// All members are static and the class holds no fields. Shared state lives in X9Calendar,
    /// X9Settings and the database, so call order between methods matters only through those.
    /// </summary>
    public class X9Maintain
    {
        /// <summary>
        /// Passes straight through to X9MaintainClient.DeleteFile. The purges here pass force as
        /// false; BackgroundDeleteBlock passes true once a flagged file has no items left.
        /// </summary>
        public static void DeleteFile(ConnectionInfo conn, Int64 _FileID ,bool force)
        {
            X9MaintainClient.DeleteFile(conn, _FileID, force);
        }
        /// <summary>
        /// Rebuilds indexes through DbFile.ReIndex with a long command timeout and NumberOfTries
        /// set to 0. A failure is logged with the elapsed time and sent as an error notification;
        /// it is not rethrown.
        /// </summary>
        public static void ReIndex(String _DBConnection)
        {
            DBLogger log = new DBLogger("Rebuild Indexes");
            Benchmark b = new Benchmark();
            try
            {
                log.LogInformationMessage("Starting to rebuild indexes");
                DbFile.ReIndex(
                    new SqlOptions(_DBConnection)
                    {
                        Log = log,
                        CommandTimeout = 6000,
                        NumberOfTries = 0
                    });
                // The benchmark is set on the success path and again in the catch, so the log
                // carries the elapsed time either way.
                log.Benchmark = b.Duration;
                log.LogInformationMessage("Indexes Rebuilt");
            }
            catch (Exception ex)
            {
                log.Benchmark = b.Duration;
                log.LogErrorMessage(ex);
                Notification.Error(ex, "Database Reindex", log.LastMessage);
            }

        }

        /// <summary>
        /// Deletes incomplete files in up to two passes through the same conn. The first pass is by
        /// minutes since the last update; the second, optional deep pass is by recorded date.
        /// </summary>
        public static void PurgeIncompleteFiles(ConnectionInfo conn, PurgeOptions o, bool goDeep)
        {
            // While the database reports maintenance in progress, this returns before logging
            // anything. That flag is written through UpdateDoingMaintenance.
            if (IsDoingMaintenance())
                return;
            DBLogger log = new DBLogger("Purge Imcomplete Files");
            log.AuditType = EAuditType.Purge;
            MelsaRia.Tools.Benchmark b = new MelsaRia.Tools.Benchmark();
            try
            {
                ItemSummaryPreCalcQuery itemQuery = new ItemSummaryPreCalcQuery();
                itemQuery.Conn = conn;
                itemQuery.QueryOptions.AllowTrace = false;

                foreach(ItemSummary i in itemQuery.GetItemSummaryByIncompleteFile())
                {
                    // Summaries with no LastUpdatedDateTime are never deleted by this pass.
                    if(i.LastUpdatedDateTime.HasValue)
                    {
                        TimeSpan ts = DateTime.Now - i.LastUpdatedDateTime.Value;
                        // Age is measured in wall-clock minutes, not business days. With
                        // MinutesToKeepIncompleteFiles of 120, a file last updated 121 minutes ago
                        // is deleted, while one updated 119 minutes ago is kept.
                        if(ts.TotalMinutes > o.MinutesToKeepIncompleteFiles)
                        {
                            log.Subject = i.FileName;
                            log.LogInformationMessage("Deleting incomplete file.");
                            // A failed delete is swallowed so the remaining incomplete files are
                            // still processed. Only the "Deleting" message is logged for that
                            // file.
                            try
                            {
                                DeleteFile(conn, i.FileID.Value, false);
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                // The deep pass lists incomplete files recorded from the earliest date up to
                // yesterday at midnight. It deletes each one with a positive FileID without
                // looking at MinutesToKeepIncompleteFiles. The listing reads through
                // DbCommon.GetOptions(), while the deletes use conn.
                if (goDeep)
                {
                    foreach (DbFileInfo i in DbFile.GetIncompleteFiles(DbCommon.GetOptions(), DateTimeEx.EarliestDate(), DateTimeEx.YesterdayAtMidnight() ))
                    {
                        if (i.FileID > 0)
                        {
                            log.Subject = i.FileName;
                            log.LogInformationMessage("Deleting incomplete file from " + i.RecordedDateTime.ToDisplayString());
                            try
                            {
                                DeleteFile(conn, i.FileID.Value, false);                                
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors that DBHelper.DatabaseIsBusy recognises are dropped silently. Anything
                // else is logged with its duration, without a notification.
                if (!DBHelper.DatabaseIsBusy(ex))
                {
                    log.Benchmark = b.Duration;
                    log.LogErrorMessage(ex);
                }
            }
        }

       /// <summary>
       /// Deletes one log type older than daysToKeep business days and adds its results to the
       /// caller's accumulators. sbBench gets "Type:duration, ", sbMsg gets "(count label logs
       /// before date) " and totalCount grows by the deleted count. Block size, delete count and
       /// wait time come from PurgeOptions unchanged.
       /// </summary>
       private static void PurgeLogByType(ref int totalCount, ref StringBuilder sbMsg, ref StringBuilder sbBench, PurgeOptions o, int daysToKeep, ELogType logType)            
       {
           // ItemInformation and Information get the short labels "Item" and "Info"; every other
           // type uses its enum name, for example "Warning".
           String typeDesc = (logType == ELogType.ItemInformation) ? "Item" : (logType == ELogType.Information) ? "Info" : logType.ToString();
           try
           {
               MelsaRia.Tools.Benchmark b = new MelsaRia.Tools.Benchmark();
               // The cutoff is midnight of the business day daysToKeep business days back, so a
               // day's logs are judged as a whole. If X9Calendar returns no date, .Value throws
               // into the wrapper below.
               DateTime onOrBeforeDate = X9Calendar.BusinessDaysAgo(daysToKeep).Value.AtMidnight();
               SqlOptions sqlOptions = DbCommon.GetOptions();
               sqlOptions.CommandTimeout = 120;
               int deleteCount = DbLog.DeleteLog(sqlOptions, onOrBeforeDate, logType, o.DeleteLogBlockSize, o.NumberOfLogDeletes, o.WaitBetweenLogsDeletesMs);
               sbBench.AppendFormat("{0}:{1}, ", logType, b.Duration);
               sbMsg.AppendFormat("({0} {1} logs before {2}) ", deleteCount, typeDesc, onOrBeforeDate.ToShortDateString());
               totalCount = totalCount + deleteCount;

           }
           catch (Exception ex)
           {
               // Any failure is rewrapped with the type label and rethrown. In PurgeLog this means
               // one failing type stops every type after it.
               throw new Exception("Unable to delete logs for " + typeDesc, ex);
           }
       }

        /// <summary>
        /// Purges activity logs type by type when EnableLogPurge is set, and otherwise only logs
        /// that purging is disabled. The option text is attached as techy info in both cases.
        /// </summary>
        public static void PurgeLog(PurgeOptions o)
        {
            DBLogger log = new DBLogger("Purge Log");
            log.AuditType = EAuditType.Purge;
            try
            {
                log.TechyInfo = o.LogOptionText;
                log.ForceTechyInfo = true; // Log the above option information for auditing

                if (!o.EnableLogPurge)
                {
                    log.LogInformationMessage("Purging logs is disabled.");                    
                }
                else 
                {
                    StringBuilder sbMsg = new StringBuilder();
                    StringBuilder sbBench = new StringBuilder();
                    int totalDeleted = 0;

                    // Always delete Item logs first because there are more of them!
                    PurgeLogByType(ref totalDeleted, ref sbMsg, ref sbBench, o, o.DaysToKeepItemLogs, ELogType.ItemInformation);
                    // After Item logs, the order is Info, Warning, Error, Techy. Each type uses
                    // its own retention setting, so error logs can be kept longer than
                    // informational ones.
                    PurgeLogByType(ref totalDeleted, ref sbMsg, ref sbBench, o, o.DaysToKeepInfoLogs, ELogType.Information);
                    PurgeLogByType(ref totalDeleted, ref sbMsg, ref sbBench, o, o.DaysToKeepWarningLogs, ELogType.Warning);
                    PurgeLogByType(ref totalDeleted, ref sbMsg, ref sbBench, o, o.DaysToKeepErrorLogs, ELogType.Error);
                    PurgeLogByType(ref totalDeleted, ref sbMsg, ref sbBench, o, o.DaysToKeepTechyLogs, ELogType.Techy);

                    // One summary message reports the total and the per-type breakdown, for
                    // example "Purged 1200 activity logs. (1000 Item logs before ...) (200 Info
                    // logs before ...)".
                    log.Benchmark = sbBench.ToString();
                    log.LogInformationMessage(String.Format("Purged {0} activity logs. {1}", totalDeleted, sbMsg));
                }
            }
            catch (Exception ex)
            {
                // Reached when a PurgeLogByType wrapper is thrown. Logs already deleted for
                // earlier types stay deleted, but no summary or benchmark is written.
                log.LogErrorMessage(ex,"Error purging activity log");
                Notification.Error(ex, "Purge Activity Log", log.LastMessage);
            }
        }

        /// <summary>
        /// Delegates to X9Calendar.Purge and logs how many business days it removed. A failure is
        /// logged and notified, not rethrown.
        /// </summary>
        public static void PurgeCalendar()
        {
            DBLogger log = new DBLogger("Purge Calendar");
            log.AuditType = EAuditType.Purge;
            Benchmark b = new Benchmark();
            try
            {
                int daysDeleted = X9Calendar.Purge(DbCommon.GetOptions());
                log.LogInformationMessage(String.Format("Deleted {0} old business day(s) in calendar", daysDeleted));
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error purging calendar");
                Notification.Error(ex, "Purge Calendar", log.LastMessage);
            }
        }
        /// <summary>
        /// Deletes files in strFolder, and optionally its subfolders, that have not been accessed
        /// within busDays business days, and returns the number of files removed. It returns 0 when
        /// the folder is missing or X9Calendar has not yet processed more than busDays business
        /// days, so a short history leaves the folder untouched.
        /// </summary>
        public static int DeleteFilesInFolder(String strFolder, int busDays, bool delSubDirs)
        {
            int count = 0;
            DBLogger log = new DBLogger();
            try
            {
                log.AuditType = EAuditType.Purge;
                log.TechyInfo = string.Format("FolderToDelete:{0} BusDays:{1}",strFolder,busDays);
                log.ForceTechyInfo = false;

                if (!Directory.Exists(strFolder))
                    return 0;

                // With busDays 10 and 8 processed business days, nothing is deleted. With 11
                // processed days, the cutoff is BusinessDaysAgo(10) and files last accessed before
                // it go.
                if (X9Calendar.ProcessedBusinessDayCount > busDays)
                {
                    DateTime businessDaysAgo = X9Calendar.BusinessDaysAgo(busDays).Value;

                    foreach (String s in Directory.GetFiles(strFolder))
                    {
                        FileInfo info = new FileInfo(s);
                        // Files ending in ".sql" are never deleted here. The suffix test is
                        // case-sensitive, and age uses LastAccessTime, not the write time.
                        if (!s.EndsWith(".sql") && info.LastAccessTime < businessDaysAgo)
                        {
                            File.Delete(s);
                            count++;
                        }
                    }
                    if (delSubDirs)
                    {
                        DirectoryInfo diInfo = new DirectoryInfo(strFolder);
                        // Each direct subfolder is judged by its own LastAccessTime and removed
                        // recursively. The count adds only the files directly inside that
                        // subfolder, not files in deeper folders.
                        foreach (DirectoryInfo di in diInfo.GetDirectories())
                        {
                            int fileCount = Directory.GetFiles(di.FullName).Length;
                            if (di.LastAccessTime < businessDaysAgo)
                            {
                                Directory.Delete(di.FullName, true);
                                count = count + fileCount;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An error stops the scan, but the number of deletions already made is still
                // returned.
                log.LogErrorMessage(ex, "Error purging files in folder");
            }
            return count;
        }
        /// <summary>
        /// Deletes archived ICL and image files by last access time measured in business days, with
        /// a separate retention for returns. It then removes empty direct subfolders and returns
        /// the number of files deleted.
        /// </summary>
        public static int DeleteICLFilesInFolder(String strFolder, PurgeOptions o)
        {
            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Purge;
            int processedBusinessDayCount;
            int fileDeletedCount = 0;
            if (!Directory.Exists(strFolder))
                return 0;
            String[] files = Directory.GetFiles(strFolder);
            log.LogInformationMessage(String.Format("Keeping forward item images (and ICL files) for {0} days in disk archive. Keeping return item images for {1} days.", o.DaysToKeepFilesOnDisk, o.DaysToKeepReturnFilesOnDisk));
            
            // With no processed business days nothing is deleted. The retention message above is
            // still logged first.
            processedBusinessDayCount = X9Calendar.ProcessedBusinessDayCount;
            if (processedBusinessDayCount == 0)
                return 0;            

            foreach (String fileName in files)
            {                
                try
                {
                    FileInfo info = new FileInfo(fileName);
                    log.Subject = X9Common.DisplayFileName(fileName);

                    // daysOld counts calendar days and only appears in the log message; the delete
                    // decision uses business days.
                    int daysOld = (DateTime.Now - info.LastAccessTime).Days;

                    // default to purging based on the processed business day count
                    int daysToKeep = o.DaysToKeepFilesOnDisk;
                    // Return detection is a case-sensitive substring test on the full path from
                    // Directory.GetFiles, so folder names in that path are matched too.
                    if (fileName.Contains("RET_") || fileName.Contains("RETURN"))
                    {
                        // purge sooner if the file is a return
                        daysToKeep = o.DaysToKeepReturnFilesOnDisk;   
                    }
                    // With DaysToKeepFilesOnDisk 30 and 25 processed business days, everything is
                    // kept. With 31 processed days, a file last accessed before
                    // BusinessDaysAgo(30) is deleted.
                    if (processedBusinessDayCount > daysToKeep)
                    {
                        DateTime businessDaysAgo = X9Calendar.BusinessDaysAgo(daysToKeep).Value;

                        if (info.LastAccessTime < businessDaysAgo)
                        {
                            File.Delete(fileName);                           
                            log.LogInformationMessage(String.Format("Purging file in archive. {0} days old.", daysOld));
                            fileDeletedCount++;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Each file has its own try, so one failing file is logged and the rest
                    // continue.
                    log.LogErrorMessage(ex, "Error purging file in archive");
                }
            }

            // Now clean up empty folders
            DirectoryInfo directory = new DirectoryInfo(strFolder);
            // Only the direct subfolders that hold no files and no subfolders are removed. This
            // part sits outside the per-file try block.
            foreach (DirectoryInfo di in directory.EnumerateDirectories())
            {
                if (di.GetFiles().Length == 0 && di.GetDirectories().Length == 0)
                    di.Delete();
            }
            return fileDeletedCount;
        }
        /// <summary>
        /// Deletes the database records and the disk files of forward or return ICL files older
        /// than the retention, and returns how many were purged. An error ends the loop and is
        /// logged and notified, and the count so far is returned.
        /// </summary>
        private static int PurgeFilesInDatabase(int daysToKeep, bool purgeReturnFiles)
        {
            int filesDeleted = 0;
            DBLogger log = new DBLogger();
            log.AuditType = EAuditType.Purge;
            String type = purgeReturnFiles ? "return" : "forward";
            try
            {
                // Count the number of unique business days in the database so that we don't delete old ICL files if we didn't receive files on certain days.
                int busDays = X9Calendar.ProcessedBusinessDayCount;
                if (busDays == 0)
                    return 0;

                // Nothing is purged until more than daysToKeep business days are on record.
                // Otherwise the else branch logs how many days exist.
                if (busDays > daysToKeep)
                {
                    // With daysToKeep 30, this uses BusinessDaysAgo(29), one business day nearer
                    // than the disk purges use for the same setting. The result is the date bound
                    // passed to DbFile.GetFiles.
                    DateTime onOrBeforeDate = X9Calendar.BusinessDaysAgo(daysToKeep - 1).Value;
                    log.TechyInfo = String.Format("{0} business days from {1} to {2}", busDays, X9Calendar.EarliestBusinessDayText, X9Calendar.LatestBusinessDayText);
                    log.LogInformationMessage(String.Format("Purging {0} files received before {1}...  Keeping {0} files for {2} business days.", type, onOrBeforeDate, daysToKeep));

                    Benchmark b = new Benchmark();
                    var options = new SqlOptions
                    {
                        Log = log,
                    };
                    // Each listed file costs one extra IsReturnFile query. The condition below
                    // keeps only files whose return flag equals purgeReturnFiles.
                    foreach (DbFileInfo dbFileInfo in
                        DbFile.GetFiles(
                            options,
                            null,
                            onOrBeforeDate,
                            null
                        )
                    )
                    {
                        // Extra data access!
                        var sqlOptions = new SqlOptions
                        {
                            Log = log
                        };
                        var isReturnFile = DbFile.IsReturnFile(sqlOptions, dbFileInfo.FileID.Value);
                        if ((isReturnFile && purgeReturnFiles) || (!isReturnFile && !purgeReturnFiles))
                        {
                            // Files with a null or non-positive FileID, or a RecordedDateTime not
                            // later than a fixed early cutoff, are skipped and not counted.
                            if (dbFileInfo.FileID > 0 && dbFileInfo.RecordedDateTime > new DateTime(2000, 1, 1))
                            {
                                log.Subject = dbFileInfo.FileName;
                                log.FileRef = dbFileInfo.FileRef;
                                log.LogInformationMessage(String.Format("Purging {0} file (received {1})...", type, dbFileInfo.RecordedDateTime.ToDisplayString()));
                                // The database delete comes first, and the ICL file is removed
                                // from disk only if it still exists. The file counts as purged
                                // either way; the else message reports it as already removed by
                                // the disk archive purge.
                                DeleteFile(sqlOptions.Connection, dbFileInfo.FileID.Value, false);
                                if (File.Exists(dbFileInfo.FullFileName))
                                {
                                    MelsaRia.Internal.axFile.DeleteFile(dbFileInfo.FullFileName, true);
                                    log.LogInformationMessage("Deleted " + type + " ICL file and check images from the disk archive");
                                }
                                else
                                    log.LogInformationMessage("The " + type + " ICL file and check images were previously deleted by disk archive purge");
                                filesDeleted++;
                            }
                        }
                    }
                    log.Benchmark = b.Duration;
                    log.LogInformationMessage(String.Format("Purged {0} {1} files received before {2}", filesDeleted, type, onOrBeforeDate));
                }
                else
                { 
                    log.LogInformationMessage(String.Format("No {0} files deleted. Database currently has {1} business days of ICL files.", type, busDays));                
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Purge for " + type + " files");
                Notification.Error(ex, "Purge", log.LastMessage);
            }
            return filesDeleted;
        }
        /// <summary>
        /// Each step below catches its own errors, so a failed forward purge does not stop the
        /// return, log or calendar purge. This catch mainly sees failures from LoadBusinessDays,
        /// which would skip every step.
        /// </summary>
        public static void Purge(PurgeOptions o)
        {
            DBLogger log = new DBLogger("Purge");
            log.AuditType = EAuditType.Purge;
            Benchmark b = new Benchmark();
            try
            {
                int filesDeleted = 0;
                // Get the archive's business day count and load it into the static X9Calendar (needed for some of the the purge options)
                X9Calendar.LoadBusinessDays(true, DateTime.Now.AddMinutes(1));

                // Forward files are purged with their own retention setting before return files.
                // Both counts go into the final message.
                filesDeleted += PurgeFilesInDatabase(o.DaysToKeepFilesInDatabase, false);               // Delete old forward files (if any exist)
                filesDeleted += PurgeFilesInDatabase(o.DaysToKeepReturnFilesInDatabase, true);          // Delete old return files (if any exist)                

                PurgeLog(o);

                // Deletes only old business days that are not in the Files table.
                PurgeCalendar();
                
                log.Benchmark = b.Duration;
                log.LogInformationMessage(String.Format("Purge completed. Deleted {0} ICL files from the database.", filesDeleted));
                // Free space is checked after the deletions, so the warning reflects the space
                // just reclaimed. GC.Collect then runs at the end of the run.
                EvaluateFreeSpace();
                GC.Collect();
            }
            catch (Exception ex)
            {
                log.Benchmark = b.Duration;
                log.LogErrorMessage(ex);
                Notification.Error(ex, "Purge", log.LastMessage);
            }

        }
        
        /// <summary>
        /// Runs each retry selected by the task's flags for t.FileID, in this order: rematch,
        /// adjustments, posting notes, holds, then move flag. Any exception stops the steps after
        /// it and is logged and notified.
        /// </summary>
        public static void RetryItems(RetryItemsTask t )
        {
            DBLogger log = new DBLogger("Retry Items");
            try
            {
                log.TechyInfo = t.XmlTask.ToString();
                log.ForceTechyInfo = true; // Log the above option information for auditing
                log.FileID = t.FileID;


                SqlOptions o = DbCommon.GetOptions(X9Settings.ConnectionString);
                if (t.RematchUnmatchedItems)
                {
                    Int32 itemsWithRematchMatchCode = DbItem.RematchUnmatchedItems(o, t.FileID);
                    // Negative counts returned from the database are shown as 0 in the message.
                    log.LogInformationMessage(EAuditType.Server, String.Format("Rematching {0} items from the unmatched and exception queues", itemsWithRematchMatchCode < 0 ? 0 : itemsWithRematchMatchCode));
                }                
                if ( t.RetryMemberAdjustFailures )
                {
                    Int32 retryItemCount = DbItemAdjustment.RetryMemberFailures(o, t.FileID);
                    log.LogInformationMessage(EAuditType.Server,String.Format("Retrying adjustments for {0} items that had previous failed", retryItemCount < 0 ? 0 : retryItemCount));
                }
                if(t.RetryPostingNoteFailures)
                {
                    List<AccountNoteInfo> unpostedNotes = DbAccountNote.GetPostingNoteFailures(o, t.FileID);
                    log.LogInformationMessage(EAuditType.Server, String.Format("Retrying posting notes for {0} items that had previous failed", unpostedNotes.Count));
                    // Each note is reposted through a fresh X9Item built from its ItemIdentifier.
                    // A failure on one note ends the whole method, including the later retry
                    // steps.
                    foreach (AccountNoteInfo n in unpostedNotes)
                    {
                        X9Item i = new X9Item(X9Settings.ConnectionString, n.ItemIdentifier);
                        i.ItemIdentifier = n.ItemIdentifier;
                        i.PostNote(n, false);                        
                    }
                }
                if(t.RetryHoldFailures )
                {
                    List<Int64> unpostedItems = DbItem.GetUnpostedNotesItemIDs(o, t.FileID);
                    log.LogInformationMessage(EAuditType.Server, String.Format("Retrying holds for {0} items that had previous failed", unpostedItems.Count));
                    // The business unit is looked up once, from the routing rules'
                    // savings-and-checking category, and is used for every item's hold.
                    BusinessUnit eligibleBU = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                    foreach (Int64 _ItemID in unpostedItems)
                    {
                        X9Item i = new X9Item(X9Settings.ConnectionString, EItemType.ReturnItem, _ItemID);                        
                        ItemDetail d = i.GetDetail(null);
                        String letter;
                        // The letter returned through the out parameter is not used here.
                        i.PlaceHoldAndLetterForRedeposit(
                                                        d.PrimaryAccount,
                                                        d.RRN,
                                                        d.CheckNumber, 
                                                        eligibleBU,
                                                        out letter,
                                                        false
                                                        );
                    }
                }
                if (t.MoveItemToException)
                {
                    // This only records the file ID in X9Settings; no items are moved by this
                    // method. QueueMoveItemsToExceptionSubqueue sends tasks with this flag set.
                    X9Settings.FileIDtoMoveRoutingItemsToException = t.FileID;
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error retrying items.");
                Notification.Error(ex, "Retry Items", log.LastMessage);
            }
        }

        public static Boolean IsIdle(int seconds)
        {
            return DbLog.IsIdle(DbCommon.GetOptions(), seconds);
        }

       
        /// <summary>
        /// Deletes one block of items belonging to files flagged for deletion, but only after DbLog
        /// reports idle for the configured seconds. It then removes file records whose items are
        /// all gone and logs which files are still pending.
        /// </summary>
        public static void BackgroundDeleteBlock()
        {
            DBLogger log = new DBLogger();
            log.Subject = "Background Delete";
            try
            {
                Boolean trace = false;
                SqlOptions o = DbCommon.GetOptions();
                o.NumberOfTries = 1;       // don't retry this long deadlock prone command
                o.CommandTimeout = 600;        // we need to wait for deadlocks to clear

                if (!DbLog.IsIdle(o,X9Settings.BackgroundDeleteIdleSeconds))                             // quit if app is working
                    return;
                
                MelsaRia.Tools.Benchmark b = new MelsaRia.Tools.Benchmark();
                // If the block delete reports 0, the run ends with no logging.
                if (DbFile.BackgroundDeleteBlock(o, X9Settings.BackgroundDeleteBlockSize) > 0)
                {
                    List<DbFileInfo> files = DbFile.GetFilesFlaggedForDeletion(o);
                    if (files.Count() == 0)
                        return;         // There are no files that are completely gone yet.

                    foreach (DbFileInfo file in files)
                    {
                        // Only files with no forward and no return items left are deleted, here
                        // with force true and a new ConnectionInfo. A null FileID is sent as -1.
                        if (file.ReturnItemCount == 0 && file.ItemCount == 0)
                        {
                            X9Maintain.DeleteFile(new ConnectionInfo(), file.FileID.GetValueOrDefault(-1), true);
                            trace = true;
                        }
                    }

                    // The summary is written when at least one file was removed or SQL tracing is
                    // on. It lists only files still holding items, for example "X.ICL(500 Items
                    // Left) "; an empty list gives the "No files" text.
                    if (trace || X9Settings.TraceSQL)   // Audit Delete File (Server) or do some performance tracing
                    {
                        if (files.Count > 0)
                        {
                            String s = "";
                            StringBuilder sb = new StringBuilder();
                            foreach (DbFileInfo file in files)
                            {
                                if (file.ReturnItemCount + file.ItemCount > 0)
                                    sb.AppendFormat("{0}({1} Items Left) ", file.FileName, file.ItemCount + file.ReturnItemCount);
                            }
                            log.Subject = "Background Delete";
                            log.TechyInfo = string.Format("BackgroundDeleteBlockSize:{0} BackgroundDeleteIdleSeconds:{1}",X9Settings.BackgroundDeleteBlockSize, X9Settings.BackgroundDeleteIdleSeconds);
                            log.ForceTechyInfo = true;
                            log.Benchmark = b.Duration;
                            if (sb.Length == 0)
                                s = "No files are currently being deleted.";
                            else
                                s = "Remaining files waiting for deletion: " + sb.ToString();

                            // With TraceSQL on, the summary goes out as a techy message under the
                            // Purge audit type; otherwise it is an information message.
                            if (X9Settings.TraceSQL)
                            {
                                log.AuditType = EAuditType.Purge;
                                log.LogTechyMessage(s);
                            }
                            else
                                log.LogInformationMessage(EAuditType.Purge, s);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error purging items for file deletion.");
            }
        }
        public static Int64 ForwardItemCount()
        {
            return ForwardItemCount(null);
        }
        public static Int64 ForwardItemCount(Nullable<Int64> _FileID)
        {
            Nullable<Int64> itemCount = 0;
            DBLogger log = new DBLogger("Count Forward Items");
            try
            {
                 List<SqlParameter> parms = new List<SqlParameter>();                
                 parms.Add(SqlParameterEx.CreateAsBigInt("@FileID", _FileID, ParameterDirection.Input));
                 itemCount = DbCommon.ExecuteFunctionAsLong(DbCommon.GetOptions(X9Settings.ConnectionString), "_fnForwardItemCount", parms);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to count forward items.");
            }
            if (itemCount != null)
                return itemCount.GetValueOrDefault();
            else
                return 0;
        }
        public static Int64 ReturnItemCount()
        {
            return ReturnItemCount(null);
        }
        /// <summary>
        /// Same pattern as ForwardItemCount, using _fnReturnItemCount: a logged failure or a null
        /// result returns 0.
        /// </summary>
        public static Int64 ReturnItemCount(Nullable<Int64> _FileID)
        {
            Nullable<Int64> itemCount = 0;
            DBLogger log = new DBLogger("Count Return Items");
            try
            {
                SqlOptions o = DbCommon.GetOptions(X9Settings.ConnectionString);
                List<SqlParameter> parms = new List<SqlParameter>();
                parms.Add(SqlParameterEx.CreateAsBigInt("@FileID", _FileID, ParameterDirection.Input));
                itemCount = DbCommon.ExecuteFunctionAsLong(o, "_fnReturnItemCount", parms);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Unable to count return items.");
            }

            if (itemCount != null)
                return itemCount.GetValueOrDefault();
            else
                return 0;
        }
        /// <summary>
        /// PurgeIncompleteFiles reads this to skip its work while maintenance is flagged.
        /// </summary>
        public static Boolean IsDoingMaintenance()
        {
            return DbVersion.IsDoingMaintenance(DbCommon.GetOptions());
        }
        public static void UpdateDoingMaintenance(Boolean doingMaintenance)
        {
            DbVersion.UpdateDoingMaintenance(DbCommon.GetOptions(), doingMaintenance);
        }
        /// <summary>
        /// Defers the move by sending a RetryItemsTask with MoveItemToException set to the export
        /// queue; nothing is moved here. Errors are only logged.
        /// </summary>
        public static void QueueMoveItemsToExceptionSubqueue(Int64 fileID)
        {
                DBLogger log = new DBLogger("Queue Move");
                try
                {
                    log.FileID = fileID;
                    RetryItemsTask t = new RetryItemsTask();
                    t.FileID = fileID;
                    t.MoveItemToException = true;
                    X9TaskQueue.TaskSend(X9Settings.ConnectionString, t.XmlTask, EQueueType.ExportQueue);
                    log.LogInformationMessage("Queued moving items in routing queue to exception subqueue");
                }
                catch (Exception ex)
                {
                    log.LogErrorMessage(ex, "Error queuing move items in routing queue to exception subqueue");
                }
        }
        /// <summary>
        /// Moves one file's items through DbItem. A missing FileID throws into the local catch, so
        /// the caller gets 0 and a logged error rather than an exception.
        /// </summary>
        public static Int32 MoveItemsToExceptionSubqueue(Nullable < Int64 > _FileID )
        {
            Nullable<Int32> count = 0;
            DBLogger log = new DBLogger();
            try
            {
                if(!_FileID.HasValue)
                    throw new Exception("FileID not set");
                SqlOptions o = DbCommon.GetOptions();
                count = DbItem.MoveItemsToExceptionSubqueue(o, _FileID.Value);
                log.LogInformationMessage(String.Format("Moved {0} items with routing errors to the exception subqueue." ,count));
 
           }
           catch(Exception ex)
           {
                    log.LogErrorMessage(ex, "Unable to move items to the exception subqueue.");
           }
            if (count != null)
                    return count.Value;
                else
                    return 0;
        }
        /// <summary>
        /// Closes return items stuck in the Verify, Research, Holder, Cashier or Manager statuses
        /// whose cash letter business date is at least 60 days old. Each is marked Completed with
        /// the close status below, and the run logs each item plus a summary per business unit.
        /// </summary>
        public static void AutoCloseIncompleteItems()
        {
            DBLogger log = new DBLogger();
            Benchmark b = new Benchmark();

            try
            {
                // A run at 14:00 on day D gives a cutoff of 14:00 on D minus 60. The query
                // criterion uses only the date part, while the per-item check below compares the
                // full value.
                DateTime dateToSearch = DateTime.Now.AddDays(-60);
                X9Query sqlSrv = new X9Query(X9Settings.ConnectionString);
                QueryOptions o = new QueryOptions();
                o.AuditType = EAuditType.Purge;
                List<ItemDetailCriteria> list = new List<ItemDetailCriteria>();
                list.Add(new ItemDetailCriteria(EItemDetailField.CashLetterBusinessDate, DateTimeEx.EarliestDate().ToShortDateString(), dateToSearch.ToShortDateString(), EFieldOrder.NoOrder));
                List<String> statuses = new List<String>();
                // Statuses are passed to the criterion as their integer values rendered as
                // strings.
                statuses.Add(((int)EItemStatus.Verify).ToString());
                statuses.Add(((int)EItemStatus.Research).ToString());
                statuses.Add(((int)EItemStatus.Holder).ToString());
                statuses.Add(((int)EItemStatus.Cashier).ToString());
                statuses.Add(((int)EItemStatus.Manager).ToString());
                list.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, statuses, EFieldOrder.NoOrder));
                // This sort-only criterion orders results by ItemCategoryID ascending and filters
                // nothing.
                ItemDetailCriteria sortCriteria = new ItemDetailCriteria();
                sortCriteria.SortFieldOnly = true;
                sortCriteria.FieldTag = EItemDetailField.ItemCategoryID;
                sortCriteria.FieldOrder = EFieldOrder.Ascending;
                list.Add(sortCriteria);

                List<EItemDetailField> itemFields = new List<EItemDetailField>
                     {
                         EItemDetailField.ReturnItemID,
                         EItemDetailField.ItemCategoryID,
                         EItemDetailField.ReturnRef,
                         EItemDetailField.AccountNum,
                         EItemDetailField.ItemAmount,
                         EItemDetailField.ItemStatus,
                         EItemDetailField.CashLetterBusinessDate
                     };
                List<ItemDetail> items = sqlSrv.GetItemDetailP(o, list, itemFields, EItemType.ReturnItem,false);
                if(items.Count == 0)
                {
                    log.Benchmark = b.Duration;
                    log.LogInformationMessage(EAuditType.Purge,"No incomplete items to close");
                    return;
                }
                // Holds one counter per ItemCategoryID from 0 to 19. Each index is later looked up
                // as a business unit for the summary.
                int[] iBuCount = Enumerable.Repeat(0, 20).ToArray();
                foreach (ItemDetail i in items)
                {
                    Benchmark itemBench = new Benchmark();
                    X9Item item = new X9Item(X9Settings.ConnectionString, i.ItemIdentifier);
                    // Each item has its own try, so one failing update is logged against that item
                    // and the loop continues.
                    try
                    {
                        log.ForceTechyInfo = true; // Log the following option information for auditing
                        log.TechyInfo = string.Format("OldDate:{0} CLBusinessDate:{1} ItemStatus:{2}", dateToSearch, i.CashLetterBusinessDate.DefaultIfEmpty("NA","G"), i.ItemStatus);

                        // These checks re-verify the query result before updating. A throw lands
                        // in the per-item catch and that item is left unchanged.
                        if (!i.CashLetterBusinessDate.HasValue)
                            throw new Exception("Cashletter business date (return date) is null");
                        if (i.CashLetterBusinessDate > dateToSearch)
                            throw new Exception("Cashletter business date it not old enough");
                        ItemUpdateInfo iu = new ItemUpdateInfo();
                        iu.Reservation = EReservation.NoRequirement;
                        iu.ItemStatus = EItemStatus.Completed;
                        ItemUpdateExInfo ie = new ItemUpdateExInfo();
                        ie.Reservation = EReservation.NoRequirement;
                        ie.CloseStatus = ECloseStatus.ClosedByDALSANO;
                        item.Update(iu, ie);
                        // Items with a null or out-of-range ItemCategoryID are still closed, but
                        // they are logged as an error and left out of the summary.
                        if(i.ItemCategoryID != null && i.ItemCategoryID < iBuCount.Count())
                            iBuCount[i.ItemCategoryID.Value] ++ ;
                        else
                            log.LogErrorMessage("Unable to count item in auto close totals for business unit " +  i.ItemCategoryName);
                        log.Benchmark = itemBench.Duration;
                        log.LogItemInformationMessage(item.ItemIdentifier, EAuditType.Purge,i.ItemCategoryID, String.Format("Automatically moved incomplete item from {0} subqueue to the completed queue. Returned {1}", i.ItemStatus, i.CashLetterBusinessDate.ToMMDDYYYY("NA")));
                    }
                    catch (Exception ex)
                    {
                        log.Benchmark = itemBench.Duration;
                        log.LogErrorMessage(ex, item.ItemIdentifier, EAuditType.Purge, i.ItemCategoryID, "Error auto closing item");
                    }
                }
                StringBuilder sbISummarizeResults = new StringBuilder("Incomplete items older than 60 days were automatically closed: ");
                for (int i = 0; i < iBuCount.Count(); i++)
                {
                    if(iBuCount[i] > 0 )
                    {
                        BusinessUnit bu = X9Settings.GetBusinessUnit(i);
                        sbISummarizeResults.AppendFormat("{0} ({1} items closed) ", bu.BusinessUnitName, iBuCount[i]);
                    }
                }
                // The logger is reused from the loop, so ForceTechyInfo and the last item's
                // TechyInfo remain set for the summary; only Item is cleared.
                log.Item = null;
                log.Benchmark = b.Duration;
                log.LogInformationMessage(sbISummarizeResults.ToString());
            }
            catch (Exception ex)
            {
                log.Benchmark = b.Duration;
                log.LogErrorMessage(ex, "Error closing incomplete items");
            }
        }
        /// <summary>
        /// Logs a warning when the work folder fails the free space check, and also sends a
        /// notification when the result's Notify is set. Errors are logged, not rethrown.
        /// </summary>
        public static void EvaluateFreeSpace()
        {
            DBLogger log = new DBLogger();
            Benchmark b = new Benchmark();
            try
            {                    
                DiskDrive.DiskSpaceResult r = DiskDrive.EvaluateFreeSpace(X9Settings.WorkFolder, 10737418240);     // 10 GB
                if(!r.Passed)
                {
                    log.Benchmark = b.Duration;
                    log.LogWarningMessage("Disk Space Warning. " + r.Message);
                    if (r.Notify)
                        Notification.Error("Startup-Disk Space Warning", r.Message, null);
                }
            }
            catch (Exception ex)
            {
                log.Benchmark = b.Duration;
                log.LogErrorMessage(ex, "Error evaluating free disk space");
            }
        }
    }
    

}
