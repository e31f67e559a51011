/*
 * Static helper hub for the web pages. It reads appSettings values, caching most of them lazily
 * with fallback defaults, and builds the connection string that the query, export, user and
 * reserve objects are created with. It resolves the current user and role, formats return reason
 * text, and hides, relabels or wires up ASP.NET controls. A lock-guarded pair of fields (running
 * flag and last-check time) is shared by every request and throttles status checks to one per
 * minute. GetService creates the WCF client, either from the default endpoint or from a net.tcp
 * address resolved through DNS.
 */
using System;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Security.Principal;
using System.Web.Security;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using MelsaRia.Internal.Extensions;
using System.Collections.Generic;
using System.Drawing;
using System.Web.UI.HtmlControls;
using GaltaVia;
using UtilityWeb;
using MelsaRia.X9SQL.Export;

namespace GaltaVia
{
  /// <summary>
  /// All members are static, so the cached fields declared at the bottom are shared by every
  /// request in the application domain.
  /// </summary>
  public class Globals
  {
    public static bool Item25ReturnMode { get { return X9Settings.Item25ReturnMode; } }
    public static bool ReturnDepositMode { get { return X9Settings.ReturnDepositMode; } }

    /// <summary>
    /// Under m_lock, returns true only when no check has been stamped yet or the last stamp is at
    /// least a minute old, and stamps the current time in the same critical section so concurrent
    /// callers in that window get false. Example: stamp 10:00:00, a call at 10:00:59 gives false,
    /// and a call at 10:01:00 gives true and restamps 10:01:00.
    /// </summary>
    public static bool IsTimeToCheckStatus()
    {
      Boolean bNeedCheck = false;

      lock (m_lock)
      {
        if (!m_LastCheckedStatus.HasValue || (m_LastCheckedStatus <= DateTime.Now.AddMinutes(-1)))
          bNeedCheck = true;

        if (bNeedCheck)
          m_LastCheckedStatus = new DateTime?(DateTime.Now);
      }

      return bNeedCheck;
    }
    public static bool SystemIsRunning
    {
        get { return m_SystemIsRunning; }

        // Setting the flag also restamps the check time, so IsTimeToCheckStatus returns false for
        // a minute after any explicit update; the getter reads the volatile field without taking
        // the lock.
        set {
          lock (m_lock)
          {
            m_SystemIsRunning = value;
            m_LastCheckedStatus = DateTime.Now;
          }
        }
    }
    /// <summary>
    /// Only a message containing "actively refused" clears the running flag; any other exception
    /// leaves it as it was.
    /// </summary>
    public static void FlagSystemError(Exception ex)
    {
      if (ex.Message.Contains("actively refused"))
      {
        SystemIsRunning = false;    // The service is not running right now.
      }
    }

    /// <summary>
    /// A null setting yields null rather than a string holding only the prefix.
    /// </summary>
    public static string ConnectionString { get { return X9Settings.ConnectionString == null ? null : "Application Name=DALSANOWebsite;" + X9Settings.ConnectionString; } }

    /// <summary>
    /// Only a non-empty value is cached, so a missing key is read again on every access.
    /// </summary>
    public static string TempDirLogical { get { if (string.IsNullOrEmpty(_TempDirLogical)) _TempDirLogical = ConfigurationManager.AppSettings["TempDirLogical"]; return _TempDirLogical; } }
    /// <summary>
    /// The first successful mapping is cached, and later calls ignore the server argument.
    /// </summary>
    public static string GetTempDirPhysical(HttpServerUtility server) { if (string.IsNullOrWhiteSpace(_TempDirPhysical)) _TempDirPhysical = server.MapPath(TempDirLogical); return _TempDirPhysical; }

