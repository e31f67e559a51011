/*
 * Runs the image clearing back end as a Windows service. On start it loads configuration into the
 * shared settings, checks the license, opens the WCF host for the image clearing endpoint, starts
 * the background task workers and then arms its timers. A 5-second monitor timer queues the
 * scheduled daily jobs. A 15-second purge timer trims incomplete files and runs the daily purge,
 * and an optional health timer tracks database and accounting service state. Each daily job keeps
 * a last-run field that IsTime checks, so the job is not fired again within the same tolerance
 * window. Every timer handler returns early once X9Settings.Stopping is set, and OnStop sets it
 * before stopping the workers and closing the host.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.ServiceProcess;
using System.Timers;
using ElroRia.Data;
using MelsaRia.Internal.Licensing;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using axLogging = MelsaRia.Internal.axLogging;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using X9SQL.WcfService;

namespace X9SQL.Service
{
    /// <summary>
    /// ServiceBase subclass whose OnStart and OnStop run StartMe and the stop sequence. StopMe lets
    /// startup failures shut the service down through that same OnStop path.
    /// </summary>
    public class X9SQLService : ServiceBase
    {
        public X9SQLService() => InitializeComponent();

        /// <summary>
        /// Static, so the WCF host is shared by every instance of the class. OnStop closes it only
        /// while its state is Opened.
        /// </summary>
        private static ServiceHost m_host = null;

        /// <summary>
        /// Watches the inbound folders. StartMe creates it and OnStop releases it before any worker
        /// is stopped, and its PollFolder call is made only after the workers have been started.
        /// </summary>
        private X9FileWorker m_oWatchDir = null;
        /// <summary>
        /// Background workers. Each stays null unless StartMe created it, and OnStop stops only the
        /// non-null ones, so workers skipped by a disabled setting need no special handling on
        /// stop.
        /// </summary>
        private ExportTaskWorker m_oTaskExportWorker = null;
        private LetterTaskWorker m_oTaskLetterWorker = null;
        private FileLoadTaskWorker m_oTaskFileLoadWorker = null;
        private PreFileLoadTaskWorker m_oTaskPreFileLoadWorker = null;
        private SuspectLoadTaskWorker m_oTaskSuspectLoadWorker = null;
        private ValidationTaskWorker m_oTaskValidationWorker = null;
        private CARTaskWorker m_oTaskCARWorker = null;
        private RoutingWorker m_oRoutingWorker = null;

        /// <summary>
        /// Last time each scheduled job fired, passed by ref to IsTime. Null means the job has not
        /// run since start. StartMe clears the purge, redeposit, adjustment, report, letter and
        /// work-start fields.
        /// </summary>
        private DateTime? m_dtLastPurge;
        private DateTime? m_dtLastRedeposit;
        private DateTime? m_dtLastDeposit;
        private DateTime? m_dtLastAdjustment;
        private DateTime? m_dtLastReport;
        private DateTime? m_dtLastPrepLetters;
        private DateTime? m_dtLastPrintLetters;
        private DateTime? m_dtLastWorkStart;
        private DateTime? m_dtLastReturnICL;
        private DateTime? m_dtLastArchiveImagesPayed;
        private DateTime? m_dtLastArchiveImagesReturned;

        /// <summary>
        /// Counts consecutive health ticks on which the database was reported down. -1 means up, 0
        /// is the first down tick, 1 the second, and so on. StartMe sets it to -1 when the health
        /// timer is enabled.
        /// </summary>
        private int m_DatabaseIsDown;

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Deletes aged files from every inbound, outbound, work, export, letter and scanner folder
        /// named in the settings, then logs how many were removed. It runs once during startup and
        /// again from the purge timer at the purge time.
        /// </summary>
        public void PurgeFilesOnDisk()
        {
            var oLogger = new DBLogger("Purge Files On Disk");
            var nCount = 0;
            try
            {
                // Archive ICL files are governed by the whole purge options object and are not
                // added to nCount, so the logged total covers only the folder deletions below.
                X9Maintain.DeleteICLFilesInFolder(X9Archive.SystemArchiveDir, ServiceSettings.PurgeOptions);

                // Each call returns how many files it removed, and the second argument is the age
                // limit in days. Inbound, archive and error folders use DaysToKeepFilesOnDisk,
                // work folders use DaysToKeepWorkFilesOnDisk, and export and letter folders use
                // DaysToKeepExportFilesOnDisk.
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strInboundX937ErrorDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strInboundX937ReportDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strInboundX937WatchDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                // Work folders are emptied with their subfolders.
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strInboundX937WorkDir, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, true);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.ValidationWorkDir, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, true);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strShortTermArchiveDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strOutboundX937ArchiveDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strOutboundX937ErrorDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strOutboundX937WatchDir, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.m_strOutboundX937WorkDir, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, true);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.WorkFolder, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, true);

                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.ExportOptions.ECPDestinationFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.ExportOptions.ReturnICLDestinationFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(ServiceSettings.ExportOptions.ExportDestinationFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);

                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.OutboundBOFDFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.ReturnsCSVFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.ReturnLetterDestinationFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.RedepositLetterDestinationFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.PaperCaptureArchiveFolder, ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.ReturnLetterPrepFolder, ServiceSettings.PurgeOptions.DaysToKeepExportFilesOnDisk, false);
                // The scanner folders use the work retention period but pass false for the
                // subfolder flag, unlike the work folders above.
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.ScannerUploadFolder, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, false);
                nCount += X9Maintain.DeleteFilesInFolder(X9Settings.ScannerVerifiedImageFolder, ServiceSettings.PurgeOptions.DaysToKeepWorkFilesOnDisk, false);

                // Nothing is logged when no file was removed.
                if (nCount > 0) 
                {
                    // The cutoff date is printed only when more business days have been processed
                    // than are kept. For example, 40 processed days with 30 kept prints the date
                    // 30 business days back; otherwise only the count is logged.
                    if (X9Calendar.ProcessedBusinessDayCount > ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk)
                    {
                        oLogger.LogInformationMessage($"{nCount} file(s) deleted that were older than {X9Calendar.BusinessDaysAgo(ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk)}.  Keeping files on disk for ({ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk}) day(s).");
                    }
                    else 
                    {
                        oLogger.LogInformationMessage($"{nCount} file(s) deleted.  Keeping files on disk for ({ServiceSettings.PurgeOptions.DaysToKeepFilesOnDisk}) day(s).");
                    }
                }
            }
            catch (Exception ex) 
            {
                // A failure ends the sweep at that folder, and nCount then holds only the files
                // removed by the folders handled before it.
                oLogger.LogErrorMessage($"{nCount} file(s) deleted. {ex.Message}");
            }
        }
        
        /// <summary>
        /// Runs the start sequence and returns true when everything has been started. It calls
        /// StopMe and returns false when the host cannot open or the configuration does not
        /// validate. Any other exception reaching the outer catch is logged, sent as a
        /// notification, and also stops the service. Failures in the settings block, the service
        /// broker step and the log monitor are only logged, so startup carries on past them.
        /// </summary>
        public bool StartMe()
        {
            // Cleared first so that the timer handlers, which return early while it is set, do
            // their work once the timers are armed.
            X9Settings.Stopping = false;
            m_dtLastPurge = null;
            m_dtLastRedeposit = null;
            m_dtLastAdjustment = null;
            m_dtLastReport = null;
            m_dtLastPrepLetters = null;
            m_dtLastPrintLetters = null;
            m_dtLastWorkStart = null;

            var oLogger = new DBLogger();
            oLogger.Subject = "Start Service";
            try
            {
                oLogger.LogInformationMessage("Starting service...  (This message appears before connecting to the database)");

                // Configuration must be loaded before anything else, because every later step
                // reads ServiceSettings. The connection string and fee and fed ledger values are
                // then copied into X9Settings.
                ServiceSettings.LoadConfigSettings(oLogger);

                X9Settings.ConnectionString = ServiceSettings.m_strDBConnection;
                X9Settings.FeeCostCenter = ServiceSettings.FeeCostCenter;
                X9Settings.FeeGeneralLedger = ServiceSettings.FeeGeneralLedger;
                X9Settings.FedCostCenter = ServiceSettings.FedCostCenter;
                X9Settings.FedGeneralLedger = ServiceSettings.FedGeneralLedger;

                // Errors in this block are only logged, so the service continues even if settings
                // could not be saved or reloaded.
                try 
                {
                    var oVAS = new VersionAndSettings();
                    oVAS.IfAuxIsNullUseRTandOnUsOnly = ServiceSettings.m_LoadOptions.IfAuxIsNullUseRTandOnUsOnly;
                    oVAS.SystemMode = ServiceSettings.SystemMode;
                    oVAS.FeeAmount = ServiceSettings.FeeAmount;
                    oVAS.SystemShortName = ServiceSettings.SystemShortName;
                    oVAS.DoingMaintenance = false;

                    // Settings are written to the database, the maintenance flag is cleared, and
                    // everything is read back with LoadSettingsFromDb. Values used later in the
                    // start sequence therefore come from the database copy.
                    X9Settings.SaveSettingsToDb(X9Settings.ConfigDir, oVAS);
                    oLogger.LogTechyMessage($"Saved setting to the database from {X9Settings.ConfigDir}");

                    X9Maintain.UpdateDoingMaintenance(false);

                    var x9user = new X9User(X9Settings.ConnectionString);
                    // Records the ID returned by GetCurrentUserID as the service user.
                    x9user.SetServiceUser(x9user.GetCurrentUserID());

                    X9Settings.LoadSettingsFromDb();
                    X9Calendar.LoadBusinessDays(true, DateTime.Now);


                    // A null rule set after reloading is turned into an exception so that it is
                    // logged under this block's message. Startup still continues afterwards.
                    if (X9Settings.RoutingRules == null)
                    {
                        throw new Exception("Routing rules are not configured. Restart X9SQL Service to reload settings. If problem persists then X9SQL Service user may not have proper database rights.");
                    }
                }
                catch (Exception ex)
                {
                    oLogger.LogErrorMessage(ex, "Unable to configure system properly.");
                }

                axLogging.LogToConsole(ServiceSettings.FormattedString());

                // Messages before this line are logged without this connection set on the logger,
                // which the first message states.
                oLogger.DBConnection = ServiceSettings.m_strDBConnection;

                // Stays 0 if the license query throws, so a failing query stops the service
                // through the check below just as a disabled license does.
                int iLicenseAMPSQL = 0;
                try
                {
                    iLicenseAMPSQL = AmpLM.AMPSQL_IsEnabled();
                }
                catch (Exception ex)
                {
                    oLogger.LogErrorMessage(ex, "Error with AMPSQL license");
                }
                // Any value other than 1 counts as unlicensed. The exception reaches the outer
                // catch, which logs it, sends a notification and stops the service.
                if (iLicenseAMPSQL != 1)
                {
                    throw new Exception("The current MelsaRia license does not include AMPSQL.");
                }


                try
                {
                    var t = typeof(X9ImageClearing);
                    // The host is built from the service type alone, so its endpoints come from
                    // the application configuration file.
                    m_host = new ServiceHost(t);
                    m_host.Open();
                    // Mono's ServiceHost.Open leaves an ambient transaction on this thread, in which
                    // every later database call of the start would try to enlist.
                    System.Transactions.Transaction.Current = null;
                    ServiceEndpointCollection sec = m_host.Description.Endpoints;
                    // An opened host with no endpoints is logged as an error, but startup
                    // continues.
                    if (sec.Count > 0)
                    {
                        foreach (ServiceEndpoint endpoint in sec)
                        {
                            oLogger.LogTechyMessage($"X9ImageClearing service Listening at {endpoint.Address}");
                        }
                    }
                    else
                    {
                        oLogger.LogErrorMessage("X9SQLAppService has NO endpoints");
                    }
                }
                catch (Exception ex)
                {
                    // A port already in use is reported as a second running copy. Either way the
                    // service is stopped and StartMe returns false.
                    if (ex.Message.Contains("is already a listener on IP endpoint"))
                    {
                        oLogger.TechyInfo = ex.Message;
                        oLogger.LogErrorMessage("X9SQL Service is already running.  Please close all running copies and restart the service.");
                    }
                    else
                    {
                        oLogger.LogErrorMessage(ex, "Unable to start X9SQL Service needed for website images and item handling.");
                    }
                    StopMe();
                    return false;
                }

                var benchService = new Benchmark();
                
                try
                {

                    // The service broker is enabled only when the check reports it off. If the
                    // check or the enable call throws, the error is only logged, with the elapsed
                    // time attached.
                    if (!X9TaskQueue.IsServiceBrokerEnabled(ServiceSettings.m_strDBConnection))
                    {
                        oLogger.LogInformationMessage("Attempting to enable the service broker...");
                        X9TaskQueue.EnableServiceBroker(ServiceSettings.m_strDBConnection);
                        oLogger.Benchmark = benchService.Duration;
                        oLogger.LogInformationMessage("Successfully enabled the service broker");
                    }
                }
                catch (Exception)
                {
                    oLogger.Benchmark = benchService.Duration;
                    oLogger.LogErrorMessage("Server broker is not enabled. Please contact the database administrator. Because of this, generating ICL files and return ICL files is also disabled.");
                }

                // Validation runs after the host and broker steps. An invalid configuration stops
                // the service before any worker or timer exists.
                if (!ServiceSettings.ValidateConfigSettings(oLogger))
                {
                    oLogger.LogInformationMessage("Stopping Service. Invalid configuration.");
                    StopMe();
                    return false;
                }


                m_oWatchDir = new X9FileWorker();
                // A failed folder setup is logged with the worker's own message but does not stop
                // startup.
                if (!m_oWatchDir.InitializeWatchDirectories()) {
                    oLogger.LogErrorMessage(m_oWatchDir.ErrorMessage);
                }

                #region set up worker tasks
                new MelsaRia.X9SQL.Export.ExportOptions();
                
                // The export, file load and pre-load workers are always started. The pre-load
                // worker uses m_nPreLoadThreads threads and the other two use one thread each.
                m_oTaskExportWorker = new ExportTaskWorker();
                m_oTaskExportWorker.ExportOptions = ServiceSettings.ExportOptions;
                m_oTaskExportWorker.Start(nThreads: 1);

                // The letter worker starts only in this routing mode. Its failure is caught here,
                // so the service still runs, only without letters.
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards) {
                    try 
                    {
                        m_oTaskLetterWorker = new LetterTaskWorker();
                        m_oTaskLetterWorker.ExportOptions = ServiceSettings.ExportOptions;
                        m_oTaskLetterWorker.Start(nThreads: 1);
                    }
                    catch (Exception ex)
                    {
                        oLogger.LogErrorMessage(ex, "Unable to start worker task for Notification Letters.  Service will continue, but letters will not generate.");
                    }
                }

                m_oTaskFileLoadWorker = new FileLoadTaskWorker();
                m_oTaskFileLoadWorker.Start(nThreads: 1);
                
                m_oTaskPreFileLoadWorker = new PreFileLoadTaskWorker();
                m_oTaskPreFileLoadWorker.Start(nThreads: ServiceSettings.m_nPreLoadThreads);

                // The suspect load worker runs only in multi-suspect mode, which is also the mode
                // in which the monitor timer hands file passes to suspect load tasks.
                if (X9Settings.MultiSuspectMode) {
                    m_oTaskSuspectLoadWorker = new SuspectLoadTaskWorker();
                    m_oTaskSuspectLoadWorker.Start(nThreads: 1);
                }

                if (X9Settings.CleanupIncomingFiles)
                {
                    // Validation starts only when incoming files are cleaned up, using
                    // m_nFileThreads threads.
                    m_oTaskValidationWorker = new ValidationTaskWorker();
                    m_oTaskValidationWorker.Start(nThreads: ServiceSettings.m_nFileThreads);
                }

                // The routing worker is always created with a 5000 ms idle wait, but it is only
                // started when business queues and routing are enabled.
                m_oRoutingWorker = new RoutingWorker();
                m_oRoutingWorker.IdleWaitMs = 5000;
                if (X9Settings.BusinessQueuesAndRouting) {
                    m_oRoutingWorker.Start(nThreads: 1);
                }
                #endregion

                #region set up monitor timers and watchers
                // System.Timers.Timer raises Elapsed on thread-pool threads, so a slow purge run
                // can overlap the next 15-second tick.
                var tmrPurge = new Timer(15000); // 15 sec
                tmrPurge.Elapsed += new ElapsedEventHandler(PurgeTimer_Elapsed);
                tmrPurge.Enabled = true;
                tmrPurge.Start();

                var tmrMonitor = new Timer(5000); // 5 sec
                tmrMonitor.Elapsed += new ElapsedEventHandler(MonitorTimer_Elapsed);
                tmrMonitor.Enabled = true;
                tmrMonitor.Start();

                // The health timer is created only when the accounting service (SOA) is enabled,
                // and the down counter starts at -1 with it.
                if (X9Settings.EnableSOA)
                {
                    m_DatabaseIsDown = -1;
                    var tmrIsHealthy = new Timer();
                    // A polling interval of 0 minutes means a tick every 6 seconds. Otherwise
                    // minutes are turned into milliseconds, so 5 gives 300000.
                    if (ServiceSettings.SOAHealthPollingIntervalMins == 0)
                    {
                        tmrIsHealthy.Interval = 6000; // 6 sec
                    }
                    else
                    {
                        tmrIsHealthy.Interval = 60000 * ServiceSettings.SOAHealthPollingIntervalMins; // x minutes
                    }
                    tmrIsHealthy.Elapsed += new ElapsedEventHandler(IsHealthyTimer_Elapsed);
                    tmrIsHealthy.Enabled = true;
                    tmrIsHealthy.Start();
                }
                #endregion

                //copy .config file to settings folder - since that's where settings can be stored
                var baseDir = AppDomain.CurrentDomain.BaseDirectory;
                // The copy overwrites any earlier backup in the settings folder. A missing source
                // file throws into the outer catch and stops the service.
                File.Copy(Path.Combine(baseDir, "X9SQL Service.exe.config"), Path.Combine(X9Settings.ConfigDir, "X9SQL Service.exe.config.bak"), true);

                // The three file versions are attached to the success message as technical detail,
                // forced to be logged.
                var oSvcInfo = FileVersionInfo.GetVersionInfo(Path.Combine(baseDir, "X9SQL Service.exe"));
                var oX9SqlInfo = FileVersionInfo.GetVersionInfo(Path.Combine(baseDir, "X9SQL.dll"));
                var oX9LibInfo = FileVersionInfo.GetVersionInfo(Path.Combine(baseDir, "Ax9LibNet.dll"));

                var oQ = new X9Query(ServiceSettings.m_strDBConnection);
                var dbVersion = oQ.GetDBVersion();

                oLogger.TechyInfo = $"Service:{oSvcInfo.FileVersion} X9SQL:{oX9SqlInfo.FileVersion} X9LIB:{oX9LibInfo.FileVersion}";
                oLogger.ForceTechyInfo = true;
                oLogger.LogInformationMessage($"Successfully started v{oX9SqlInfo.FileVersion}.  The system currently has {X9Maintain.ForwardItemCount()} forward items and {X9Maintain.ReturnItemCount()} return items.");

                //purge files
                PurgeFilesOnDisk();

                //once service has started, we can start polling
                m_oWatchDir.PollFolder();
                //a restart of the service could pick up multiple ICL files -- reentrant code is not good.

                #region time to start monitoring for purging and other timed functions
                try
                {
                    // Builds the business day line for the start log. A null business date gives a
                    // fixed fallback text, and the SOA health result is prefixed only when the
                    // service is enabled and reports healthy.
                    var sCurrentBusinessDay = string.Empty;
                    var oBussDay = X9Calendar.GetBusinessDate(DateTime.Now, 0);
                    if (oBussDay != null)
                    {
                        sCurrentBusinessDay = $"Today is {DateTime.Now.ToShortDateString()}, and current business day is {oBussDay.Value.ToShortDateString()}.";
                    }
                    else
                    {
                        sCurrentBusinessDay = "Cannot get current business day.";
                    }

                    if (X9Settings.EnableSOA && X9ServerGlobals.AccountingService.IsSOAHealthy(false))
                    {
                        sCurrentBusinessDay = $"SOA is healthy. " + sCurrentBusinessDay;
                    }
                    oLogger.LogInformationMessage(sCurrentBusinessDay);
                }
                catch (Exception ex)
                {
                    // A failure here is only logged, since the workers and timers are already
                    // running.
                    oLogger.LogErrorMessage(ex, "Error checking SOA health at startup");
                }
                #endregion

                // Its errors are handled inside StartLogMonitor and never reach the outer catch.
                StartLogMonitor();

                var accountingSystemAvailable = X9Settings.SNMP_AtStartup;
                // Free disk space is evaluated as the last start step.
                X9Maintain.EvaluateFreeSpace();
            }
            catch (Exception ex)
            {
                // Logs the failure, sends a notification with the logger's subject and last
                // message, then stops the service.
                oLogger.LogErrorMessage(ex);
                Notification.Error(ex, oLogger.Subject, oLogger.LastMessage);
                StopMe();
                return false;
            }

            return true;
        }

        /// <summary>
        /// Starts the log monitor only when LogMonitorMessages.xml exists in the settings folder;
        /// with no file nothing starts. Its settings come from configuration, with defaults of
        /// enabled, a 30-minute interval and a 60-minute look-back. Any error is logged and startup
        /// continues.
        /// </summary>
        private void StartLogMonitor()
        {
            var iLogger = new AMCLogger();
            iLogger.Subject = "Start Log Monitor";
            try
            {
                var configFile = Path.Combine(X9Settings.ConfigDir, "LogMonitorMessages.xml");

                if (File.Exists(configFile))
                {
                    var logMonitor = new LogMonitor()
                    {
                        EnableLogMonitor = axConfig.GetConfigValueAsBool("EnableLogMonitor", true),
                        IntervalMinutes = axConfig.GetConfigValueAsInt("LogMonitorIntervalMinutes", 30),
                        LookBackMinutes = axConfig.GetConfigValueAsInt("LogMonitorLookBackMinutes", 60),
                        DisplayTimeZone = TimeZoneInfo.Local,
                    };

                    logMonitor.Start(configFile, iLogger, X9Settings.WorkFolder);
                    // Set after Start returns, so a Start call that throws leaves IsActive
                    // unchanged.
                    LogMonitorBase.IsActive = true;
                }
            }
            catch (Exception ex)
            {
                iLogger.LogErrorMessage(ex, "Error loading LogMonitorMessages.xml");
            }
        }

        /// <summary>
        /// Writes a technical log message announcing an upcoming task and queues nothing itself.
        /// The message is written only when the current time falls in a window that ends at today's
        /// run time and opens twice BackgroundDeleteIdleSeconds earlier, and IsIdle also returns
        /// true. Only the hour and minute of _dtTime are used.
        /// </summary>
        public void WakeUp(DateTime _dtTime, EAuditType auditType, string taskName) 
        {
            var oLogger = new DBLogger();
            oLogger.AuditType = auditType;
            try
            {
                // For example, with BackgroundDeleteIdleSeconds of 300, idleSeconds is 600. The
                // window opens 10 minutes before the run time, and IsIdle is asked about 150
                // seconds by integer division.
                var idleSeconds = X9Settings.BackgroundDeleteIdleSeconds * 2;

                var dtNow = DateTime.Now;
                DateTime dtRunAt = new DateTime(dtNow.Year, dtNow.Month, dtNow.Day, _dtTime.Hour, _dtTime.Minute, 0, 0);

                var dtStart = dtRunAt.AddSeconds(-1 * idleSeconds);
                var interval = dtRunAt - dtNow;
                if (dtStart <= dtNow && dtNow <= dtRunAt && X9Maintain.IsIdle(idleSeconds / 4)) 
                {
                    oLogger.AuditType = auditType;
                    // Waits under 100 seconds are shown in seconds, otherwise in rounded minutes.
                    // For example, 90 shows as 90 seconds and 420 shows as 7 minutes.
                    if (interval.TotalSeconds < 100)
                    {
                        oLogger.LogTechyMessage($"Waking up system. {taskName} will begin in {interval.TotalSeconds:0} seconds at {dtRunAt}");
                    }
                    else
                    {
                        oLogger.LogTechyMessage($"Waking up system. {taskName} will begin in {interval.TotalMinutes:0} minutes at {dtRunAt}");
                    }
                }

            } catch (Exception ex) {
                oLogger.LogErrorMessage(ex, "Error in Wakeup for " + taskName);
            }
        }

        /// <summary>
        /// Returns true when the current time is within 60 seconds of today's run time, as
        /// IsInRange judges it, and records the time in _dtLast. A _dtLast already within that
        /// window makes later ticks return false. For example, with a run time of 02:30 and
        /// 5-second ticks, the first tick in the window fires and the following ones do not.
        /// </summary>
        public bool IsTime(DateTime _dtTimeToPurge, ref DateTime? _dtLast)
        {
            int iTimeTolerance = 60; // 60 seconds

            DateTime dtNow = DateTime.Now;
            // Seconds and milliseconds are dropped, so a configured 02:30:45 is treated as
            // 02:30:00.
            DateTime dtRunAt = new DateTime(dtNow.Year, dtNow.Month, dtNow.Day, _dtTimeToPurge.Hour, _dtTimeToPurge.Minute, 0, 0);

            if (_dtLast != null && _dtLast.Value.IsInRange(dtRunAt, iTimeTolerance)) { return false; }
            if (dtNow.IsInRange(dtRunAt, iTimeTolerance)) { _dtLast = dtNow; return true; }
            return false;
        }

        /// <summary>
        /// Each 5-second tick queues at most one scheduled job through X9Queue and then returns.
        /// Two jobs due in the same minute are therefore sent on separate ticks. The WakeUp for a
        /// later job is called only when the job before it is not due, and the suspect scan runs
        /// only on ticks that queued nothing.
        /// </summary>
        private void MonitorTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            DBLogger oLogger = new DBLogger();
            oLogger.Subject = "Monitor";

            try 
            {
                // Mirrors the stopping flag into the log monitor on every tick, before the early
                // return.
                LogMonitorBase.IsStopping = X9Settings.Stopping;
                if (X9Settings.Stopping) 
                {
                    return;
                }

                // In this mode only return ICL, image archiving and work-day start are checked.
                // The block always returns, so reports, redeposits, letters and the suspect scan
                // are never reached in it.
                if (X9Settings.X9Returns_InForwards_OutReturns)
                {
                    if (X9Settings.ScheduleReturnICL)
                    {
                        WakeUp(ServiceSettings.ReturnICLTime, EAuditType.General, "Return ICL");
                    }

                    // The && means IsTime is evaluated only while the schedule is on, so
                    // m_dtLastReturnICL is not touched when scheduling is off.
                    if (X9Settings.ScheduleReturnICL && IsTime(ServiceSettings.ReturnICLTime, ref m_dtLastReturnICL))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueGenerateReturnICLFile();
                        return;
                    }
                    else if (X9Settings.ScheduleArchiveImagesForPayed)
                    {
                        WakeUp(ServiceSettings.ArchiveImagesPayedTime, EAuditType.General, "Archive Payed Images");
                    }

                    if (X9Settings.ScheduleArchiveImagesForPayed && IsTime(ServiceSettings.ArchiveImagesPayedTime, ref m_dtLastArchiveImagesPayed))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueArchiveImages(null, 0, archivePayed: true, archiveReturned: false);
                        return;
                    }
                    else if (X9Settings.ScheduleArchiveImagesForReturns)
                    {
                        WakeUp(ServiceSettings.ArchiveImagesReturnedTime, EAuditType.General, "Archive Return Images");
                    }

                    if (X9Settings.ScheduleArchiveImagesForReturns && IsTime(ServiceSettings.ArchiveImagesReturnedTime, ref m_dtLastArchiveImagesReturned))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueArchiveImages(null, 0, archivePayed: false, archiveReturned: true);
                        return;
                    }
                    else if (IsTime(ServiceSettings.WorkDayStartTime, ref m_dtLastWorkStart))
                    {
                        oLogger.TechyInfo = $"WorkDayStartTime:{m_dtLastWorkStart} IsBusinessDay:{X9Calendar.IsBusinessDay(DateTime.Now)} ";
                        oLogger.ForceTechyInfo = true;
                    }
                    return;
                }

                // The report WakeUp runs whatever the settings say. The report itself is queued
                // when either setting is on, with the routing flag passed along.
                WakeUp(ServiceSettings.ReportTime, EAuditType.General, "Reports");
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards || X9Settings.ScheduleReports)
                {
                    if (IsTime(ServiceSettings.ReportTime, ref m_dtLastReport))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueReports(0, X9Settings.ReturnDeposits_Routing_InReturns_OutForwards);
                        return;
                    }
                }

                // Redeposit, adjustment, letter prep, letter print and work-day start are checked
                // in that order, and each returns after it queues or notifies.
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                {
                    WakeUp(ServiceSettings.RedepositTime, EAuditType.Redeposit, "Redeposit File");
                    if (IsTime(ServiceSettings.RedepositTime, ref m_dtLastRedeposit))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueRedepositFile(0);
                        return;
                    }
                    else 
                    {
                        WakeUp(ServiceSettings.AdjustmentTime, EAuditType.Adjustment, "Adjustment File");
                    }

                    if (IsTime(ServiceSettings.AdjustmentTime, ref m_dtLastAdjustment))
                    {
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueueAdjustmentFile();
                        return;
                    }
                    else 
                    {
                        WakeUp(ServiceSettings.LetterPrepTime, EAuditType.Email, "Letter Prep");
                    }

                    if (IsTime(ServiceSettings.LetterPrepTime, ref m_dtLastPrepLetters))
                    {
                        oLogger.TechyInfo = $"LetterPrepTime:{ServiceSettings.LetterPrepTime} TimeNow:{m_dtLastPrepLetters} DaysAgo:{ServiceSettings.LetterPrepDaysAgo}";
                        oLogger.ForceTechyInfo = true;
                        oLogger.LogInformationMessage("Time to prepare letters");
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueuePrepareLetters(ServiceSettings.LetterPrepDaysAgo, false, ELettersToProcess.All);
                        return;
                    }
                    else if (X9Calendar.IsBusinessDay(DateTime.Now))
                    {
                        WakeUp(ServiceSettings.LetterPrintTime, EAuditType.Email, "Letter Print");
                    }

                    // Letters are printed only on business days, while letter preparation can run
                    // on any day.
                    if (X9Calendar.IsBusinessDay(DateTime.Now) && IsTime(ServiceSettings.LetterPrintTime, ref m_dtLastPrintLetters))
                    {
                        oLogger.TechyInfo = $"LetterPrintTime:{ServiceSettings.LetterPrintTime} TimeNow:{m_dtLastPrintLetters} DaysAgo:{ServiceSettings.LetterPrintDaysAgo}";
                        oLogger.ForceTechyInfo = true;
                        oLogger.LogInformationMessage("Time to print letters");
                        new MelsaRia.X9SQL.Export.X9Queue(X9Settings.ConnectionString).QueuePrintLetters(ServiceSettings.LetterPrintDaysAgo, false, ELettersToProcess.All);
                        return;
                    }
                    else
                    {
                        // On a non-business day the work-day start is still recorded and logged,
                        // so notification waits for the next business day's run time.
                        if (IsTime(ServiceSettings.WorkDayStartTime, ref m_dtLastWorkStart))
                        {
                            oLogger.TechyInfo = $"WorkDayStartTime:{m_dtLastWorkStart} IsBusinessDay:{X9Calendar.IsBusinessDay(DateTime.Now)} ";
                            oLogger.ForceTechyInfo = true;
                            if (X9Calendar.IsBusinessDay(DateTime.Now))
                            {
                                oLogger.LogInformationMessage("Time to notify business units if incomplete items need to be closed");
                                Notification.NotifiyIfOldItemsInQueue();
                            }
                            else
                            {
                                oLogger.LogInformationMessage("Today is not a business day so business units will be notified on the next business day if incomplete items need to be closed");
                            }
                            return;
                        }
                    }
                }

                // Scans every file on the checklist on each tick. Only loaded files are considered,
                // and each pass whose suspect load waited for the database load is sent again as
                // its own task.
                if (X9Settings.MultiSuspectMode) 
                {
                    var oQ = new X9Query(ServiceSettings.m_strDBConnection);
                    var rFCLs = oQ.GetFileCheckList();
                    foreach (var oFCL in rFCLs)
                    {
                        if (oFCL.DatabaseLoad == ECheckListStatus.Success) 
                        {
                            // One task object is reused for all three passes of a file. Mode and
                            // PickList are overwritten on each pass, while PickListFirstPass is
                            // set only by the Tiff pass and stays on the object for later sends.
                            var oLoad = new SuspectLoadTaskWorker();
                            var oTask = new MelsaRia.X9SQL.Tasks.SuspectLoadTask();
                            oTask.FileRef = oFCL.FileRef;
                            oLogger.Subject = Path.GetFileName(oFCL.ReceivedFileName);

                            if (oFCL.TiffPass == ECheckListStatus.WaitingFor187Load)
                            {
                                oTask.Mode = EValidationMode.Tiff;
                                oTask.PickList = oFCL.TiffPassFileName2;
                                oTask.PickListFirstPass = oFCL.TiffPassFileName1;

                                // The status moves to WaitingToRun only when TaskSend succeeds, so
                                // a failed send is tried again on the next tick.
                                if (oLoad.TaskSend(oTask))
                                {
                                    oLogger.LogInformationMessage("Queued Tiff suspect load.");
                                    oQ.UpdateFileCheckList(new FileCheckList { FileRef = oFCL.FileRef, TiffPass = ECheckListStatus.WaitingToRun });
                                }
                            }

                            if (oFCL.MicrIqaPass == ECheckListStatus.WaitingFor187Load)
                            {
                                oTask.Mode = EValidationMode.MicrAndIqa;
                                oTask.PickList = oFCL.MicrIqaPassFileName;

                                if (oLoad.TaskSend(oTask))
                                {
                                    oLogger.LogInformationMessage("Queued Micr Iqa suspect load.");
                                    oQ.UpdateFileCheckList(new FileCheckList { FileRef = oFCL.FileRef, MicrIqaPass = ECheckListStatus.WaitingToRun });
                                }
                            }

                            if (oFCL.CarPass == ECheckListStatus.WaitingFor187Load)
                            {
                                oTask.Mode = EValidationMode.CAR;
                                // The CAR pass uses the Tiff pass's first file as its pick list.
                                oTask.PickList = oFCL.TiffPassFileName1;

                                if (oLoad.TaskSend(oTask))
                                {
                                    oLogger.LogInformationMessage("Queued CAR suspect load.");
                                    oQ.UpdateFileCheckList(new FileCheckList { FileRef = oFCL.FileRef, CarPass = ECheckListStatus.WaitingToRun });
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Errors are logged and sent as a notification, and the next tick runs as usual.
                oLogger.LogErrorMessage(ex);
                Notification.Error(ex,oLogger.Subject, oLogger.LastMessage);
            }
        }

        /// <summary>
        /// On every 15-second tick, runs a shallow purge of incomplete files. At the purge time, if
        /// business days have been processed, a deep pass, the database purge and the disk purge
        /// follow. Auto-closing incomplete items and reindexing run at the purge time even when
        /// there is nothing to purge.
        /// </summary>
        private void PurgeTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            DBLogger oLogger = new DBLogger();
            oLogger.Subject = "Purge";

            try
            {
                if (X9Settings.Stopping) { return; }
                var ci = new ConnectionInfo(ServiceSettings.m_strDBConnection);
                X9Maintain.PurgeIncompleteFiles(ci, ServiceSettings.PurgeOptions, goDeep: false);
                if (IsTime(ServiceSettings.PurgeOptions.PurgeTime, ref m_dtLastPurge))
                {
                    var businessDays = X9Calendar.ProcessedBusinessDayCount;
                    // Zero processed business days means there is nothing in the database to
                    // purge, so the three purge steps are skipped.
                    if (businessDays == 0) 
                    {
                        oLogger.LogInformationMessage($"No files in the database to purge");
                    }
                    else 
                    {
                        // Item counts and the business day range are logged before the purge, so
                        // the log shows what the purge started from.
                        oLogger.LogInformationMessage($"Before purge, the system has {X9Maintain.ForwardItemCount()} forward items and {X9Maintain.ReturnItemCount()} return items. {businessDays} business days from {X9Calendar.EarliestBusinessDayText} to {X9Calendar.LatestBusinessDayText}.");
                        X9Maintain.PurgeIncompleteFiles(ci, ServiceSettings.PurgeOptions, goDeep: true);
                        X9Maintain.Purge(ServiceSettings.PurgeOptions);
                        PurgeFilesOnDisk();
                    }
                    X9Maintain.AutoCloseIncompleteItems();
                    X9Maintain.ReIndex(ServiceSettings.m_strDBConnection);
                }
            }
            catch (Exception ex)
            {
                oLogger.LogErrorMessage(ex);
                Notification.Error(ex, oLogger.Subject, oLogger.LastMessage);
            }
        }

        /// <summary>
        /// Updates the database-down counter and then handles an accounting service flagged as not
        /// running. With a polling interval of 0 it forces the flag back to running without a
        /// check. Otherwise it checks health again and logs when the service is still unhealthy.
        /// </summary>
        private void IsHealthyTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            var oLogger = new DBLogger("IsHealthy");
            try
            {
                if (X9Settings.Stopping) { return; }
                IsDatabaseHealthy();

                // EnableSOA is read again on each tick, although the timer is created only when it
                // was on at start.
                if (!X9Settings.EnableSOA) { return; }

                oLogger.TechyInfo = $"SOAHealthPollingIntervalMins:{ServiceSettings.SOAHealthPollingIntervalMins}";
                oLogger.ForceTechyInfo = true;

                if (X9ServerGlobals.IsAccountingServiceRunning == false)
                {

                    if (ServiceSettings.SOAHealthPollingIntervalMins == 0)
                    {
                        X9ServerGlobals.IsAccountingServiceRunning = true;
                        oLogger.LogErrorMessage("SOA may still not be healthy, but allowing processing to continue");
                    }
                    else
                    {
                        var oBenchmark = new Benchmark();

                        // Only an unhealthy result is handled here, and the benchmark records how
                        // long the health check took.
                        if (!X9ServerGlobals.AccountingService.IsSOAHealthy(assumeHealthy: false))
                        {
                            oLogger.Benchmark = oBenchmark.Duration;
                            oLogger.LogErrorMessage($"SOA is not healthy. Processing is suspended. Retrying in {ServiceSettings.SOAHealthPollingIntervalMins} minutes");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                oLogger.LogErrorMessage(ex, $"Error checking SOA Health. Setting system to healthy so other processing will continue.  There maybe a configuration issue or the server may need to be restarted.");
                Notification.Error(ex, oLogger.Subject, oLogger.LastMessage);
            }
        }

        /// <summary>
        /// Reads DBLogger.DatabaseIsDown on each health tick and counts consecutive down readings.
        /// The counter resets to -1 on the first healthy reading: starting at -1, down, down, up
        /// gives 0, 1, -1.
        /// </summary>
        private void IsDatabaseHealthy()
        {
            try 
            {
                if (X9Settings.Stopping) { return; }
                if (DBLogger.DatabaseIsDown)
                {
                    m_DatabaseIsDown += 1;
                }
                else
                {
                    if (m_DatabaseIsDown > -1)
                    {
                        m_DatabaseIsDown = -1;
                    }
                }
            } 
            catch (Exception ex) 
            {
                axLogging.LogErrorMessage(ex);
            }
        }




        /// <summary>
        /// ServiceBase.Stop leads to OnStop, so StartMe's failure paths reuse the normal stop
        /// sequence.
        /// </summary>
        public void StopMe()
        {
            this.Stop();
        }

        /// <summary>
        /// Stopping is set first so that timer ticks return early while the workers finish their
        /// current tasks. Folder watching is released before any worker is stopped, and the WCF
        /// host closes last. An exception ends the sequence at that point and is logged.
        /// </summary>
        protected override void OnStop()
        {
            DBLogger oLogger = new DBLogger("Stop");
            try
            {
                X9Settings.Stopping = true;
                oLogger.LogInformationMessage("Stopping service.  The service will complete its current tasks before stopping.");
                if (m_oWatchDir != null) { m_oWatchDir.ReleaseWatchDirectories(); }
                if (m_oTaskExportWorker != null) { m_oTaskExportWorker.Stop(); }
                if (m_oTaskFileLoadWorker != null) { m_oTaskFileLoadWorker.Stop(); }
                if (m_oTaskPreFileLoadWorker != null) { m_oTaskPreFileLoadWorker.Stop(); }
                if (m_oTaskSuspectLoadWorker != null) { m_oTaskSuspectLoadWorker.Stop(); }
                if (m_oTaskValidationWorker != null) { m_oTaskValidationWorker.Stop(); }
                if (m_oTaskCARWorker != null) { m_oTaskCARWorker.Stop(); }
                if (m_oRoutingWorker != null) { m_oRoutingWorker.Stop(); }
                if (m_oTaskLetterWorker != null) { m_oTaskLetterWorker.Stop(); }
                // Close is called only on an opened host. A host in any other state is left as it
                // is.
                if (m_host != null && m_host.State == CommunicationState.Opened)
                {
                    m_host.Close();
                }
            } catch (Exception ex) {
                oLogger.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// The bool result is discarded, because StartMe stops the service itself on failure.
        /// </summary>
        protected override void OnStart(string[] args) => StartMe();

        /// <summary>
        /// Disposes the container created in InitializeComponent when disposing, then the base
        /// service.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the component container and sets the name under which the service is registered
        /// and controlled.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.ServiceName = "X9SQL Service";
        }
    }
}
