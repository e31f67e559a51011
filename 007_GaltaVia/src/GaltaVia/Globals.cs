/*
 * Gathers the web application's shared settings and page helpers into static members. Many
 * properties read appSettings through three parse-with-default helpers, some cache their first
 * usable value in static fields, and others forward to X9Settings. Role checks build a fresh
 * UserRole from the current HTTP user and the configured group names, and the Is* helpers combine
 * those answers. Grid, table and repeater helpers hide or relabel columns, SubmitOnlyOnce attaches
 * a wait script to buttons, and LoadDDLStatus fills the status list for the active return or
 * deposit mode. GetService builds the image clearing client. One lock guards the running flag and
 * the status-check timestamp.
 */
using System;
using System.Data;
using System.Configuration;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.ServiceModel;
using System.Data.SqlClient;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Drawing;
using System.ServiceModel.Description;
using System.Web.UI.HtmlControls;
using UtilityWeb;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Settings;


namespace GaltaVia
{
    /// <summary>
    /// Every member is static, so each cached field below is shared by all requests in the
    /// application domain.
    /// </summary>
    public class Globals
    {
      /// <summary>
      /// Guards writes to m_SystemIsRunning and all access to m_LastCheckedStatus. The
      /// SystemIsRunning getter reads without the lock, and volatile keeps that read from seeing a
      /// stale cached value.
      /// </summary>
      static readonly object m_lock = new object();
      static volatile bool m_SystemIsRunning = true;
      /// <summary>
      /// Null until the first status check or the first SystemIsRunning assignment, and
      /// IsTimeToCheckStatus treats null as due.
      /// </summary>
      static DateTime? m_LastCheckedStatus = null;

      /// <summary>
      /// A null cache means no value has parsed yet. A missing or unparsable setting is read again
      /// on every access while the property's default is returned.
      /// </summary>
      static int? _PaperCapturePageResolution;
      static int? _PaperCaptureCheckWidth;
  
      
      
      static int? _MinutesBeforeManualItemUnlockEnabled;
      
      /// <summary>
      /// Filled once by LogFileName and kept for the life of the application domain.
      /// </summary>
      static string _LogFileName;
      
      /// <summary>
      /// Returns the default when the key is missing, empty or whitespace-only, or when reading the
      /// configuration throws. For example, a value of "   " yields defaultValue.
      /// </summary>
      static string GetStringSetting(string key, string defaultValue)
      {
        string result = defaultValue;
        try
        {
          result = Convert.ToString(ConfigurationManager.AppSettings[key]);
          if (string.IsNullOrWhiteSpace(result))  result = defaultValue;
        }
        catch {
          result = defaultValue;
        }
        return result;
      }

      /// <summary>
      /// Matching is case-insensitive on the words: "true", "on" and "1" give true, and "false",
      /// "off" and "0" give false. Any other text, such as "yes" or " true" with a leading space,
      /// keeps the default, as does a missing key.
      /// </summary>
      static bool GetBoolSetting(string key, bool defaultValue)
    {
      bool result = defaultValue;
      try
      {
          string s = ConfigurationManager.AppSettings[key];
          if (s != null) {
              if (s.ToLower() == "true" || s.ToLower() == "on" || s == "1") {
                  result = true;
              }
              else if (s.ToLower() == "false" || s.ToLower() == "off" || s == "0")
              {
                  result = false;
              }
          }
      }
      catch { 
          result = defaultValue;
      }
      return result;
    }
      
      /// <summary>
      /// A missing key returns the default. Text that Convert.ToInt32 rejects throws, is caught,
      /// and also returns the default, for example "abc", "1.5" or a number beyond the int range.
      /// </summary>
      static int GetIntSetting(string key, int defaultValue)
    {
      int result = defaultValue;
      try
      {
          string s = ConfigurationManager.AppSettings[key];
          if (s != null)
          {
              result = Convert.ToInt32(s);
          }
      }
      catch
      {
          result = defaultValue;
      }
      return result;
    }
      
      
      /// <summary>
      /// Reads the X9Settings flag on every access with no caching, so a change there shows at
      /// once. ReturnDepositMode below works the same way.
      /// </summary>
      public static bool Item25ReturnMode
    {
      get { return X9Settings.X9Returns_InForwards_OutReturns; }
    }

    public static bool ReturnDepositMode
    {
        get { return X9Settings.ReturnDeposits_Routing_InReturns_OutForwards; }
    }

    public static string TitleSubText
    {
      get 
      {
            return "Return Deposit";
      }
    }

    /// <summary>
    /// Returns true at most once per minute across all callers. The result is true when no check
    /// has been recorded or the last one is at least a minute old, and the timestamp is reset
    /// inside the same lock, so concurrent callers in that minute get false. Example: stamped 30
    /// seconds ago gives false; stamped 61 seconds ago gives true and restamps.
    /// </summary>
    public static bool IsTimeToCheckStatus()
    {
      bool result = false;
      lock (m_lock)
      {
        if (m_LastCheckedStatus.HasValue && m_LastCheckedStatus <= DateTime.Now.AddMinutes(-1))
        {
          result = true;
        }
        else if (!m_LastCheckedStatus.HasValue)
        {
          result = true;
        }
        if (result)
        {
          System.Diagnostics.Debug.Print("Time to chack status");
        }

        if (result)
          m_LastCheckedStatus = DateTime.Now;

      }
      return result;
    }

    /// <summary>
    /// Setting the flag also stamps m_LastCheckedStatus. That pushes the next true from
    /// IsTimeToCheckStatus a full minute out.
    /// </summary>
    public static bool SystemIsRunning
    {
      set
      {
        lock (m_lock)
        {
          m_SystemIsRunning = value;
          m_LastCheckedStatus = DateTime.Now;
        }
      }
      get
      {
        return m_SystemIsRunning;
      }
    }

    public delegate void ControlErrorEventHandler(object sender, ControlErrorEventArgs CEEA);