    public static string PaperCaptureSharedFolder
    {
      get { if (string.IsNullOrEmpty(_PaperCaptureSharedFolder)) _PaperCaptureSharedFolder = ConfigurationManager.AppSettings["PaperCaptureSharedFolder"]; return _PaperCaptureSharedFolder; }
    }
    public static string PaperCaptureArchiveFolder
    {
      get { if (string.IsNullOrEmpty(_PaperCaptureArchiveFolder)) _PaperCaptureArchiveFolder = ConfigurationManager.AppSettings["PaperCaptureArchiveFolder"]; return _PaperCaptureArchiveFolder; }
    }
    /// <summary>
    /// If the key is missing or not an integer, the cache stays empty, so the setting is re-parsed
    /// on each access and 400 is returned.
    /// </summary>
    public static int PaperCapturePageResolution
    {
      get
      {
        if (!_PaperCapturePageResolution.HasValue)
        {
          int capturePageResolution; if (int.TryParse(ConfigurationManager.AppSettings["PaperCapturePageResolution"], out capturePageResolution)) _PaperCapturePageResolution = capturePageResolution;
        }
        return _PaperCapturePageResolution.GetValueOrDefault(400);
      }
    }
    /// <summary>
    /// Same lazy parse as the resolution setting, with a fallback of 0 when the value is missing or
    /// unparsable.
    /// </summary>
    public static int PaperCaptureCheckWidth
    {
      get
      {
        if (!_PaperCaptureCheckWidth.HasValue)
        {
          int captureCheckWidth; if (int.TryParse(ConfigurationManager.AppSettings["PaperCaptureCheckWidth"], out captureCheckWidth)) _PaperCaptureCheckWidth = captureCheckWidth;
        }
        return _PaperCaptureCheckWidth.GetValueOrDefault(0);
      }
    }
    private static Nullable<int> _PaperCapturePageResolution;
    private static Nullable<int> _PaperCaptureCheckWidth;
    /// <summary>
    /// Falls back to 90 minutes while the setting is missing or not an integer.
    /// </summary>
    public static int MinutesBeforeManualItemUnlockEnabled
    {
      get
      {
        if (!_MinutesBeforeManualItemUnlockEnabled.HasValue)
        {
          int minutes; if (int.TryParse(ConfigurationManager.AppSettings["MinutesBeforeManualItemUnlockEnabled"], out minutes)) _MinutesBeforeManualItemUnlockEnabled = minutes;
        }
        return _MinutesBeforeManualItemUnlockEnabled.GetValueOrDefault(90);
      }
    }
    private static Nullable<int> _MinutesBeforeManualItemUnlockEnabled;

    /// <summary>
    /// Convert.ToBoolean returns false for a null string, so a missing key gives false, and text
    /// other than true/false throws and is caught as false.
    /// </summary>
    public static bool RemoveFileLimitToNonProcessed
    {
      get { try { return Convert.ToBoolean(ConfigurationManager.AppSettings["RemoveFileLimitToNonProcessed"]); } catch { return false; } }
    }
    /// <summary>
    /// A missing key still yields false, because Convert.ToBoolean(null) does not throw; the
    /// catch's true applies only to unparsable text.
    /// </summary>
    public static bool IncludeReasonCodeInDescription
    {
      get { try { return Convert.ToBoolean(ConfigurationManager.AppSettings["IncludeReasonCodeInDescription"]); } catch { return true; } }
    }
    /// <summary>
    /// Null and a space both return the blank-code reason as is, with no truncation or code prefix.
    /// Other codes get reason text cut by Left(100) and, when IncludeReasonCodeInDescription is
    /// true, prefixed with the code, e.g. 'A' with reason "Text" gives "A-Text".
    /// </summary>
    public static string GetReturnReasonText(Char? code)
    {
      if (code == null || code == ' ')
        return X9Settings.GetReason(' ');

      string msg = X9Settings.GetReason(code).Left(100);

      if (!IncludeReasonCodeInDescription)
        return msg;

      return code + "-" + msg;
    }
    /// <summary>
    /// Only the first character is used; a null or empty string goes through the null branch, the
    /// same as a space.
    /// </summary>
    public static string GetReturnReasonText(String code)
    {
      Char? c = null;
      if (code != null && code.Length > 0)
        c = code[0];

      return GetReturnReasonText(c);
    }
    public static string ServicePort {  get { return ConfigurationManager.AppSettings["ServicePort"]; } }
    public static string ServiceServerName { get { return ConfigurationManager.AppSettings["ServiceServerName"]; } }

    public static string EndorsingBankRoutingNum { get { return ConfigurationManager.AppSettings["EndorsingBankRoutingNum"]; } }

