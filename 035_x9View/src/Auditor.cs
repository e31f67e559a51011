/*
 * Audits application and file activity by handling X9View application and file events and writing
 * lines through an NLog logger named "audit". Where those lines land is changed at run time by
 * swapping logging rules: a global trace.log in the working directory, a per-file ".mod" log named
 * after the open file, or an in-memory buffer while a save is running. Only one of these three is
 * attached at a time: each Switch method first detaches the current one through DisableLog, then
 * attaches its own if auditing is enabled. Save handlers replay the buffered lines into the file
 * log, and when event logging is on, a second memory target copies file-log lines that
 * GenerateEvent posts to the Windows event log. ApplicationStart must run before the other
 * handlers, because it creates the logger they all use.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using NLog;
using NLog.Targets;
using NLog.Targets.Wrappers;
using NLog.Layouts;
using NLog.Config;
using x9View;

namespace x9View
{
  class Auditor
  {
    public const string AuditLogTargetName = "auditLog";
    public const string DebugLogTargetName = "debugLog";
    public const string TraceLogTargetName = "traceLog";
    public const string EventLogTargetName = "eventLog";

    /// <summary>
    /// Records which rule set is attached, so DisableLog knows what to remove; None means the audit
    /// logger has no rule from this class.
    /// </summary>
    private enum TargetType
    {
      None,
      Global,
      Transaction,
      File
    }

    #region Members

    /// <summary>
    /// The Switch methods compare against this value, so a second switch to the destination already
    /// in use changes nothing.
    /// </summary>
    private TargetType m_targetType;
    /// <summary>
    /// Used by both the global and the file rule, since both use AuditLogTargetName and only one of
    /// them is attached at a time.
    /// </summary>
    private LoggingRule m_rule;
    private LoggingRule m_transactionRule;
    private LoggingRule m_eventRule;
    /// <summary>
    /// Collects file-log lines while event logging is on for the file; GenerateEvent empties it.
    /// </summary>
    private MemoryTarget m_eventLogTarget;
    /// <summary>
    /// Buffers modification lines from FileBeginSave until the save completes (replayed) or fails
    /// (discarded).
    /// </summary>
    private MemoryTarget m_transactionTarget;

    private ImageFile m_file;
    /// <summary>
    /// Save the filename so we have it even after its been closed
    /// </summary>
    private string m_filename;
    private Logger m_log;
    /// <summary>
    /// Writes the message, followed by the exception text when one is logged.
    /// </summary>
    private readonly string s_layout = "${message} ${exception:format=tostring}";

    /// <summary>
    /// Both flags are captured at FileOpen, so the settings in force when the file was opened apply
    /// to that file's whole session.
    /// </summary>
    private bool m_isAuditLogEnabledForFile;
    private bool m_isEventLogEnabledForFile;

    public string TraceLogFileFullName { get; private set; }

    #endregion

    #region Constructors

    public Auditor()
    {
      X9View.ApplicationStart += X9View_ApplicationStart;
      X9View.LicenseError += X9View_LicenseError;
      X9View.FileOpen += X9View_FileOpen;
      X9View.FileBeginSave += X9View_FileBeginSave;
      X9View.FileSaveComplete += X9View_FileSaveComplete;
      X9View.FileSaveAsComplete += X9View_FileSaveAsComplete;
      X9View.FileSaveFailed += X9View_FileSaveFailed;
      X9View.FileClose += X9View_FileClose;

      // These targets are created once and reused, and only their rules are added and removed. The
      // name "transactionLog" must match the literal used in DisableLog.
      m_eventLogTarget = new MemoryTarget { Layout = (Layout)"${message}", Name = Auditor.EventLogTargetName };
      m_transactionTarget = new MemoryTarget { Layout = (Layout)"${message}", Name = "transactionLog" };

      m_targetType = TargetType.None;
      m_isAuditLogEnabledForFile = false;
      m_isEventLogEnabledForFile = false;
    }

    #endregion

    //Retrieves the version number for the given module.
    public static string GetModuleVersion(string moduleName)
    {
      try
      {
        // The module is looked up next to the executable; any exception, such as a missing file,
        // gives an empty string.
        string path = Application.ExecutablePath;
        path = Path.GetDirectoryName(path);
        path = Path.Combine(path, moduleName);

        FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(path);
        return fileVersionInfo.FileVersion;
      }
      catch (Exception)
      {
      }
      return "";
    }

    /// <summary>
    /// Finds the target with this name in the current NLog configuration and unwraps one wrapper
    /// level. If it is a file target, its file-name layout is rendered. Returns an empty string
    /// when there is no configuration, no match, no file target, or an error.
    /// </summary>
    public static string GetLogFileName(string targetName)
    {
      string filename = string.Empty;
      try
      {
        if (LogManager.Configuration != null && LogManager.Configuration.AllTargets.Count != 0)
        {
          var target = LogManager.Configuration.AllTargets.ToList().Find(t => t.Name == targetName);
          if (target == null)
            return filename;
          var wrapper = target as WrapperTargetBase;
          var fileTarget = wrapper == null ? target as FileTarget : wrapper.WrappedTarget as FileTarget;
          if (fileTarget != null)
          {
            // The layout can only be rendered against an event; the current timestamp makes
            // date-based parts of the name resolve to now.
            var info = new LogEventInfo { TimeStamp = DateTime.Now };
            filename = fileTarget.FileName.Render(info);
          }
        }
      }
      catch (Exception)
      {
      }

      return filename;
    }

    void X9View_ApplicationStart(object sender, EventArgs e)
    {
      // The global log is attached first, so the start-up block goes to trace.log when auditing is
      // enabled.
      SwitchToGlobal();
      m_log = LogManager.GetLogger("audit");
      string dateTime = DateTime.Now.ToString("g");
      m_log.Info("{0} - APPLICATION STARTED", dateTime);
      m_log.Info("");
      m_log.Info("  Environment");
      m_log.Info("");
      string cmdLine = "";
      foreach (string s in Environment.GetCommandLineArgs())
        cmdLine += " " + s;
      m_log.Info("              Command Line:{0}", cmdLine);
      m_log.Info("");
      m_log.Info("              Machine Name: {0}", Environment.MachineName);
      m_log.Info("                 User Name: \\\\{0}\\{1}", Environment.UserDomainName, Environment.UserName);
      m_log.Info("          Operating System: {0}", new Microsoft.VisualBasic.Devices.ComputerInfo().OSFullName);
      m_log.Info("            .NET Framework: {0}", Environment.Version);
      m_log.Info("           Processor Count: {0}", Environment.ProcessorCount);
      string env = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
      // A missing value or any value starting with "x86" (case-insensitive) counts as 32 bits; for
      // example "AMD64" gives 64.
      int architecture = string.IsNullOrEmpty(env) || string.Compare(env, 0, "x86", 0, 3, true) == 0 ? 32 : 64;
      m_log.Info("              Architecture: {0} bits", architecture);
      if (architecture == 64)
        m_log.Info("                   IsWow64: {0}", (IntPtr.Size == 4));
      m_log.Info("");
      m_log.Info("  Versions");
      m_log.Info("");
      m_log.Info("          X9Viewer Version: {0}", Application.ProductVersion);
      m_log.Info("            x9Core Version: {0}", GetModuleVersion("x9Core.dll"));
      // Chooses the 64-bit library name when the process itself is 64-bit (8-byte pointers).
      m_log.Info("            AmpLib Version: {0}", GetModuleVersion(IntPtr.Size == 8? "amplib64.dll" : "amplib.dll"));
      m_log.Info("             AmpLM Version: {0}", GetModuleVersion(IntPtr.Size == 8 ? "ampLM64.dll" : "ampLM.dll"));
      m_log.Info("");
      m_log.Info("  Settings");
      m_log.Info("");

      m_log.Info("    X9.37 Record 61 Format: {0}", X9View.GlobalSettings.Record61Type);
      m_log.Info("      Default 937 Standard: {0}", X9View.GlobalSettings.Default937);
      m_log.Info("      Default 180 Standard: {0}", X9View.GlobalSettings.Default180);
      m_log.Info("      Default UCD Standard: {0}", X9View.GlobalSettings.DefaultUCD);
      m_log.Info("      Default CRD Standard: {0}", X9View.GlobalSettings.DefaultCRD);
      m_log.Info("              Log Activity: {0}", X9View.GlobalSettings.IsAuditLogEnabled);
      m_log.Info("         Working Directory: {0}", X9View.GlobalSettings.WorkingDirectory);
      m_log.Info("            Default OpenAs: {0}", X9View.GlobalSettings.OpenAs);
      if(X9View.GlobalSettings.IsDebugLogEnabled)
        m_log.Info("                 Debug Log: {0}", X9View.GlobalSettings.DebugLog);
      m_log.Info("                   Analyze: {0}", X9View.GlobalSettings.IsAnalysisEnabled);
      m_log.Info("          Absolute Indices: {0}", X9View.GlobalSettings.UseAbsoluteIndices);
      m_log.Info("             Show Warnings: {0}", X9View.GlobalSettings.ShowWarnings);
      m_log.Info("             Update Totals: {0}", X9View.GlobalSettings.UpdateTotals);
      m_log.Info("             Update Fields: {0}", X9View.GlobalSettings.UpdateFields);
      m_log.Info("");
      m_log.Info("  License Bits");
      m_log.Info("");

      m_log.Info("            UnlimitedFiles: {0}", AmpLM.UnlimitedFiles);
      m_log.Info("                CanAnalyze: {0}", AmpLM.CanAnalyze);
      m_log.Info("             CanProcess180: {0}", AmpLM.CanProcess180);
      m_log.Info("                   CanEdit: {0}", AmpLM.CanEdit);
      m_log.Info("                 DataEntry: {0}", AmpLM.DataEntry);
      m_log.Info("                 IRD Print: {0}", AmpLM.XipPrint);

      m_log.Info("            ExpirationDate: {0}", AmpLM.ExpirationDate);
      m_log.Info("");
    }

    void X9View_LicenseError(object sender, EventArgs e)
    {
      m_log.Fatal("License limit exceeded (limit: " + AmpLM.MaxItems + ")");
    }

    #region File Events

    /// <summary>
    /// The file summary is logged before SwitchToFile, so it goes to the current (global)
    /// destination. Only the "OPENED BY" line starts the .mod log. m_filename and both flags must
    /// be set first, because SwitchToFile reads them.
    /// </summary>
    void X9View_FileOpen(object sender, FileOpenEventArgs e)
    {
      m_file = e.ImageFile;

      m_isAuditLogEnabledForFile = X9View.GlobalSettings.IsAuditLogEnabled;
      // The event-log copy is only enabled for an administrator.
      m_isEventLogEnabledForFile = ApplicationSettings.IsAdmin() && X9View.GlobalSettings.IsEventLogEnabled;

      m_filename = m_file.FileName;
      string dateTime = DateTime.Now.ToString("g");
      m_log.Info("{0}  OPENED \"{1}\"", dateTime, m_file.FileName);
      m_log.Info("");
      m_log.Info("        Encoding: {0}", m_file.CodePage);
      m_log.Info("      Byte Order: {0}", m_file.ByteOrder == ByteOrder.BigEndian ? "Big Endian" : "Little Endian");
      m_log.Info("          OpenAs: {0}", m_file.Standard.Description);
      m_log.Info("        Standard: {0}", m_file.StandardLevel);
      var file = m_file.Root as x9File;
      if (file != null)
      {
        if (file.HasDebitAmount)
          m_log.Info("    Debit Amount: {0}", X9View.FormatForDisplay(file.DebitAmount, file.IsCanadian));
        if (file.HasCreditAmount)
          m_log.Info("   Credit Amount: {0}", X9View.FormatForDisplay(file.CreditAmount, file.IsCanadian));
        if (file.HasAmount)
          m_log.Info("    Total Amount: {0}", X9View.FormatForDisplay(file.Amount, file.IsCanadian));
        bool isCanadian = m_file.IsCanadian;
        m_log.Info("     Create Date: {0}", X9View.FormatForDisplay(file.CreateDate, isCanadian));
        m_log.Info("     Create Time: {0}", X9View.FormatForDisplay(file.CreateTime, isCanadian));
      }
      m_log.Info("         Records: {0}", m_file.RecordCount);
      m_log.Info("           Items: {0}", m_file.ItemCount);
      m_log.Info("");

      SwitchToFile();

      m_log.Info("{0}  OPENED BY \"{1}\"", dateTime, Environment.UserName);
      m_log.Info("");
    }

    /// <summary>
    /// Starts at field 1, because field 0's text is shown as the record type in the header. The
    /// header is written once, and only if at least one field changed.
    /// </summary>
    private void EnumerateModifications(BaseRecord br)
    {
      bool header = true;
      for (int i = 1; i < br.FieldCount; ++i)
      {
        FieldData fd = br.Fields[i];
        if (fd.IsModified)
        {
          if (header)
          {
            m_log.Info("    MODIFIED RECORD {0} OF {1}, TYPE {2}", br.Index, m_file.RecordCount, br.Fields[0].Text);
            header = false;
          }
          m_log.Info("        \"{0}\" FROM \"{1}\" TO \"{2}\"", fd.Description, fd.OriginalText, fd.Text);
        }
      }
    }

    /// <summary>
    /// Walks the tree depth-first. Records are checked for changed fields, and a deleted container
    /// adds one line without walking its children. Changed-field lines are logged as they are
    /// found, while deletions are collected and logged afterwards by the caller.
    /// </summary>
    void EnumerateModifications(x9Obj root, List<string> deletions)
    {
      foreach (object o in root.Components)
      {
        BaseRecord br = o as BaseRecord;
        if (br != null)
        {
          EnumerateModifications(br);
          continue;
        }
        x9Obj obj = o as x9Obj;
        if (obj == null)
          continue;
        if (obj.IsDeleted)
          deletions.Add(string.Format("    DELETED \"{0}\"", obj.Name));
        else
          EnumerateModifications(obj, deletions);
      }
    }

    void X9View_FileBeginSave(object sender, EventArgs e)
    {
      // Lines logged during the save go into the memory buffer, so they only reach the .mod log
      // once the save succeeds.
      SwitchToTransaction();
      if (m_file != null)
      {
        x9File file = m_file.Root as x9File;
        if (file != null)
        {
          List<string> deletions = new List<string>();
          EnumerateModifications(file, deletions);
          if (deletions.Count > 0)
          {
            foreach(string str in deletions)
              m_log.Info(str);
            m_log.Info("");
          }
        }
      }
    }

    void X9View_FileSaveComplete(object sender, EventArgs e)
    {
      // Replays the buffered modifications into the file log, then writes SAVED to the file log
      // and to the global log, and ends back on the file log.
      SwitchToFile();

      foreach(string str in m_transactionTarget.Logs)
        m_log.Info(str);
      // Cleared so the next save does not repeat these lines.
      m_transactionTarget.Logs.Clear();

      string dateTime = DateTime.Now.ToString("g");
      m_log.Info("{0}  SAVED", dateTime);
      m_log.Info("");

      SwitchToGlobal();

      m_log.Info("{0}  SAVED", dateTime);
      
      SwitchToFile();
    }

    void X9View_FileSaveAsComplete(object sender, EventArgs e)
    {
      SwitchToFile();

      foreach (string str in m_transactionTarget.Logs)
        m_log.Info(str);
      m_transactionTarget.Logs.Clear();

      string dateTime = DateTime.Now.ToString("g");
      // m_file.FileName already holds the new name here.
      m_log.Info("{0}  SAVED AS \"{1}\"", dateTime, m_file.FileName);
      m_log.Info("");

      // Runs while file mode is still attached. GenerateEvent uses m_filename, which still holds
      // the old name until it is updated below.
      if (m_isEventLogEnabledForFile)
        GenerateEvent();

      SwitchToGlobal();

      m_log.Info("{0}  SAVED AS \"{1}\"", dateTime, m_file.FileName);
      // Updating this before SwitchToFile makes the new .mod log take its name from the new file.
      m_filename = m_file.FileName;

      SwitchToFile();

      // Starts the new file's log the same way FileOpen does.
      m_log.Info("{0}  OPENED BY \"{1}\"", dateTime, Environment.UserName);
      m_log.Info("");
    }

    void X9View_FileSaveFailed(object sender, EventArgs e)
    {
      // The buffered modification lines of the failed save are dropped.
      m_transactionTarget.Logs.Clear();
      SwitchToFile();
    }

    void X9View_FileClose(object sender, EventArgs e)
    {
      string dateTime = DateTime.Now.ToString("g");
      // CLOSED is written to the file log first, the event entry is posted, and then CLOSED is
      // written to the global log.
      m_log.Info("{0}  CLOSED", dateTime);
      m_log.Info("");

      if (m_isEventLogEnabledForFile)
        GenerateEvent();

      SwitchToGlobal();

      m_log.Info("{0}  CLOSED", dateTime);
    }

    #endregion

    #region Switches

    /// <summary>
    /// The first test detaches the current destination unless it is already global with auditing
    /// enabled. The second attaches trace.log unless it is already global. With auditing disabled,
    /// the state ends at None, so audit lines go nowhere. For example, switching from File with
    /// auditing on removes the file rules and then adds the global rule.
    /// </summary>
    void SwitchToGlobal()
    {
      if (m_targetType != TargetType.Global || X9View.GlobalSettings.IsAuditLogEnabled == false )
        DisableLog();
      if (m_targetType != TargetType.Global && X9View.GlobalSettings.IsAuditLogEnabled)
      {
        TraceLogFileFullName = Path.Combine(X9View.GlobalSettings.WorkingDirectory, "trace.log");
        // KeepFileOpen false closes the file after each write, and CreateDirs creates a missing
        // working directory.
        FileTarget fileTarget = new FileTarget { FileName = (Layout)TraceLogFileFullName, Name = AuditLogTargetName, CreateDirs = true, Layout = (Layout)s_layout, KeepFileOpen = false };
        m_rule = new NLog.Config.LoggingRule("audit", LogLevel.Info, fileTarget);
        LogManager.Configuration.AddTarget(fileTarget);
        LogManager.Configuration.LoggingRules.Add(m_rule);
        // Needed so the m_log instance that already exists picks up the changed rules.
        LogManager.ReconfigExistingLoggers();
        m_targetType = TargetType.Global;
      }
    }

    void SwitchToFile()
    {
      if (m_targetType != TargetType.File || m_isAuditLogEnabledForFile == false )
        DisableLog();
      if (m_targetType != TargetType.File && m_isAuditLogEnabledForFile)
      {
        // The log is named after the file, with a "mod" extension, in the working directory; for
        // example, "D:\in\cash.x9" becomes "<WorkingDirectory>\cash.mod".
        FileTarget fileTarget = new FileTarget { FileName = (Layout)Path.Combine(X9View.GlobalSettings.WorkingDirectory, Path.ChangeExtension(Path.GetFileName(m_filename), "mod")), Name = AuditLogTargetName, CreateDirs = true, Layout = (Layout)s_layout, KeepFileOpen = false };
        m_rule = new NLog.Config.LoggingRule("audit", LogLevel.Info, fileTarget);
        LogManager.Configuration.AddTarget(fileTarget);
        LogManager.Configuration.LoggingRules.Add(m_rule);
        // A second rule on the same logger name, so each line goes to both the .mod file and the
        // event buffer.
        if (m_isEventLogEnabledForFile)
        {
          m_eventRule = new NLog.Config.LoggingRule("audit", LogLevel.Info, m_eventLogTarget);
          LogManager.Configuration.AddTarget(m_eventLogTarget);
          LogManager.Configuration.LoggingRules.Add(m_eventRule);
        }
        LogManager.ReconfigExistingLoggers();
        m_targetType = TargetType.File;
      }
    }

    void SwitchToTransaction()
    {
      if (m_targetType != TargetType.Transaction || m_isAuditLogEnabledForFile == false )
        DisableLog();
      if (m_targetType != TargetType.Transaction && m_isAuditLogEnabledForFile)
      {
        m_transactionRule = new NLog.Config.LoggingRule("audit", LogLevel.Info, m_transactionTarget);
        LogManager.Configuration.AddTarget(m_transactionTarget);
        LogManager.Configuration.LoggingRules.Add(m_transactionRule);
        LogManager.ReconfigExistingLoggers();
        m_targetType = TargetType.Transaction;
      }
    }

    /// <summary>
    /// Removes the rules and targets that belong to the current state and resets it to None; does
    /// nothing when the state is already None.
    /// </summary>
    void DisableLog()
    {
      if (m_targetType != TargetType.None)
      {
        switch (m_targetType)
        {
        case TargetType.Global:
          LogManager.Configuration.LoggingRules.Remove(m_rule);
          LogManager.Configuration.RemoveTarget(Auditor.AuditLogTargetName);
          m_rule = null;
          break;

        case TargetType.Transaction:
          LogManager.Configuration.LoggingRules.Remove(m_transactionRule);
          LogManager.Configuration.RemoveTarget("transactionLog");
          m_transactionRule = null;
          break;

        case TargetType.File:
          // The event rule exists only if event logging was on when file mode was attached.
          if (m_eventRule != null)
          {
            LogManager.Configuration.LoggingRules.Remove(m_eventRule);
            LogManager.Configuration.RemoveTarget(Auditor.EventLogTargetName);
            m_eventRule = null;
          }
          LogManager.Configuration.LoggingRules.Remove(m_rule);
          LogManager.Configuration.RemoveTarget(Auditor.AuditLogTargetName);
          m_rule = null;
          break;
        }

        LogManager.ReconfigExistingLoggers();
        m_targetType = TargetType.None;
      }
    }

    #endregion

    /// <summary>
    /// Builds one entry: the file name, a blank line, then each captured line. It is written with
    /// source "x9Viewer" and event ID 100, only for an administrator. The buffer is cleared either
    /// way, so lines do not carry over into the next event.
    /// </summary>
    void GenerateEvent()
    {
      if (ApplicationSettings.IsAdmin())
      {
        StringBuilder str = new StringBuilder();
        str.AppendFormat("{0}\r\n\r\n", m_filename);
        foreach (string logstr in m_eventLogTarget.Logs)
          str.AppendFormat("{0}\r\n", logstr);
        EventLog.WriteEntry("x9Viewer", str.ToString(), EventLogEntryType.Information, 100);
      }
      m_eventLogTarget.Logs.Clear();
    }
  }
}