        public enum RoleSetting
        {
            User = 0,
            SuperUser = 1,
            Admin = 2,
            ReadOnlyUser = 3,
            RemoveFileUser = 4,
        }

        /// <summary>
        /// Only an exception whose message contains "actively refused" marks the system as not
        /// running. Every other exception leaves the flag unchanged, and nothing here sets it back
        /// to true.
        /// </summary>
        public static void FlagSystemError(Exception ex)
        {
            if (ex.Message.Contains("actively refused"))
                SystemIsRunning = false;
        }

        /// <summary>
        /// Prepends an Application Name keyword to X9Settings' connection string on every read. A
        /// null setting passes through as null rather than as a string holding only the prefix.
        /// </summary>
        public static string ConnectionString
        {
            get
            {
                if (X9Settings.ConnectionString == null)
                {
                    return null;
                }
                else
                {
                    return "Application Name=DALSANOWebsite;" + X9Settings.ConnectionString;
                }
            }
        }

        /// <summary>
        /// Lazily filled path caches. TempDirLogical re-reads appSettings while its cache is null
        /// or empty.
        /// </summary>
        static string _TempDirLogical = null;
        static string _TempDirPhysical = null;
        public static string TempDirLogical
        {
            get
            {
                if (String.IsNullOrEmpty(_TempDirLogical) )  
                    _TempDirLogical = ConfigurationManager.AppSettings["TempDirLogical"];
                return _TempDirLogical;
            }
        }
        /// <summary>
        /// Maps the logical folder once. The first non-blank mapped path is kept for the
        /// application domain, so later calls return it without using their server argument.
        /// </summary>
        public static string GetTempDirPhysical(HttpServerUtility server)
        {

            if (String.IsNullOrWhiteSpace(_TempDirPhysical) )
                _TempDirPhysical = server.MapPath(TempDirLogical);
            return _TempDirPhysical;
        }

        /// <summary>
        /// Same lazy pattern as TempDirLogical. A missing key stays null and is looked up again on
        /// the next read.
        /// </summary>
        public static string PaperCaptureSharedFolder
        {
            get
            {
                if (String.IsNullOrEmpty(_PaperCaptureSharedFolder) )
                    _PaperCaptureSharedFolder = ConfigurationManager.AppSettings["PaperCaptureSharedFolder"];
                return _PaperCaptureSharedFolder;
            }
        }

        static string _PaperCaptureSharedFolder = null;
        static string _PaperCaptureArchiveFolder = null;
        public static string PaperCaptureArchiveFolder
        {
            get
            {
                if (String.IsNullOrEmpty(_PaperCaptureArchiveFolder) )
                    _PaperCaptureArchiveFolder = ConfigurationManager.AppSettings["PaperCaptureArchiveFolder"];
                return _PaperCaptureArchiveFolder;
            }
        }
        
        
        
        
        /// <summary>
        /// Parses the setting once and caches it, so "300" yields 300 from then on. A missing or
        /// non-integer value leaves the cache null and returns 400 on each read.
        /// </summary>
        public static int PaperCapturePageResolution
        {
            get
            {
                if (_PaperCapturePageResolution == null)
                {

                  int value;
                  if (Int32.TryParse(ConfigurationManager.AppSettings["PaperCapturePageResolution"], out value))
                  {
                    _PaperCapturePageResolution = value;
                  }
                }

                return _PaperCapturePageResolution.GetValueOrDefault(400);
            }
        }

        /// <summary>
        /// Same caching as PaperCapturePageResolution, but the fallback is 0.
        /// </summary>
        public static int PaperCaptureCheckWidth
        {
            get
            {
                if (_PaperCaptureCheckWidth == null)
                {

                  int value;
                  if (Int32.TryParse(ConfigurationManager.AppSettings["PaperCaptureCheckWidth"], out value))
                  {
                    _PaperCaptureCheckWidth = value;
                  }
                }

                return _PaperCaptureCheckWidth.GetValueOrDefault(0);
            }
        }

        /// <summary>
        /// Same caching again, with 90 returned when the setting is missing or not an integer.
        /// </summary>
        public static int MinutesBeforeManualItemUnlockEnabled
        {
            get
            {
                if (_MinutesBeforeManualItemUnlockEnabled == null)
                {

                  int value;
                  if (Int32.TryParse(ConfigurationManager.AppSettings["MinutesBeforeManualItemUnlockEnabled"], out value))
                  {
                    _MinutesBeforeManualItemUnlockEnabled = value;
                  }
                }

                return _MinutesBeforeManualItemUnlockEnabled.GetValueOrDefault(90);
            }
        }
        
        /// <summary>
        /// This and the other GetBoolSetting-backed properties re-read appSettings on every access
        /// instead of caching.
        /// </summary>
        public static bool RemoveFileLimitToNonProcessed
        {
            get
            {
                return GetBoolSetting("RemoveFileLimitToNonProcessed", false);
            }
        }
        
        
      public static bool ExportToOracle
      {
            get
            {
                return GetBoolSetting("ExportToOracle", true);
            }
      }
        
        public static bool BuildReturnICLFileOnWebsite
        {
            get
            {
                return GetBoolSetting("BuildReturnICLFileOnWebsite", true);
            }
        }
        
        public static bool UseWorkaroundForIsInRole
        {
            get
            {
                return GetBoolSetting("UseWorkaroundForIsInRole", false);
            }
        }
        
        /// <summary>
        /// Returns 1 when the key is missing or its text is not an integer.
        /// </summary>
        public static int WorkaroundPrincipalContextType
        {
            get
            {
                return GetIntSetting("WorkaroundPrincipalContextType", 1);
            }
        }

        public static bool DomainTraceOn
        {
            get
            {
                return GetBoolSetting("DomainTraceOn", false);
            }
        }  
        
            
        public static bool ExportInclearingPostingFile
        {
            get
            {
                return GetBoolSetting("ExportInclearingPostingFile", true);
            }
        }
              
        public static string ArchiveICLImagesText
        {
            get { return "Archive Images";  }
        }