    public static bool BackgroundDelete { get { try { return Convert.ToBoolean(ConfigurationManager.AppSettings["BackgroundDelete"]); } catch { return false; } } }

    public static string SystemLogoUrl { get { return "~/Images/MelsaRia.jpg"; } }

    /// <summary>
    /// Uses the request's identity name when a context and user exist, and otherwise the process
    /// account name, which is also used if reading the identity throws. Each access builds a new
    /// X9User and looks the user up again.
    /// </summary>
    public static UserInfo CurrentUser
    {
      get
      {
        String user;
        try
        {
          if (HttpContext.Current != null && HttpContext.Current.User != null)
            user = HttpContext.Current.User.Identity.Name;
          else
            user = System.Environment.UserName;
        }
        catch { user = System.Environment.UserName; }


        return new X9User(ConnectionString).GetUser(user);
      }
    }

    /// <summary>
    /// Needs a live request context, because HttpContext.Current.User is passed without a null
    /// test. The five configured group names decide which role flags are set.
    /// </summary>
    public static UserRole CurrentUserRole
    {
      get
      {
        return new X9User(ConnectionString).CurrentUserRole(HttpContext.Current.User,
          ConfigurationManager.AppSettings["UserGroup"],
          ConfigurationManager.AppSettings["SuperUserGroup"],
          ConfigurationManager.AppSettings["AdminGroup"],
          ConfigurationManager.AppSettings["ReadOnlyUserGroup"],
          ConfigurationManager.AppSettings["RemoveFileUserGroup"]);
      }
    }

    public static string ConfigValue(string Keyword)
    {
      return ConfigValue(Keyword, false);

    }

    /// <summary>
    /// Any exception while reading appSettings is swallowed and treated like a missing key. Missing
    /// becomes "", and an empty value throws only when Required is true.
    /// </summary>
    public static string ConfigValue(string Keyword, bool Required)
    {
      String ret = "";
      try { ret = System.Configuration.ConfigurationManager.AppSettings[Keyword]; } catch (Exception ex) { String s = ex.Message; }

      ret = ret == null ? "" : ret;

      if (ret.Length == 0 && Required)
        throw new Exception(String.Format("Configuration value for keyword [{0}] is missing", Keyword));

      return ret;
    }

    /// <summary>
    /// Builds a new list on each access, in ReturnCodes order, pairing the formatted text with the
    /// code character as the item's string value.
    /// </summary>
    public static List<ReturnReasonItem> ReturnReasons
    {
      get
      {
        var list = new List<ReturnReasonItem>();

        var codes = X9Settings.ReturnCodes;
        foreach (var code in codes)
        {
          string reasonText = GetReturnReasonText(code.Code);
          list.Add(new ReturnReasonItem(reasonText, code.Code.ToString()));
        }
        return list;
      }
    }


    /// <summary>
    /// Each call returns a new instance bound to the prefixed connection string.
    /// </summary>
    public static X9Query NewX9Query()
    {
      return new X9Query(Globals.ConnectionString);
    }

    public static X9Export NewX9Export()
    {
      return new X9Export(Globals.ConnectionString);
    }

    /// <summary>
    /// Gives the same value as Item25ReturnMode.
    /// </summary>
    public static Boolean EnableReturns()
    {
     return X9Settings.Item25ReturnMode;
    }

    public enum RoleSetting { User, SuperUser, Admin, ReadOnlyUser, RemoveFileUser };

    /// <summary>
    /// Each call fetches the role afresh through CurrentUserRole; an enum value not listed in the
    /// switch returns false.
    /// </summary>
    public static bool IsInRole(RoleSetting Role)
    {
      UserRole role = CurrentUserRole;

      switch (Role)
      {
        case RoleSetting.User:
          return role.IsUser;
        case RoleSetting.SuperUser:
          return role.IsSuperUser;
        case RoleSetting.Admin:
          return role.IsAdminUser;
        case RoleSetting.ReadOnlyUser:
          return role.IsReadOnlyUser;
        case RoleSetting.RemoveFileUser:
          return role.IsRemoveFileUser;
      }

      return false;
    }

