/*
 * Keeps the concurrent license files up to date in a primary folder and an optional secondary
 * folder while running as a Windows service. Every five seconds a timer calls
 * RefreshTimer_Elapsed, which decides whether a rebuild is due. It checks these reasons in order:
 * no refresh yet, a changed folder, a newer LicMgr modification time, the 1 AM or 1 PM window, and
 * files from the last run gone missing. RefreshAll then deletes files from folders that changed
 * and has Refresher recreate the files in each configured folder. It also records each folder in
 * SettingsServer so later ticks can detect a change. The file-name lists and the refresh
 * timestamps persist between ticks, and timerLock guards them.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.Internal.Licensing;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using MelsaRia.Internal;
using BELTALIA.LicenseServer.Refresh;

namespace BELTALIA.LicenseServer.Service
{
    public class AMPLSService : ServiceBase
    {
        /// <summary>
        /// Stays null until the first Refresh completes without an exception, so the first tick
        /// always rebuilds; it is also passed by reference to IsTimeToRefresh.
        /// </summary>
        private DateTime? m_dtLastRefresh = null;
        /// <summary>
        /// Holds the LicMgr modification time that last triggered a rebuild, so the same timestamp
        /// causes only one refresh.
        /// </summary>
        private DateTime? m_dtLicMgrLastModified = null;
        private IContainer components = null;
        /// <summary>
        /// System.Timers.Timer raises Elapsed on thread-pool threads, so without this lock a slow
        /// refresh could overlap the next five-second tick and race on the shared lists and
        /// timestamps.
        /// </summary>
        private static readonly object timerLock = new Object();
        /// <summary>
        /// Holds the files Refresher produced for each folder on the last rebuild; FilesStillExist
        /// checks them and RefreshAll clears them before rebuilding.
        /// </summary>
        List<string> m_sPrimaryFileNames = new List<string>();
        List<string> m_sSecondaryFileNames = new List<string>();

        public AMPLSService()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Missing a license-server license only logs a warning and the timer still starts, because
        /// each tick checks again and does nothing until the machine qualifies.
        /// </summary>
        public void StartMe()
        {
            axLogging.LogInformationMessage("Starting license server...");

            if (BeltaliaLM.LicServer_IsLicenseServer() != 1)
            {
                axLogging.LogWarningMessage("A License Server license is required.");
            }

            // Interval is 5000 ms, and AutoReset is left at its default of true, so Elapsed fires
            // repeatedly and not just once.
            System.Timers.Timer refreshTimer = new System.Timers.Timer(5000);
            refreshTimer.Elapsed += new System.Timers.ElapsedEventHandler(RefreshTimer_Elapsed);
            refreshTimer.Enabled = true;
            refreshTimer.Start();
            axLogging.LogInformationMessage("License Server started.  Version " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
        }

        public void StopMe()
        {
        }

        protected override void OnStart(string[] args)
        {
            StartMe();
        }

        protected override void OnStop()
        {
            StopMe();
        }

        /// <summary>
        /// Creates the folder if needed, then lets Refresher replace the list through its out
        /// parameter. m_dtLastRefresh moves only when no exception was thrown; exceptions are
        /// logged and swallowed here.
        /// </summary>
        private void Refresh(string sFolder, ref List<string> sLicenseFileNames)
        {
            try
            {
                if (Directory.Exists(sFolder) == false) { Directory.CreateDirectory(sFolder); }

                Refresher.RefreshRoamingUserLicenses(sFolder, out sLicenseFileNames);

                m_dtLastRefresh = DateTime.Now;
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// An empty current folder counts as unchanged, and it raises a warning only if a previous
        /// folder was recorded. Other paths are compared case-insensitively through ToUpper, so
        /// "C:\Lic" and "c:\lic" count as the same folder.
        /// </summary>
        private bool FolderChanged(string sFolder, string sLastFolder)
        {
            if (string.IsNullOrEmpty(sFolder))
            {
                if (!string.IsNullOrEmpty(sLastFolder))
                {
                    axLogging.LogWarningMessage("The folder from the registry is empty.  This is either because the registry cannot be accessed or the folder is supposed to be empty.");
                }
                return false;
            }
            
            return sFolder.ToUpper() != sLastFolder.ToUpper();
        }

        private bool PrimaryFolderChanged()
        {
            string sFolder = BeltaliaLM.GetServerPath();
            return FolderChanged(sFolder, SettingsServer.Default.LastPrimaryFolder);
        }
        private bool SecondaryFolderChanged()
        {
            string sFolder = BeltaliaLM.GetServerPath2();
            return FolderChanged(sFolder, SettingsServer.Default.LastSecondaryFolder);
        }

        /// <summary>
        /// Must run before RefreshAll saves the new folders, because it deletes from the folders
        /// still recorded in SettingsServer from the previous rebuild.
        /// </summary>
        private void DeleteOldLicenses()
        {
            string sPrimary = "";
            string sSecondary = "";
            try
            {
                if (PrimaryFolderChanged()) { Refresher.DeleteRoamingUserLicenses(SettingsServer.Default.LastPrimaryFolder); }
                if (SecondaryFolderChanged()) { Refresher.DeleteRoamingUserLicenses(SettingsServer.Default.LastSecondaryFolder); }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(string.Format("Unable to delete old licenses for {0} {1}. {2}", sPrimary, sSecondary, ex.Message));
            }
        }

        /// <summary>
        /// Returns true when the folder is empty or does not exist, so an absent folder never
        /// forces a rebuild. It returns false as soon as any listed file is missing; an empty list
        /// returns true.
        /// </summary>
        private bool FilesStillExist(ref List<string> sLicenseFileNames, string strFolder)
        {
            bool ret = true;
            try
            {
                bool bRefreshNow = false;
                if (!string.IsNullOrEmpty(strFolder))
                {
                    if (Directory.Exists(strFolder)) { bRefreshNow = true; }
                }
                if (bRefreshNow)
                {
                    foreach (string strFilename in sLicenseFileNames)
                    {
                        if (File.Exists(strFilename) == false) { ret = false; break; }
                    }
                }
            }
            catch (Exception ex) { axLogging.LogErrorMessage(ex); }
            return ret;
        }

        /// <summary>
        /// A missing primary path returns before the secondary block runs, so the secondary folder
        /// is refreshed only when a primary folder is configured.
        /// </summary>
        private void RefreshAll()
        {
            string sPath = "";
            string sPath2 = "";

            try
            {
                DeleteOldLicenses();
                m_sPrimaryFileNames.Clear();
                m_sSecondaryFileNames.Clear();

                try
                {
                    sPath = BeltaliaLM.GetServerPath();
                    if (string.IsNullOrEmpty(sPath))
                    {
                        axLogging.LogWarningMessage("Primary server location is not configured so concurrent licenses cannot be created.");
                        return;
                    }
                    Refresh(sPath, ref m_sPrimaryFileNames);

                    // Saved after Refresh so the next tick's FolderChanged compares against this
                    // path; Refresh logs its own errors, so the path is recorded even when
                    // creating the files failed.
                    SettingsServer.Default["LastPrimaryFolder"] = sPath;
                    SettingsServer.Default.Save();
                }
                catch (Exception ex) { axLogging.LogErrorMessage("Unable to refresh primary licenses for " + sPath + ". " + ex.Message); }

                try
                {
                    sPath2 = BeltaliaLM.GetServerPath2();
                    // An empty secondary path leaves LastSecondaryFolder as it was.
                    if (string.IsNullOrEmpty(sPath2)) { return; }
                    Refresh(sPath2, ref m_sSecondaryFileNames);

                    SettingsServer.Default["LastSecondaryFolder"] = sPath2;
                    SettingsServer.Default.Save();
                }
                catch (Exception ex) { axLogging.LogErrorMessage("Unable to refresh secondary licenses for " + sPath2 + ". " + ex.Message); }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
            }
        }

        private void RefreshTimer_Elapsed(object sender, System.EventArgs e)
        {
            lock (timerLock)
            {
                try
                {
                    // Runs on every tick before the license-server check; if the machine is not a
                    // license server, the tick ends without touching any file.
                    BeltaliaLM.LicServer_Reset();
                    if (BeltaliaLM.LicServer_IsLicenseServer() != 1) { return; }

                    bool bRefreshNow = false;

                    if (m_dtLastRefresh.HasValue == false) { bRefreshNow = true; }

                    //	Recreate the system concurrent licenses if we are changing folders
                    if (bRefreshNow == false)
                    {
                        if (PrimaryFolderChanged() || SecondaryFolderChanged())
                        {
                            bRefreshNow = true;
                            axLogging.LogInformationMessage("Refreshing concurrent licenses because a folder changed.");
                        }
                    }

                    //	Refresh our Licenses if the LicMgr was updated since the last time we refreshed.  We cannot use
                    //	tickcount because an update to only the LicMgr will not reset its tick count.  We will also
                    //  refresh our licenses if the date has changed from the day of the last refresh.

                    if (bRefreshNow == false)
                    {
                        int nDate = 0, nTime = 0;
                        if (BeltaliaLM.LMGetLicMgrLastModified(out nDate, out nTime) == 1)
                        {
                            DateTime dtLicMgrDate = DateTimeEx.Set(DateTime.MinValue, nDate, nTime);
                            
                            // m_dtLastRefresh is non-null at this point, because a null value
                            // already set bRefreshNow. Only a LicMgr change at or after the last
                            // refresh counts, and only once per new timestamp.
                            if (dtLicMgrDate >= m_dtLastRefresh)
                            {
                                if (dtLicMgrDate > m_dtLicMgrLastModified || m_dtLicMgrLastModified.HasValue == false)
                                {
                                    m_dtLicMgrLastModified = dtLicMgrDate;
                                    bRefreshNow = true;
                                }
                            }
                        }
                        else
                        {
                            axLogging.LogWarningMessage(string.Format("Unable to get the last modified date for LicMgr. Licenses with not be automatically updated. If the registry is temporary unvailable, the licenses will be updated once the registry becomes available again. {0}", BeltaliaLM.GetErrorText()));
                        }
                    }

                    //	Refresh at 1am and /or 1pm

                    DateTime dtOneAm = new DateTime(2000, 1, 1, 1, 0, 0);
                    // The fixed date parts only carry the 1 AM and 1 PM times; each is checked
                    // with a 60-second range against the shared m_dtLastRefresh.
                    DateTime dtOnePm = new DateTime(2000, 1, 1, 13, 0, 0);
                    if (bRefreshNow == false) { if (IsTimeToRefresh(dtOneAm, ref m_dtLastRefresh, 60)) { bRefreshNow = true; } }
                    if (bRefreshNow == false) { if (IsTimeToRefresh(dtOnePm, ref m_dtLastRefresh, 60)) { bRefreshNow = true; } }

                    //	Another reason for a refresh is if the roaming files no longer exist

                    if (bRefreshNow == false)
                    {
                        bRefreshNow = !FilesStillExist(ref m_sPrimaryFileNames, SettingsServer.Default.LastPrimaryFolder);
                    }
                    if (bRefreshNow == false)
                    {
                        bRefreshNow = !FilesStillExist(ref m_sSecondaryFileNames, SettingsServer.Default.LastSecondaryFolder);
                    }

                    // A rebuild deletes the concurrent files and creates them again, whichever of
                    // the checks above triggered it.
                    if (bRefreshNow == true)
                    {
                        // refresh all licenses (deletes concurrent and adds them again)
                        RefreshAll();
                    }
                }
                catch (Exception ex)
                {
                    axLogging.LogErrorMessage(ex);
                }
            }
        }

        /// <summary>
        /// Delegates to the IsTimeToRun extension, passing the last-refresh time by reference.
        /// </summary>
        public bool IsTimeToRefresh(DateTime _dtRefreshTime, ref DateTime? _dtLastRefresh, int _nRangeInSeconds)
        {
            return _dtRefreshTime.IsTimeToRun(ref _dtLastRefresh, _nRangeInSeconds);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This name must match the ServiceName in ProjectInstaller and the name it starts after
        /// commit.
        /// </summary>
        private void InitializeComponent()
        {
            this.ServiceName = "BELTALIA License Server";
        }
    }
}