        public static bool ArchiveImagesAfterFileLoad
        {
            get
            {
                return GetBoolSetting("ArchiveImagesAfterFileLoad", true);
            }
        }

        public static bool IncludeReasonCodeInDescription
        {
            get
            {
                return GetBoolSetting("IncludeReasonCodeInDescription", true);
            }
        }
 
        public static string PayorSequenceNumLabel
        {
            get
            {
                // Returns "DIN" when the setting is missing or blank.
                return GetStringSetting("PayorSequenceNumLabel", "DIN");
            }
        }

        /// <summary>
        /// A null or space code returns X9Settings.GetReason(' ', null) directly, skipping the code
        /// prefix. Otherwise an unknown code yields "{code}-{catCode} Not Defined", and a known one
        /// yields its description passed through Left(100). With IncludeReasonCodeInDescription on,
        /// a prefix is added. Example: code 'A', catalyst code "12", description "NSF" gives
        /// "A(12)-NSF". An unknown 'Z' with catCode "9" gives "Z-Z-9 Not Defined".
        /// </summary>
        public static string GetReturnReasonText(char? code, string catCode)
        {
            if (code == null || code.Value == ' ')
                return X9Settings.GetReason(' ', null);

            var returnCode = X9Settings.GetReturnCode(code, catCode);
            string reason = null;

            if (returnCode == null)
                reason = String.Format("{0}-{1} Not Defined", code, catCode);
            else
                reason = returnCode.Description.Left(100);

            if (IncludeReasonCodeInDescription)
            {
                // The bracketed form is used only when the looked-up code has a non-blank
                // CatalystCode. An undefined code, or one without a catalyst code, gets the plain
                // "code-" prefix.
                if (returnCode == null || String.IsNullOrWhiteSpace(returnCode.CatalystCode))
                    reason = code + "-" + reason;
                else
                    reason = String.Format("{0}({1})-", code, returnCode.CatalystCode) + reason;
            }
            return reason;
        }

        /// <summary>
        /// Uses only the first character, so "AB" is looked up as 'A'. A null or empty string
        /// becomes a null char and yields the blank-code reason.
        /// </summary>
        public static string GetReturnReasonText(string code, string catcode)
        {
            char? ch = null;
            if (code != null && code.Length > 0)
                ch = code[0];
            return GetReturnReasonText(ch, catcode);
        }
        
 
        

         /// <summary>
         /// Raw appSettings values, null when absent. GetService uses the default endpoint whenever
         /// this or ServiceServerName is null or empty.
         /// </summary>
         public static string ServicePort 
    {

        get
        {
          return ConfigurationManager.AppSettings["ServicePort"];
        }
    }

    public static string ServiceServerName             
    {

        get
        {
          return ConfigurationManager.AppSettings["ServiceServerName"];
        }
    }

    /// <summary>
    /// These routing numbers come straight from appSettings with no default, so callers receive
    /// null when the key is absent.
    /// </summary>
    public static string EndorsingBankRoutingNum
      {
          get
          {
              return ConfigurationManager.AppSettings["EndorsingBankRoutingNum"];
          }
      }
    public static string DestinationRoutingNum              
      {
          get
          {
              return ConfigurationManager.AppSettings["DestinationRoutingNum"];
          }
      }
      

        public static string DefaultScannerUrl
        {
            get
            {
                // This and the following folder and URL settings return an empty string when the
                // key is missing or blank.
                return GetStringSetting("DefaultScannerUrl", "");
            }
        }

        public static string ScannerUploadFolder
        {
            get
            {
                return GetStringSetting("ScannerUploadFolder", "");
            }
        }
      
        public static string ReportDestinationFolder
        {
          get
          {
                return GetStringSetting("ReportDestinationFolder", "");
          }
        }
        
        
        
        public static string ReturnICLDestinationFolder
        {
            get
            {
                return GetStringSetting("ReturnICLDestinationFolder", "");
            }
        }
        
        public static string InclearingPostingFolder
        {
            get
            {
                return GetStringSetting("InclearingPostingFolder", "");
            }
        }

        public static bool PaperCaptureValidateReason
        {
            get
            {
                return GetBoolSetting("PaperCaptureValidateReason", true);
            }
        }
        

        public static bool BackgroundDelete
        {
            get
            {
                return GetBoolSetting("BackgroundDelete", false);
            }
        }


        public static bool EnableServiceBroker
        {
            get
            {
                return GetBoolSetting("EnableServiceBroker", false);
            }
        }

        public static string DefaultIclFormat
        {
            get
            {
                // Falls back to "Default" when the setting is missing or blank.
                return GetStringSetting("DefaultIclFormat", "Default");
            }

        }

      public static bool AllowAccountEdits
      {
        get { return GetBoolSetting("AllowAccountEdits", false); }
      }

      public static bool AllowCheckNumEdits
      {
        get { return GetBoolSetting("AllowCheckNumEdits", false); }
      }
      

      public static bool ShowPolicy
      {
          get
          {
              return GetBoolSetting("ShowPolicy", false);
          }
      }

      public static string SystemLogoUrl
      {
        get
        {
            return "~/Images/MelsaRia.jpg";
        }
      }

      /// <summary>
      /// user used to gain access to the system
      /// </summary>
      /// <returns></returns>
      public static UserInfo CurrentUser
      {
        // Starts from the process account name and replaces it with the HTTP identity name when a
        // request user exists. Any exception, such as HttpContext.Current being null outside a
        // request, is swallowed, and the account name is used instead. Each access runs a new
        // lookup through X9User.
        get
        {
          string name = Environment.UserName;
          try
          {
            if (HttpContext.Current.User != null)
            {

              name = HttpContext.Current.User.Identity.Name;
            }
            else
            {
              name = Environment.UserName;
            }
          }
          catch
          {
          }
           
          
          
          // GetFileName drops a "DOMAIN\" prefix, since the backslash counts as a path separator,
          // and keeps any dots, so "DOM\j.smith" looks up "j.smith".
          return new X9User(ConnectionString).GetUserByName(Path.GetFileName(name));
        }

      }
      