    public static bool IsSuperUser()
    {
      return IsInRole(RoleSetting.SuperUser);
    }

    public static bool IsUser()
    {
      return IsInRole(RoleSetting.User);
    }

    public static bool IsAdmin()
    {
      return IsInRole(RoleSetting.Admin);
    }

    public static bool IsRemoveFileUser()
    {
      return IsInRole(RoleSetting.RemoveFileUser);
    }

    /// <summary>
    /// MarkedForReview is shown as "Marked For Return" and Invalid as "Invalid For Return"; any
    /// unlisted status gives "Unknown".
    /// </summary>
    public static String ItemStatusText(EItemStatus eis)
    {
      switch (eis)
      {
        case EItemStatus.Presented: return "Presented";
        case EItemStatus.MarkedForReview: return "Marked For Return";
        case EItemStatus.Invalid: return "Invalid For Return";
        case EItemStatus.Returned: return "Returned";
        case EItemStatus.WaitReview: return "Waiting Review";
      }
      return "Unknown";
    }

    /// <summary>
    /// The first access creates C:\Temp if it is absent and caches the fixed file path; later
    /// accesses skip the directory check.
    /// </summary>
    public static String LogFileName
    {
      get
      {
        if (string.IsNullOrEmpty(_LogFileName))
        {
          if (!Directory.Exists(@"C:\Temp")) { Directory.CreateDirectory(@"C:\Temp"); }
          _LogFileName = @"C:\Temp\X9Trace.log";
        }

        return _LogFileName;
      }
    }

    public static void LogClear()
    {
    }

    public static void LogMessage(String msg)
    {
    }


    public static void HideControl(Panel ctrl, String id)
    {
      for (int x = 0; x < ctrl.Controls.Count; x++)
      {
        Control c = ctrl.Controls[0].FindControl(id);
        if (c != null)
        {
          c.Visible = false;
        }
      }
    }

    /// <summary>
    /// Only the first column whose header text matches exactly is hidden.
    /// </summary>
    public static void HideColumn(PagingGridView table, String headertext)
    {
      for (int x = 0; x < table.Columns.Count; x++)
      {
        if (table.Columns[x].HeaderText == headertext)
        {
          table.Columns[x].Visible = false;
          return;
        }
      }
    }

    /// <summary>
    /// Clears borders only on data rows, for every column index; header, footer and pager rows keep
    /// theirs.
    /// </summary>
    public static void HideGridLine(PagingGridView table)
    {
      for (int x = 0; x < table.Columns.Count; x++)
      {
        foreach (GridViewRow row in table.Rows)
        {
          if (row.RowType == DataControlRowType.DataRow)
          {
            row.Cells[x].BorderWidth=0;
            row.Cells[x].BorderColor = Color.White;
          }
        }
      }
    }

    /// <summary>
    /// Renames only the first header cell whose text matches exactly.
    /// </summary>
    public static void ReLabelColumn(PagingGridView table, String fromText, String toText)
    {
      if (table.HeaderRow.Cells == null) return;

      for (int x = 0; x < table.Columns.Count; x++)
      {
        if (table.HeaderRow.Cells[x].Text == fromText)
        {
          table.HeaderRow.Cells[x].Text = toText;
          return;
        }
      }
    }

    /// <summary>
    /// For every repeater item, searches within the item's first child for the id. The found
    /// control must be an HtmlTableCell for the cast to succeed.
    /// </summary>
    public static void HideColumn(ref Repeater table, String id)
    {
      foreach (Control ctrl in table.Controls)
      {
        HtmlTableCell c = (HtmlTableCell)ctrl.Controls[0].FindControl(id);
        if (c != null)
        {
          c.Visible = false;
        }
      }
    }

    /// <summary>
    /// Sets the inner text of the matching cell in every item that has one.
    /// </summary>
    public static void LabelColumn(ref Repeater table, String id, String text)
    {
      foreach (Control ctrl in table.Controls)
      {
        HtmlTableCell c = (HtmlTableCell)ctrl.Controls[0].FindControl(id);
        if (c != null)
        {
          c.InnerText= text;
        }
      }
    }


