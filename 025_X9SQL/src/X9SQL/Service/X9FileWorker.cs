/*
 * Watches up to three configured folders with FileSystemWatcher: inbound, outbound and inbound
 * recovery. Inbound and recovery files go to the pre-file-load queue through Enqueue, which keeps
 * a lock-guarded list of waiting paths so a listed path is not queued again. A timer created with
 * the inbound watcher calls PollFolder, which rescans both folders for files no event reported and
 * uses CleanupFileList to drop paths whose files are gone. Outbound files are handled in full
 * inside their event: they are waited on, moved to a work directory, sent by file copy or FTP,
 * then archived or deleted, or moved to the error directory on failure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Timers;

using MelsaRia.Tools;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Tasks;

namespace X9SQL.Service
{
    internal class X9FileWorker
    {
        private bool m_bIsInitialized = false;
        public string m_strErrorMessage = "";
        /// <summary>
        /// The lock object is static, so all instances share it, while each instance keeps its own
        /// m_WaitingFiles. Watcher events and timer callbacks run on other threads, and every read
        /// or change of the list happens inside this lock.
        /// </summary>
        private static object m_LockWaitingFiles = new object();
        /// <summary>
        /// Holds full paths sent to the pre-file-load queue and not yet dropped. Enqueue adds them,
        /// and removes them when sending fails or a watcher reports the path newly created.
        /// CleanupFileList removes those whose file no longer exists.
        /// </summary>
        private List<string> m_WaitingFiles = new List<string>();
        private FileSystemWatcher m_fswInboundX9WatchFolder = null;
        private FileSystemWatcher m_fswOutboundX9WatchFolder = null;
        private FileSystemWatcher m_fswInboundX9RecoveryWatchFolder = null;
        private DBLogger m_DBLog;
        /// <summary>
        /// Created together with the inbound watcher and disposed with it; its Elapsed handler
        /// calls PollFolder every m_nDirPollingInternal milliseconds. System.Timers.Timer raises
        /// Elapsed on pool threads, so a slow poll can overlap the next one.
        /// </summary>
        private System.Timers.Timer m_InboundTimer = null;

        public X9FileWorker()
        {
            m_DBLog = new DBLogger("File Watcher");
            m_DBLog.AuditType = EAuditType.Email;
        }

        #region Properties

        /// <summary>
        /// An error message that is returned.  It will be empty if no
        /// error exists.
        /// </summary>
        public string ErrorMessage
        {
            get { return m_strErrorMessage; }
        }

        #endregion

        /// <summary>
        /// Each watcher has its events switched off before disposal, and its field is set to null,
        /// which PollFolder checks to decide whether to rebuild. Any exception is logged and makes
        /// the result false, and the watchers after the failing one are left as they were.
        /// </summary>
        public bool ReleaseWatchDirectories()
        {
            bool bRetVal = true;

            try
            {
                if (m_fswInboundX9WatchFolder != null)
                {
                    m_fswInboundX9WatchFolder.EnableRaisingEvents = false; ;
                    m_fswInboundX9WatchFolder.Dispose();
                    m_fswInboundX9WatchFolder = null;
                    m_InboundTimer.Dispose(); // made again with the inbound watcher
                }

                //
                // Outbound
                //
                if (m_fswOutboundX9WatchFolder != null)
                {
                    m_fswOutboundX9WatchFolder.EnableRaisingEvents = false;
                    m_fswOutboundX9WatchFolder.Dispose();
                    m_fswOutboundX9WatchFolder = null;
                }

                //
                // Inbound Recovery
                //
                if (m_fswInboundX9RecoveryWatchFolder != null)
                {
                    m_fswInboundX9RecoveryWatchFolder.EnableRaisingEvents = false; ;
                    m_fswInboundX9RecoveryWatchFolder.Dispose();
                    m_fswInboundX9RecoveryWatchFolder = null;
                }
            }
            catch (Exception ex)
            {
                bRetVal = false;
                m_DBLog.LogErrorMessage(ex);
            }

            return bRetVal;
        }

        /// <summary>
        /// Loop passes 1, 2 and 3 set up the inbound, outbound and recovery watchers in that order,
        /// skipping disabled kinds. sStep records how far setup got and is appended to the error
        /// text, for example "(Loc: InitializeWatchDirectory4b)". An enabled kind with an empty or
        /// missing folder throws, so later kinds are not set up while earlier watchers stay active.
        /// Only the message and step are kept in the rethrown exception, and m_bIsInitialized is
        /// updated only when nothing throws. The result is true when at least one watcher started
        /// and false when no kind is enabled.
        /// </summary>
        public bool InitializeWatchDirectories()
        {
            string sStep = "1";
            bool bRetVal = false;

            try
            {
                sStep = "2";
                FileSystemWatcher fswX9 = null;

                //
                // Create watchers on the X9 directories
                //
                for (int i = 1; i < 4; i++)
                {
                    fswX9 = null;
                    string strWatchDir = "";
                    string sType = "";
                    bool bToProcess = false;
                    switch (i)
                    {
                        case 1:
                            sType = "Inbound X9";
                            bToProcess = ServiceSettings.m_bInboundX937EnableProcessing;
                            strWatchDir = ServiceSettings.m_strInboundX937WatchDir;
                            break;

                        case 2:
                            sType = "Outbound X9";
                            bToProcess = ServiceSettings.m_bOutboundX937EnableProcessing;
                            strWatchDir = ServiceSettings.m_strOutboundX937WatchDir;
                            break;

                        case 3:
                            sType = "Inbound X9 Recovery";
                            bToProcess = ServiceSettings.m_bInboundX937RecoveryEnableProcessing;
                            strWatchDir = ServiceSettings.m_strInboundX937RecoveryWatchDir;
                            break;
                    }

                    if (bToProcess)
                    {
                        // A null folder passes this test and then fails Directory.Exists, which
                        // gives the missing-directory error.
                        if (strWatchDir != string.Empty)
                        {

                            m_DBLog.Subject = strWatchDir;

                            sStep = "3a";
                            if (Directory.Exists(strWatchDir))
                            {
                                sStep = "4a";
                                fswX9 = new FileSystemWatcher();
                                fswX9.InternalBufferSize = ServiceSettings.m_nInternalBufferSize;
                                fswX9.Path = strWatchDir;

                                sStep = "5";
                                switch (i)
                                {
                                    case 1:
                                        fswX9.Created += new FileSystemEventHandler(NewInboundX9FileEvent);
                                        m_fswInboundX9WatchFolder = fswX9;
                                        // The polling timer is created here, so it exists only
                                        // when inbound processing is enabled and its folder was
                                        // found.
                                        m_InboundTimer = new System.Timers.Timer(ServiceSettings.m_nDirPollingInternal);
                                        m_InboundTimer.Elapsed += InboundTimer_Elapsed;
                                        m_InboundTimer.Enabled = true;
                                        m_InboundTimer.Start();
                                        break;

                                    case 2:
                                        fswX9.Created += new FileSystemEventHandler(NewOutboundX9FileEvent);
                                        m_fswOutboundX9WatchFolder = fswX9;
                                        break;

                                    case 3:
                                        fswX9.Created += new FileSystemEventHandler(NewInboundX9RecoveryFileEvent);
                                        m_fswInboundX9RecoveryWatchFolder = fswX9;
                                        break;
                                }

                                fswX9.EnableRaisingEvents = true;

                                m_DBLog.LogTechyMessage("Initiated " + sType + " file watching");
                                sStep = "6";
                                bRetVal = true;
                            }
                            else
                            {
                                sStep = "4b";
                                m_strErrorMessage = sType + " Watch Directory does not exists, so it can not be watched.";
                                throw new Exception(m_strErrorMessage);
                            }
                        }
                        else
                        {
                            sStep = "3b";
                            m_strErrorMessage = "Watch folder property is empty.  Please set it to a valid folder before initializing.";
                            throw new Exception(m_strErrorMessage);
                        }
                    }

                    sStep = "7";
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + "  (Loc: InitializeWatchDirectory" + sStep + ")");
            }

            m_bIsInitialized = bRetVal;
            return bRetVal;
        }

        private void NewInboundX9RecoveryFileEvent(object sender, FileSystemEventArgs e)
        {
            try
            {
                // Recovery files are enqueued with created set, so an older listed entry for the
                // same path does not stop this new file from being queued.
                Enqueue(Path.Combine(((FileSystemWatcher)sender).Path, e.Name), true, true);
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// Called by the inbound timer. It never throws, because the outer catch logs every
        /// failure.
        /// </summary>
        public void PollFolder()
        {
            try
            {
                if (X9Settings.Stopping)
                {
                    return;
                }

                try
                {
                    // A null inbound watcher means it was never started or has been released, and
                    // all watchers are then rebuilt. If inbound processing is disabled the watcher
                    // stays null, reading its Path below throws, and the poll ends with a logged
                    // error.
                    if (m_fswInboundX9WatchFolder == null)
                    {
                        m_DBLog.LogWarningMessage("Resetting the watch folders. Restart application service if this happens often.");
                        ReleaseWatchDirectories();
                        InitializeWatchDirectories();
                    }
                }
                catch (Exception ex22)
                {
                    throw new Exception("Error with inbound watch folder", ex22);
                }

                var path = (string)null;

                try
                {
                    path = m_fswInboundX9WatchFolder.Path;

                    if (path == null)
                    {
                        throw new Exception("Watch folder is null");
                    }
                }
                catch (Exception ex21)
                {
                    throw new Exception("Error getting path for watch folder", ex21);
                }

                // An unreachable inbound folder ends this poll before the recovery folder is
                // scanned.
                if (!Directory.Exists(path))
                {
                    m_DBLog.LogInformationMessage(string.Format("Unable to detect new files. The inbound folder, {0}, is not accessible.", path));
                    return;
                }

                // Inbound files are enqueued before recovery files, and a path already listed is
                // not queued again by either scan.
                EnqueueFilesInFolder(path, false);

                if (m_fswInboundX9RecoveryWatchFolder != null)
                {
                    EnqueueFilesInFolder(m_fswInboundX9RecoveryWatchFolder.Path, true);
                }

                // Listed paths whose files still exist are reported. For example, with a list of a
                // (deleted) and b (present), a is dropped and the message reads "Files still in
                // drop folder: b".
                string[] searchFileNames = CleanupFileList();

                if (searchFileNames.Length > 0)
                {
                    var sb = new StringBuilder("Files still in drop folder:");

                    foreach (var file in searchFileNames)
                    {
                        sb.AppendFormat(" {0}", Path.GetFileName(file));
                    }

                    m_DBLog.LogTechyMessage(sb.ToString());
                }
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage(ex);
            }
        }

        private void InboundTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            PollFolder();
        }

        /// <summary>
        /// Walks the waiting list under the lock, removing paths whose file is gone and returning
        /// the rest in list order. On an error, the error is logged and the paths collected so far
        /// are returned.
        /// </summary>
        private string[] CleanupFileList()
        {
            var retFiles = new List<string>();

            try
            {
                lock (m_LockWaitingFiles)
                {
                    for (int i = 0; i < m_WaitingFiles.Count; i++)
                    {
                        string sFile = m_WaitingFiles[i];

                        if (!File.Exists(sFile))
                        {
                            // remove from search list to save memory
                            m_WaitingFiles.RemoveAt(i);
                            // Steps back after RemoveAt so the entry that shifted into index i is
                            // checked next. With [a gone, b], a is removed at 0, i goes to -1, the
                            // loop increments it to 0, and b is checked.
                            i--;
                        }
                        else
                        {
                            retFiles.Add(sFile);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage(ex, "Error cleaning up file list");
            }

            return retFiles.ToArray();
        }

        /// <summary>
        /// Scans a folder in two passes: pass 1 takes only entries whose returned path starts with
        /// RDTBOFD, and pass 2 takes all the others, so each file reaches Enqueue at most once per
        /// scan. An error for one file is logged and the scan goes on. An unset folder or an
        /// unreadable directory is logged once and ends the scan.
        /// </summary>
        private void EnqueueFilesInFolder(string sFolder, bool forRecovery)
        {
            try
            {
                if (string.IsNullOrEmpty(sFolder))
                {
                    throw new Exception("Folder is not set");
                }

                string[] sFiles = Directory.GetFiles(sFolder);

                if (sFiles != null)
                {
                    for (int pass = 1; pass <= 2; pass++)
                    {
                        foreach (string sFile in sFiles)
                        {
                            try
                            {
                                bool bIsRedepositBOFD = sFile.StartsWith("RDTBOFD");
                                if (((pass == 1) && !bIsRedepositBOFD) || ((pass == 2) && bIsRedepositBOFD))
                                {
                                    continue;
                                }

                                if (X9Maintain.IsDoingMaintenance())
                                {
                                    m_DBLog.Subject = Path.GetFileName(sFile);
                                    m_DBLog.LogWarningMessage("System is doing maintenance.  File will be queued but not processed until maintenance is complete.");
                                }

                                // A failed Enqueue ends the whole scan, both passes included, and
                                // the remaining files wait for the next poll.
                                if (!Enqueue(sFile, forRecovery))
                                {
                                    return;
                                }
                            }
                            catch (Exception ex)
                            {
                                m_DBLog.LogErrorMessage(ex, "Error enqueuing");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// Processes an outbound file entirely inside the watcher event. After the first move,
        /// sFileName holds the work-directory path, so later steps and the error-directory move act
        /// on wherever the file currently is.
        /// </summary>
        private void NewOutboundX9FileEvent(object source, FileSystemEventArgs e)
        {
            string sFileName = Path.Combine(((FileSystemWatcher)source).Path, e.Name);
            m_DBLog.Subject = e.FullPath;

            try
            {
                // If the file does not become complete within the configured sleeps and tries, the
                // failure is logged and the file is left where it arrived.
                if (!axFile.PauseUntilFileComplete(sFileName,
                    X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries, false,
                    X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries))
                {
                    m_DBLog.LogErrorMessage("Failed to open new Oubound X9 file (" + e.FullPath + "). Abort processing of this file.", (string)null);
                    return;
                }

                m_DBLog.LogInformationMessage("Received new Outbound X9 file (" + e.FullPath + "). About to begin processing.");

                string strOutboundX9WorkDir = ServiceSettings.m_strOutboundX937WorkDir;
                string strOutboundX9ErrorDir = ServiceSettings.m_strOutboundX937ErrorDir;
                string strOutboundX9SendLoc = ServiceSettings.m_strOutboundX937SendLocation;

                // Both directories are checked before the file is moved. A missing error directory
                // also makes the error-directory move in the catch fail, and that failure is
                // logged.
                if (!Directory.Exists(strOutboundX9WorkDir))
                {
                    m_strErrorMessage = "Invalid Outbound X9 Work directory (" + strOutboundX9WorkDir + ").";
                    throw new Exception(m_strErrorMessage);
                }

                if (!Directory.Exists(strOutboundX9ErrorDir))
                {
                    m_strErrorMessage = "Invalid Outbound X9 Error directory (" + strOutboundX9ErrorDir + ").";
                    throw new Exception(m_strErrorMessage);
                }

                // Move the file to the work directory
                sFileName = axFile.MoveFile(sFileName, strOutboundX9WorkDir,
                    X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
                    X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

                // A transport value other than FileCopy or FTP sends nothing, but the
                // archive-or-delete step below still runs.
                switch (ServiceSettings.m_eOutboundX937Transport)
                {
                    case TransportMethod.FileCopy:

                        if (!Directory.Exists(strOutboundX9SendLoc))
                        {
                            throw new Exception("Invalid Outbound X9 Send location/directory (" + strOutboundX9SendLoc + ").");
                        }

                        if (ServiceSettings.m_strOutboundX937ArchiveDir != string.Empty)
                        {
                            // Leave a copy in the work directory
                            axFile.CopyFile(sFileName, strOutboundX9SendLoc);
                        }
                        else
                        {
                            // Move to the SendLocation
                            axFile.MoveFile(sFileName, strOutboundX9SendLoc,
                                X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
                                X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                        }
                        break;

                    case TransportMethod.FTP:
                        var ftp = new FTP();
                        // For FTP, the send-location setting is passed as the connection string,
                        // and the file stays in the work directory for the step below.
                        ftp.UploadFromConnectionString(strOutboundX9SendLoc, sFileName);
                        break;
                }

                // Without an archive directory the work file is deleted. After a FileCopy move it
                // is already gone, and File.Delete does not throw for a missing file.
                if (ServiceSettings.m_strOutboundX937ArchiveDir == string.Empty)
                {
                    File.Delete(sFileName);
                }
                else
                {
                    // A missing archive directory leaves the file in the work directory with only
                    // a warning, and processing is still logged as complete.
                    if (Directory.Exists(ServiceSettings.m_strOutboundX937ArchiveDir))
                    {
                        axFile.MoveFile(sFileName, ServiceSettings.m_strOutboundX937ArchiveDir,
                            X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
                            X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                    }
                    else
                    {
                        m_DBLog.LogWarningMessage("The Outbound X9 archive directory could not be located.  "
                            + "This file will remain in the working directory.  Please correct this in the config file. "
                            + "(File: " + sFileName + ").");
                    }
                }

                m_DBLog.LogInformationMessage("Processing complete for Outbound X9 file (" + e.FullPath + ").");
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage("Error encountered will processing Outbound X9 file (" +
                    e.FullPath + ").  ** DETAILS: " + ex.Message);

                // Attempt to move the causing file into the error directory
                try
                {
                    // The move starts from the work directory if the first move succeeded,
                    // otherwise from the arrival path. A failure here is logged and the file stays
                    // where it is.
                    axFile.MoveFile(sFileName, ServiceSettings.m_strOutboundX937ErrorDir,
                        X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
                        X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                }
                catch (Exception ex2)
                {
                    m_DBLog.LogErrorMessage(ex2);
                }
            }
        }

        /// <summary>
        /// Inbound arrivals are enqueued with created set, so a new file that reuses a listed name
        /// is queued again.
        /// </summary>
        private void NewInboundX9FileEvent(object source, FileSystemEventArgs e)
        {
            try
            {
                // Mono's polling watcher (used when no inotify instance is left) names the file by its full path, which
                // FullPath puts after the folder again; combined with the folder, either name gives the file.
                Enqueue(Path.Combine(((FileSystemWatcher)source).Path, e.Name), false, true);
            }
            catch (Exception ex)
            {
                m_DBLog.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// Returns false only when the task cannot be sent or an error occurs. A path already in
        /// the waiting list is treated as queued and returns true, unless the watcher reports it as
        /// newly created: then the listed entry was an earlier file of that name.
        /// </summary>
        private bool Enqueue(string fileName, bool forRecovery, bool created = false)
        {
            bool retVal = true;
            try
            {
                m_DBLog.Subject = Path.GetFileName(fileName);

                bool bQueue = false;
                // Checking, adding and sending all happen under one lock, so a watcher event and a
                // poll that see the same path at once queue it only once.
                lock (m_LockWaitingFiles)
                {
                    // Dropping the listed entry first makes the Contains test below fail, so a
                    // newly created file is always sent.
                    if (created)
                        m_WaitingFiles.Remove(fileName);
                    if (!m_WaitingFiles.Contains(fileName))
                    {
                        m_WaitingFiles.Add(fileName);
                        bQueue = true;
                    }
                    if (bQueue)
                    {
                        // A new worker is made for each file only to send the task. If TaskSend
                        // throws, the path stays listed, so later polls treat it as already
                        // queued.
                        var preFileLoadWorker = new PreFileLoadTaskWorker();

                        var fileLoadTask = new PreFileLoadTask
                        {
                            FileName = fileName,
                            ForRecovery = forRecovery
                        };

                        if (!preFileLoadWorker.TaskSend(fileLoadTask))
                        {
                            retVal = false;
                            m_DBLog.LogInformationMessage("Cannot queue file for pre processing.");
                            // Removing the path after a failed send lets the next poll offer the
                            // file again, and the false result also stops the current folder scan.
                            m_WaitingFiles.Remove(fileName);
                        }
                        else
                        {
                            m_DBLog.LogTechyMessage("Queued file for pre processing");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = false;
                m_DBLog.LogErrorMessage(ex);
            }

            return retVal;
        }
    }
}