      /// <summary>
      /// Each access builds a new X9User and passes the current principal with five group names
      /// from appSettings: user, super user, admin, read-only and remove-file. HttpContext.Current
      /// is dereferenced without a guard, so this must run within a request.
      /// </summary>
      public static UserRole CurrentUserRole
        {
          get
          {


              return new X9User(ConnectionString).CurrentUserRole(
                   HttpContext.Current.User
                  , ConfigurationManager.AppSettings["UserGroup"]
                  , ConfigurationManager.AppSettings["SuperUserGroup"]
                  , ConfigurationManager.AppSettings["AdminGroup"]
                  , ConfigurationManager.AppSettings["ReadOnlyUserGroup"]
                  , ConfigurationManager.AppSettings["RemoveFileUserGroup"]);
          }
        }

      /// <summary>
      /// Shorthand for the non-required form, which never throws and returns "" when the key is
      /// missing.
      /// </summary>
      public static string ConfigValue(string Keyword)
      {
          return ConfigValue(Keyword, false);
      }

      /// <summary>
      /// A missing key or a failed read becomes "". Only an empty result with Required set throws,
      /// with a message naming the keyword, for example "[X] is missing". A whitespace-only value
      /// counts as present.
      /// </summary>
      public static string ConfigValue(string Keyword, bool Required )
      {
          string Result = "";
          try
          {
              Result = ConfigurationManager.AppSettings[Keyword];
          }
          catch (Exception)
          {
          }
          Result = Result == null ? "" : Result;
          if (Result.Length == 0)
          {
              if (Required) throw new Exception(String.Format("Configuration value for keyword [{0}] is missing", Keyword));
          }
          return Result;
      }

      /// <summary>
      /// Builds a new list on every access, one item per X9Settings.ReturnCodes entry in that
      /// order. Item text comes from GetReturnReasonText, so the IncludeReasonCodeInDescription
      /// prefix applies, and the item value is the code character as a string.
      /// </summary>
      public static List<ReturnReasonItem> ReturnReasons
      {
          get
          {
              List<ReturnReasonItem> items = new List<ReturnReasonItem>();
              var codes = X9Settings.ReturnCodes;
              foreach (var code in codes)
              {
                  var reason = GetReturnReasonText(code.Code, code.CatalystCode);
                  items.Add(new ReturnReasonItem(reason, code.Code.ToString(), code.CatalystCode));
              }
              return items;
          }
      }


      /// <summary>
      /// A null button is ignored. Otherwise the button's text and CSS class are both derived from
      /// the category number by X9Categories.
      /// </summary>
      public static void PopulateCategoryHtmlBtn(ref HtmlInputButton btn, int curr)
      {
          if (btn == null) return;

          btn.Value = X9Categories.ConvertToButtonText(curr);
          btn.Attributes["class"] = X9Categories.ConvertToButtonClass(curr);
      }


      /// <summary>
      /// Each call returns a new query object bound to the current ConnectionString; NewX9Export
      /// does the same for X9Queue.
      /// </summary>
      public static MelsaRia.X9SQL.Query.X9Query NewX9Query()
      {
          return new MelsaRia.X9SQL.Query.X9Query(ConnectionString);
      }


      public static X9Queue NewX9Export()
      {
          return new X9Queue(ConnectionString);
      }
      
      /// <summary>
      /// Fetches CurrentUserRole on every call, so the combined helpers below query the role source
      /// once per role they test. Any RoleSetting value outside the five listed returns false.
      /// </summary>
      public static bool IsUserInRole(RoleSetting Role)
      {

          UserRole userRole = CurrentUserRole;

          switch (Role)
          {
            case RoleSetting.User:
              return userRole.IsUser;
              
            case RoleSetting.SuperUser:
              return userRole.IsSuperUser;

            case RoleSetting.Admin:
              return userRole.IsAdminUser;

            case RoleSetting.ReadOnlyUser:
              return userRole.IsReadOnlyUser;

            case RoleSetting.RemoveFileUser:
              return userRole.IsRemoveFileUser;

            default:
                  return false;
          }
      }

      public static bool IsSuperUser()
      {
          return IsUserInRole(RoleSetting.SuperUser);
      }

      public static bool IsUser()
      {
          return IsUserInRole(RoleSetting.User);
      }
      public static bool IsAdmin()
      {
          return IsUserInRole(RoleSetting.Admin);
      }
      
      public static bool IsReadOnlyUser()
      {
          return IsUserInRole(RoleSetting.ReadOnlyUser);
      }

     
      /// <summary>
      /// Read-only membership wins. A user in both the read-only and super user groups gets false,
      /// and in that case the other two checks are short-circuited.
      /// </summary>
      public static bool IsEditUser()
      {
          return ( (!IsReadOnlyUser()) && (IsSuperUser() || IsUser()) );
      }

      public static bool IsLoginUser()
      {
          // True for any of four roles. Membership in only the remove-file group does not count as
          // a login user.
          return (IsUser() || IsAdmin() || IsSuperUser() || IsReadOnlyUser());
      }

      public static bool IsRemoveFileUser()
      {
          return IsUserInRole(RoleSetting.RemoveFileUser);
      }