    /// <summary>
    /// Rows with fewer cells than index + 1 are skipped, so ragged rows do not throw.
    /// </summary>
    public static void HideColumn(ref Table table, int index)
    {
      foreach (TableRow row in table.Rows)
      {
        if ((row.Cells.Count-1) >= index)
          row.Cells[index].Visible = false;

      }
    }

    /// <summary>
    /// Needs at least two rows, with the first a TableHeaderRow, and matches header cell IDs
    /// case-insensitively; the matched position is then hidden in every row. Example: header IDs
    /// "a", "b", "c" and id "B" give count 1, so cell 1 is hidden in each row. Without a match
    /// nothing changes.
    /// </summary>
    public static void HideColumn(ref Table table, String id)
    {
      int count = 0;
      Boolean found = false;
      if (table.Rows.Count > 1)
      {
        TableHeaderRow teh = table.Rows[0] as TableHeaderRow;
        if (teh != null)
        {
          foreach (TableHeaderCell hcell in teh.Cells)
          {
            if (hcell.ID.ToLower() == id.ToLower())
            {
              found = true;
              break;
            }
            count++;

          }
        }
      }

      if (found) {
        HideColumn(ref table, count);
      }
    }

    private static string _LogFileName;

    /// <summary>
    /// A missing key gives 1000 (height 375); a present but non-numeric value throws from
    /// Convert.ToInt32.
    /// </summary>
    public static int DefaultCheckImageWidth { get { var value = ConfigurationManager.AppSettings["DefaultCheckImageWidth"]; if (value == null) return 1000; return Convert.ToInt32(value); } }
    public static int DefaultCheckImageHeight { get { var value = ConfigurationManager.AppSettings["DefaultCheckImageHeight"]; if (value == null) return 375; return Convert.ToInt32(value); } }

    /// <summary>
    /// Walks the whole control tree twice, Buttons first and then LinkButtons.
    /// </summary>
    public static void SubmitOnlyOnce(Page page)
    {
      List<Button> list = FindControls<Button>(page.Controls);

      foreach (Button b in list)
      {
        SubmitOnlyOnce(b, page);
      }

      List<LinkButton> list2 = FindControls<LinkButton>(page.Controls);

      foreach (LinkButton b in list2)
      {
        SubmitOnlyOnce(b, page);
      }
    }


    /// <summary>
    /// A control that already has an onclick script is left alone. Otherwise the handler's return
    /// value governs the click, since returning false from onclick cancels the postback in the
    /// browser.
    /// </summary>
    public static void SubmitOnlyOnce(WebControl button, Page page)
    {
      if (!string.IsNullOrWhiteSpace(button.Attributes["onclick"]))
        return;

      const string TEXT = "return showWait(this);";

      button.Attributes.Add("onclick", TEXT);
    }
    /// <summary>
    /// Depth-first, pre-order search that passes the same results list through the recursion, so a
    /// parent appears before its descendants.
    /// </summary>
    public static List<T> FindControls<T>(ControlCollection controls, List<T> results = null) where T : Control
    {
      if (results == null)
        results = new List<T>();
      foreach (Control control in controls)
      {
        if (control is T)
          results.Add((T)control);
        if (control.HasControls()) 
          FindControls<T>(control.Controls, results);
      }
      return results;
    }

    /// <summary>
    /// With no server name or port configured, the client's default endpoint configuration is used.
    /// Otherwise the host is resolved through DNS and the named NetTcpBinding configuration is
    /// used. If resolution returns no addresses, service stays null. Any exception falls back to
    /// the default client, and if that also fails, null is returned.
    /// </summary>
    public static X9ImageClearing.Website.X9ImageClearingRef.IX9ImageClearing GetService()
    {
      DBLogger logger = new DBLogger();
      X9ImageClearing.Website.X9ImageClearingRef.IX9ImageClearing service = null;
      try
      {
        if (string.IsNullOrEmpty(ServiceServerName) || string.IsNullOrEmpty(ServicePort))
        {
          MelsaRia.Tools.Benchmark b2 = new MelsaRia.Tools.Benchmark();
          service = new X9ImageClearing.Website.X9ImageClearingRef.X9ImageClearingClient();

          // Durations are recorded and logged only when TraceSQL is on.
          if (X9Settings.TraceSQL)
          {
            logger.Benchmark = b2.Duration;
            logger.LogTechyMessage("Connected to server with default endpoint");
          }
        }
        else
        {
          MelsaRia.Tools.Benchmark bIP = new MelsaRia.Tools.Benchmark();
          MelsaRia.Tools.Benchmark bIP2 = new MelsaRia.Tools.Benchmark();
          System.Net.IPHostEntry hostInfo = System.Net.Dns.GetHostEntry(ServiceServerName);
          if (X9Settings.TraceSQL)
          {
            StringBuilder addr = new StringBuilder();
            addr.AppendFormat("{0} IP addresses for {1}: ", hostInfo.AddressList.Length, ServiceServerName);
            foreach (var ip in hostInfo.AddressList)
            {
              addr.AppendFormat("{0} ", ip);
            }
            logger.Benchmark = bIP2.Duration;
          }


          if (hostInfo.AddressList.Length > 0)
          {
            string conn = string.Format("net.tcp://{0}:{1}/X9ImageClearing/tcp", hostInfo.AddressList[hostInfo.AddressList.Length - 1], ServicePort);
            var add = new System.ServiceModel.EndpointAddress(conn);
            var binding = new System.ServiceModel.NetTcpBinding("NetTcpBinding_IX9ImageClearing");
            service = new X9ImageClearing.Website.X9ImageClearingRef.X9ImageClearingClient(binding, add);

            if (X9Settings.TraceSQL)
            {
              logger.Benchmark = bIP.Duration;
              logger.LogTechyMessage("Connected to server at " + conn);
            }
          }
        }
      }
      catch (Exception e)
      {
        logger.LogTechyMessage("Error getting server address. Using default. " + DBLogger.ExceptionMsg(e));
        try
        {
          service = new X9ImageClearing.Website.X9ImageClearingRef.X9ImageClearingClient();
        }
        catch (Exception e2)
        {
          logger.LogTechyMessage("Unable to use default server address. " + DBLogger.ExceptionMsg(e2));
        }
      }

      return service;
    }

    /// <summary>
    /// Only X9Exception is caught and logged; any other exception reaches the caller.
    /// </summary>
    public static void ReleaseItemsByCurrentUser()
    {
      DBLogger logger = new DBLogger();
      try
      {
        string conn = Globals.ConnectionString;
        var info = new ConnectionInfo(conn);

        X9Reserve.ReleaseItemsForCurrentUser(info);
      }
      catch (X9Exception ex)
      {
        logger.LogErrorMessage(ex);
      }
    }

    /// <summary>
    /// Counts cells up to the first BoundField whose DataField equals the name exactly. Example:
    /// fields Id, Name, Amount searched for "Name" give 1. With no match, the result is the cell
    /// count, one past the last index.
    /// </summary>
    public static int GetColumnIndexByName(GridViewRow row, string SearchColumnName)
    {
      // Return the index of a column having a specific column name in a GridView.
      int columnIndex = 0;
      foreach (DataControlFieldCell cell in row.Cells)
      {
        if (cell.ContainingField is BoundField)
          if (((BoundField)cell.ContainingField).DataField.Equals(SearchColumnName))
            break;
        columnIndex++;
      }

      return columnIndex;
    }

    #region Delegates
    public delegate void ControlErrorEventHandler(Object sender, ControlErrorEventArgs CEEA);
    #endregion

    /// <summary>
    /// Guards the running flag and the last-check time together, so updates to them stay
    /// consistent.
    /// </summary>
    private static readonly object m_lock = new object();
    /// <summary>
    /// Volatile because the SystemIsRunning getter reads it without the lock.
    /// </summary>
    private static volatile Boolean m_SystemIsRunning = true;
    /// <summary>
    /// Null means no check has happened yet, so the first IsTimeToCheckStatus call returns true.
    /// </summary>
    private static DateTime? m_LastCheckedStatus = null;
    private static string _TempDirLogical = null;
    private static string _TempDirPhysical = null;
    private static string _PaperCaptureSharedFolder = null;
    private static string _PaperCaptureArchiveFolder = null;
  }
}