      /// <summary>
      /// Any status not listed here, for example EItemStatus.All, maps to "Unknown".
      /// </summary>
      public static string ItemStatusText(EItemStatus eis)
      {
          switch (eis)
          {
              case EItemStatus.Presented:
                return "Presented";

              case EItemStatus.MarkedForReturn:
                return "Marked For Return";

              case EItemStatus.InvalidForReturn:
                return "Invalid For Return";

              case EItemStatus.Returned:
                return "Returned";

              case EItemStatus.WaitingReview:
                return "Waiting Review";

#region ROUTING ONLY
              case EItemStatus.Deposited:
                return "Deposited";  

              case EItemStatus.InvalidForDeposit:
                return "Invalid";

              case EItemStatus.MarkedForDeposit:
                return "Marked For Deposit";

#endregion
              default:
                  return "Unknown";
          }

      }

        
        /// <summary>
        /// The first access creates C:\Temp if needed and fixes the path. Later accesses return the
        /// cached path without checking that the folder still exists.
        /// </summary>
        public static string LogFileName
        {
            get{

                if (string.IsNullOrEmpty(_LogFileName))
                {
                    if (!Directory.Exists("C:\\Temp"))
                    {
                        Directory.CreateDirectory("C:\\Temp");

                    }
                    _LogFileName = "C:\\Temp\\X9Trace.log";
                }

                return _LogFileName;
          }
        }


      
      public static void LogClear()
      {
          // Removes the whole trace file; LogMessage recreates it on its next write.
          if (File.Exists(LogFileName))
          {
              File.Delete(LogFileName);
          }
      }

      /// <summary>
      /// Write a message to a trace file on the C: drive  C:\temp\X9Trace.log
        /// Used to debug remotely.
      /// </summary>
      /// <param name="msg"></param>
      public static void LogMessage(string msg)
      {
          // Opens the file in append mode, writes one line and closes it on each call. The
          // timestamp uses hh, the 12-hour clock with no AM/PM marker.
          StreamWriter sw = new StreamWriter(LogFileName, true);
          sw.WriteLine(string.Format("{0:hh:mm:ss}: {1}", DateTime.Now, msg));
          sw.Close();
      }



      
      #region service related

     public static void HideControl(Panel ctrl, string id)
      {
          for (int i = 0; i < ctrl.Controls.Count; i++)
          {
              var x = ctrl.Controls[0].FindControl(id);
              if (x != null) x.Visible = false;
          }
      }

      
      
      /// <summary>
      /// Hides only the first column whose HeaderText matches exactly, case included. No match
      /// leaves the grid unchanged. The GridView overload below behaves the same.
      /// </summary>
      public static void HideColumn(PagingGridView table, string headertext)
      {
          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              if (table.Columns[ind].HeaderText == headertext)
              {
                  table.Columns[ind].Visible = false;
                  return;
              }
          }
      }

      public static void HideColumn(GridView table, string headertext)
      {
          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              if (table.Columns[ind].HeaderText == headertext)
              {
                  table.Columns[ind].Visible = false;
                  return;
              }
          }
      }
      

      /// <summary>
      /// For every column index, clears the border of that cell in each data row, leaving header
      /// and footer rows untouched. Each data row must have at least Columns.Count cells.
      /// </summary>
      public static void HideGridLine(PagingGridView table)
      {
          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              foreach (GridViewRow row in table.Rows)
              {
                  if (row.RowType == DataControlRowType.DataRow)
                  {
                      row.Cells[ind].BorderWidth = 0;
                      row.Cells[ind].BorderColor = Color.White;
                  }
              }
          }
      }

      /// <summary>
      /// Returns early when there is no rendered header row. Otherwise it makes two passes: the
      /// first renames the first matching cell in the current header row, and the second renames
      /// the first column whose HeaderText matches. The change shows in this render and also when
      /// the header is rebuilt from the column definitions.
      /// </summary>
      public static void ReLabelColumn(GridView table, string fromText, string toText)
      {
          if (table == null || table.HeaderRow == null || table.HeaderRow.Cells == null)
          {
              return;
          }
          
          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              if (table.HeaderRow.Cells[ind].Text == fromText)
              {
                  table.HeaderRow.Cells[ind].Text = toText;
                  break;
              }
          }

          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              if (table.Columns[ind].HeaderText == fromText)
              {
                  table.Columns[ind].HeaderText = toText;
                  return;
              }
          }
      }

      /// <summary>
      /// Changes only the column definition's HeaderText, with no null checks and no update to an
      /// already rendered header row.
      /// </summary>
      public static void ReLabelColumn(PagingGridView table, string fromText, string toText)
      {
          for (int ind = 0; ind < table.Columns.Count; ind++)
          {
              if (table.Columns[ind].HeaderText == fromText)
              {
                  table.Columns[ind].HeaderText = toText;
                  return;
              }
          }
      }

      /// <summary>
      /// For each repeater child, searches under its first child control for the id and hides it.
      /// Each child needs at least one control, and a found control must be an HtmlTableCell or the
      /// cast throws. LabelColumn below follows the same rules but sets the cell text.
      /// </summary>
      public static void HideColumn(ref Repeater table, string id)
      {
          foreach (var x in table.Controls)
          {
              HtmlTableCell cell = (HtmlTableCell)((System.Web.UI.Control)(x)).Controls[0].FindControl(id);
              if (cell != null) cell.Visible = false;
          }
      }
      public static void LabelColumn(ref Repeater table, string id, string text)
      {
          foreach (var x in table.Controls)
          {
              HtmlTableCell cell = (HtmlTableCell)((System.Web.UI.Control)(x)).Controls[0].FindControl(id);
              if (cell != null) cell.InnerText = text;
          }
      }
          

      /// <summary>
        /// Delete a column by column number ( 0 based )
        /// </summary>
        /// <param name="table"></param>
        /// <param name="index"></param>
        public static void HideColumn(ref Table table, int index)
      {
          // Rows shorter than the index are skipped. For example, index 3 hides nothing in a row
          // of three cells.
          foreach (TableRow row in table.Rows)
          {
              if (row.Cells.Count - 1 >= index)
                  row.Cells[index].Visible = false;
          }
      }

        /// <summary>
        /// Delete a column by Id text). Column header rows are searchad for first ( top row ) for a cell with the 
        /// header text, and then that column is removed for all rows.
        /// </summary>
        /// <param name="table"></param>
        /// <param name="id"></param>
      public static void HideColumn(ref Table table, string id)
      {
          // colnum counts the header cells before the match. The search runs only when the table
          // has more than one row and the first row is a TableHeaderRow. IDs are compared
          // case-insensitively, so with header IDs "a", "b", "c", the id "B" hides column 1. Each
          // header cell before the match needs a non-null ID.
          int colnum = 0;
          bool found = false;
          if (table.Rows.Count > 1)
          {
              TableHeaderRow hrow = table.Rows[0] as TableHeaderRow;
              if (hrow != null)
              {
                  foreach (TableHeaderCell cells in hrow.Cells)
                  {
                      if (cells.ID.ToLower() == id.ToLower())
                      {
                          found = true;
                          break;
                      }
                      colnum++;

                  }
              }

          }
          if (found) HideColumn(ref table, colnum);
      }
              
      #endregion


      #region sizes and image stuff
      public static int DefaultCheckImageWidth
      {
          get
          {
              // Re-read on every access. It falls back to 1000 only when the key is missing; text
              // Convert.ToInt32 rejects throws, since there is no catch here. Height below follows
              // the same rule with 375.
              string size = ConfigurationManager.AppSettings["DefaultCheckImageWidth"];
              if (size == null) return 1000;
              return Convert.ToInt32(size);
          }
      }

      public static int DefaultCheckImageHeight
      {
          get
          {
              string size = ConfigurationManager.AppSettings["DefaultCheckImageHeight"];
              if (size == null) return 375;
              return Convert.ToInt32(size);
          }
      }
      #endregion

      #region Applying to all buttons on pages
      /// <summary>
      /// Walks the whole control tree, so buttons inside panels and templates are included. Buttons
      /// are handled first, then link buttons.
      /// </summary>
      public static void SubmitOnlyOnce(Page page)
        {
            var buttons = FindControls<Button>(page.Controls).ToList();
            foreach (var button in buttons)
            {
                SubmitOnlyOnce(button, page);
            }

            var linkButtons = FindControls<LinkButton>(page.Controls);
            foreach (var button in linkButtons)
                SubmitOnlyOnce(button, page);
        }
      public static void SubmitOnlyOnce(WebControl button,Page page)
        {
           

            // A control that already has an onclick attribute is left alone, so existing client
            // handlers are never replaced.
            if (!String.IsNullOrWhiteSpace(button.Attributes["onclick"]))
            {
                return;
            }

            // The click proceeds or is cancelled according to the value that showWait(this)
            // returns.
            button.Attributes.Add("onclick", "return showWait(this);");

        }
      /// <summary>
      /// Depth-first search in which each parent is added before its descendants. The same results
      /// list is passed down the recursion, and a caller may pass its own list to append to.
      /// </summary>
      public static List<T> FindControls<T>(ControlCollection controls, List<T> results = null)
                   where T : System.Web.UI.Control
      {
          if (results == null)
              results = new List<T>();

          // if not first run, look here also
          foreach (Control c in controls)
          {
              if (c is T)
                  results.Add((T)c);
              if (c.HasControls())
                  FindControls(c.Controls, results);
          }

          return results;
      }
      #endregion
  

      
      #region service related
      /// <summary>
      /// A blank server name or port uses the client's default configured endpoint. Otherwise the
      /// host is resolved through DNS and a net.tcp client is built for its last address. Any
      /// exception falls back to a default-endpoint client. If DNS returns no addresses, or the
      /// fallback constructor also fails, the result is null, so callers must handle null.
      /// </summary>
      public static X9ImageClearingRef.IX9ImageClearing GetService()
      {
          DBLogger dbl = new DBLogger();
          X9ImageClearingRef.IX9ImageClearing client = null;
          try
          {
              if (String.IsNullOrEmpty(Globals.ServiceServerName) || String.IsNullOrEmpty(Globals.ServicePort))
              {
                  // The Benchmark timings here are logged only when X9Settings.TraceSQL is on.
                  Benchmark defaultEndpointBenchmark = new Benchmark();
                  client = new X9ImageClearingRef.X9ImageClearingClient();
                  // Mono's net.tcp channel factory leaves a TransactionScope of its own as the thread's ambient
                  // transaction when it opens; the page's database connections after a call must not enlist in it.
                  ((X9ImageClearingRef.X9ImageClearingClient)client).ChannelFactory.Open();
                  System.Transactions.Transaction.Current = null;
                  if (X9Settings.TraceSQL)
                  {
                      dbl.Benchmark = defaultEndpointBenchmark.Duration;
                      dbl.LogTechyMessage("Connected to server with default endpoint");
                  }
                  return client;
              }
              Benchmark benchmark = new Benchmark();
              Benchmark lookupBenchmark = new Benchmark();
              IPHostEntry hostEntry = Dns.GetHostEntry(Globals.ServiceServerName);
              if (X9Settings.TraceSQL)
              {
                  StringBuilder builder = new StringBuilder();
                  builder.AppendFormat("{0} IP addresses for {1}: ", hostEntry.AddressList.Length, Globals.ServiceServerName);
                  foreach (IPAddress iPAddress in hostEntry.AddressList)
                  {
                      builder.AppendFormat("{0} ", iPAddress);
                  }
                  dbl.Benchmark = lookupBenchmark.Duration;
              }
                
                if (hostEntry.AddressList.Length >  0)
                {
                    string endpoint_str = String.Format("net.tcp://{0}:{1}/X9ImageClearing/tcp", hostEntry.AddressList[hostEntry.AddressList.Length-1], Globals.ServicePort);
                    EndpointAddress address = new EndpointAddress(endpoint_str);
                    var tcpBinding = new NetTcpBinding("NetTcpBinding_IX9ImageClearing");
                    client = new X9ImageClearingRef.X9ImageClearingClient(tcpBinding, address);
                    if (X9Settings.TraceSQL)
                    {
                        dbl.Benchmark = benchmark.Duration;
                        dbl.LogTechyMessage("Connected to server at " + endpoint_str);
                    }
                }
          }
          catch (Exception ex)
          {
              // In this fallback the channel factory is not opened here and the ambient
              // transaction is not cleared, unlike the default-endpoint branch above.
              dbl.LogTechyMessage("Error getting server address. Using default. " + DBLogger.ExceptionMsg(ex));

              try
              {
                  client = new X9ImageClearingRef.X9ImageClearingClient();
              }
              catch (Exception ex2)
              {
                  dbl.LogTechyMessage("Unable to use default server address. " + DBLogger.ExceptionMsg(ex2));  
              }

          }

          return client;
      }


      /// <summary>
      /// Releases the items reserved by the current user. Only X9Exception is caught and logged;
      /// other exceptions reach the caller.
      /// </summary>
      public static void ReleaseItemsByCurrentUser()
      {
          DBLogger dbl = new DBLogger();
          try
          {
            ConnectionInfo ci = new ConnectionInfo(ConnectionString);
            X9Reserve.ReleaseItemsForCurrentUser(ci);
          }
          catch (X9Exception ex)
          {
              dbl.LogErrorMessage(ex);
          }
      }
      #endregion

      /// <summary>
      /// Counts cells up to the first one whose field is a BoundField with an exactly matching
      /// DataField; other field types just advance the count. Example: a TemplateField cell then a
      /// BoundField "Amount", searched for "Amount", gives 1. With no match the result equals the
      /// number of cells.
      /// </summary>
      public static int GetColumnIndexByName(GridViewRow row, string SearchColumnName)
      {
          int columnIndex = 0;
          foreach (DataControlFieldCell cell in row.Cells)
          {
              if (cell.ContainingField is BoundField)
                  if (((BoundField)cell.ContainingField).DataField.Equals(SearchColumnName))
                      break;
              columnIndex++; // keep adding 1 while we don't have the correct name
          }
          return columnIndex;
      }

        /// <summary>
        /// Rebuilds the list in BrowseStatus enum order. WaitingReview and InvalidForReturn are
        /// skipped when their X9Settings switches are off, and All is held back so it can be
        /// appended last. Each switch adds the item when its own mode flag is set. If selecting All
        /// fails, for instance because no item has that value, the exception is logged and the list
        /// keeps whatever was added.
        /// </summary>
        public static void LoadDDLStatus(RadioButtonList rblStatus)
        {
            try
            {
                rblStatus.Items.Clear();
                ListItem allCaseItem = null;

                foreach (BrowseEventArgs.BrowseStatus status in Enum.GetValues(typeof(BrowseEventArgs.BrowseStatus)))
                {
                    if (!X9Settings.UseWaitingForReview && status == BrowseEventArgs.BrowseStatus.WaitingReview)
                        continue;

                    if (!X9Settings.UseInvalidForReturn && status == BrowseEventArgs.BrowseStatus.InvalidForReturn)
                        continue;

                    ListItem item = new ListItem(BrowseEventArgs.StatusFilterText(status), status.ToString());
                    // Replaces the enum name given to the constructor with the status's integer
                    // value. Selection and postback values are therefore numbers.
                    item.Value = ((int)status).ToString();
                    if (status == BrowseEventArgs.BrowseStatus.All)
                    {
                        allCaseItem = item;
                        continue;
                    }
                    
                    switch (status)
                    {
                        case BrowseEventArgs.BrowseStatus.Presented:
                        case BrowseEventArgs.BrowseStatus.MarkedForReturn:
                        case BrowseEventArgs.BrowseStatus.Returned:
                        case BrowseEventArgs.BrowseStatus.WaitingReview:
                        case BrowseEventArgs.BrowseStatus.InvalidForReturn:
                            
                            // Return-mode statuses appear only when X9 returns mode is on.
                            if (X9Settings.X9Returns_InForwards_OutReturns)
                                rblStatus.Items.Add(item);
                            break;

                    }

                    switch (status)
                    {
                        //forward mode
                        case BrowseEventArgs.BrowseStatus.Presented:
                        case BrowseEventArgs.BrowseStatus.WaitingReview:
                        case BrowseEventArgs.BrowseStatus.MarkedForDeposit:
                        case BrowseEventArgs.BrowseStatus.Deposited:
                        case BrowseEventArgs.BrowseStatus.InvalidForDeposit:
                            // Deposit statuses depend on the non-routing deposit flag, not on the
                            // routing one used elsewhere in this class.
                            if (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards)
                                rblStatus.Items.Add(item);
                            break;

                    }
                }

                if (allCaseItem != null)
                    rblStatus.Items.Add(allCaseItem);  // add 'All' at end

                rblStatus.SelectedValue = ((int)EItemStatus.All).ToString();


            }
            catch (Exception ex)
            {
                DBLogger dbl = new DBLogger();
                dbl.LogErrorMessage(ex, "Error loading item statuses into radio button list");
            }
        }

      /// <summary>
      /// Only five statuses have their own icon. All others, including Returned and
      /// MarkedForDeposit, get the Unknown image.
      /// </summary>
      public static string GetItemStatusUrl(EItemStatus status)
        {
            switch (status)
            {
                case EItemStatus.Presented:
                    return "~/Images/ItemStatus/Presented.png";

                case EItemStatus.WaitingReview:
                    return "~/Images/ItemStatus/Waiting.png";

                case EItemStatus.MarkedForReturn:
                    return "~/Images/ItemStatus/Accepted.png";

                case EItemStatus.InvalidForReturn:
                    return "~/Images/ItemStatus/Rejected.png";

                case EItemStatus.Deposited:
                    return "~/Images/ItemStatus/Completed.png";

            }
            return "~/Images/ItemStatus/Unknown.png";
      }

      public static string GetClearingUrl(bool? isIncoming)
      {
          // Null counts as incoming, so only an explicit false selects outclearing.
          // GetClearingText below follows the same rule.
          if (isIncoming != false) return "~\\images\\Inclearing.png";
          return "~\\images\\outclearing.png"; 
      }

      public static string GetClearingText(bool? isIncoming)
      {
          if (isIncoming != false) return "Inclearing";
          return "Outclearing";
      }
      
      /// <summary>
      /// Starts at 5, adds 1 in inclearing return file mode and subtracts 1 in routing deposit
      /// mode. Example: both apply, which gives 5.
      /// </summary>
      public static int GetTopFilesColSpan(bool isInclearingReturnFileMode)
      {
          int cols = 5;
          if (isInclearingReturnFileMode) cols++;
          if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards) cols--;
          return cols; 
      }

      /// <summary>
      /// Starts at 4 and adds 1 in inclearing return file mode. Bundle headers reuse this value.
      /// </summary>
      public static int GetTopCashLetterColSpan(bool isInclearingReturnFileMode)
      {
          int cols = 4;
          if (isInclearingReturnFileMode) cols++;
          return cols;
      }

      public static int GetTopBundleColSpan(bool isInclearingReturnFileMode)
      {
          return GetTopCashLetterColSpan(isInclearingReturnFileMode);
      }

      public static bool ShowInBothMarkingSystems(bool isInclearingReturnFileMode)
      {
          // Always true in non-routing deposit mode. In X9 returns mode it is true only outside
          // inclearing return file mode.
          return (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards || (X9Settings.X9Returns_InForwards_OutReturns && isInclearingReturnFileMode == false));
      }
      public static bool ShowInX9Returns(bool isInclearingReturnFileMode)
      {
          return (X9Settings.X9Returns_InForwards_OutReturns && isInclearingReturnFileMode == false);
      }


      /// <summary>
      /// Reads X9Settings.ArchiveImagesAfterFileLoad, not the appSettings property of the same name
      /// in this class. A null isReturnFile returns false. In non-routing deposit mode only return
      /// files qualify; otherwise only forward files do.
      /// </summary>
      public static bool ShowArchiveImagesMenu(bool? isReturnFile)
      {
          if (!X9Settings.ArchiveImagesAfterFileLoad) return false;

          if (X9Settings.ReturnDeposits_NonRouting_InReturns_OutForwards)
          {
              return (isReturnFile == true && isReturnFile != null);
          }
          else
          {
              return (isReturnFile == false && isReturnFile != null);
          }
      }

      public static string ExportForwardICLText(bool? isReturnFile, bool? isIncoming)
      {
          // Holds only for a forward incoming file with the posting-file setting on. A null in
          // either argument counts as no match, which leaves "Export ICL".
          bool exportInclearing = (isReturnFile == false && isIncoming == true)
              && ExportInclearingPostingFile == true;

          if (exportInclearing == false) return "Export ICL";
          return "Generate Inclearing Posting File";            
      }

      public static bool ShowExportForwardICLMenu(bool? isReturnFile, bool? isIncoming)
      {
          // The menu shows for forward outgoing files, and also for forward incoming files when
          // posting-file export is on. Example: forward, incoming, setting off gives false.
          bool exportInclearing = (isReturnFile == false && isIncoming == true)
              && ExportInclearingPostingFile == true;

          bool showForwardICL = (isReturnFile == false && isIncoming == false);

          if (exportInclearing == false) return showForwardICL;
          return true;
      }

      public static bool ShowExportReturnICLMenu(bool? isReturnFile, bool IsInclearingReturnFileMode, bool? isIncoming)
      {

          // True only for a return file marked as outgoing. Null in either nullable argument gives
          // false.
          if (isReturnFile == true && isIncoming == false)
          {
              return true;
          }
          return false;
      }


      /// <summary>
      /// Meant for data-binding expressions. In X9 returns mode an item with a positive
      /// ReturnItemID is labelled by direction, and a null isIncoming falls to "Outclr Rtn". Any
      /// failed cast, such as a non-string status or an iid that is not an ItemIdentifier, returns
      /// "n/a".
      /// </summary>
      public static string ItemStatusText(object standardStatusText, object iid, object isIncoming)
      {
          try
          {
              if (X9Settings.X9Returns_InForwards_OutReturns)
              {
                  if (iid != null && ((ItemIdentifier)iid).ReturnItemID > 0)
                    return ((bool?)isIncoming == true) ? "Inclr Rtn" : "Outclr Rtn";
              }
              return (string)standardStatusText;
          }
          catch
          {
              return "n/a";
          }
      }

      public static string ForwardOrReturnText(object iid, object isIncoming)
      {
          try
          {
              // iid and isIncoming are cast directly, so a null iid, or a null isIncoming on a
              // return item, throws and is caught, giving "". Non-return items and other modes
              // also give "".
              if (X9Settings.X9Returns_InForwards_OutReturns)
              {
                  if (((ItemIdentifier)iid).ReturnItemID > 0 && (bool)isIncoming == true)
                      return "Inclearing Return";
                  if (((ItemIdentifier)iid).ReturnItemID > 0 && (bool)isIncoming == false)
                      return "Outclearing Return";
              }
              return "";
          }
          catch
          {
              return "";
          }

      }

      public static Color InclearingTextColor(object isIncoming)
      {
          try
          {
              // Green only when isIncoming is true. False or null gives blue, and an object that
              // is not a bool makes the cast throw, which returns black.
              if ((bool?)isIncoming == true)
                  return Color.FromArgb(0, 100, 0);

              return Color.FromArgb(31, 78, 121);
          }
          catch
          {
              return Color.Black;
          }
      }

      static TimeZoneInfo _displayTimeZone;
      public static TimeZoneInfo DisplayTimeZone
      {
        get 
        { 
          // Resolved once. A blank setting uses the server's local zone; otherwise the configured
          // ID goes to FindSystemTimeZoneById, which throws for an unknown ID. Nothing is cached
          // in that case, so the lookup is retried on the next access.
          if (_displayTimeZone == null)
          {
            string displayTimeZoneDescription = GetStringSetting("DisplayTimeZone", null);
            if (String.IsNullOrWhiteSpace(displayTimeZoneDescription))
            {
              _displayTimeZone = TimeZoneInfo.Local;
            }
            else
            { 
              _displayTimeZone = TimeZoneInfo.FindSystemTimeZoneById(displayTimeZoneDescription);
            }
          }
          return _displayTimeZone;
        }
      }

    }

}
