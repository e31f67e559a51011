/*
 * Holds process-wide configuration as static state. Plain properties get defaults in the static
 * constructor and are assigned by hosting code, while mode, trace, fee and identity values come
 * from a cached VersionAndSettings record that LoadSettingsFromDb reads from the database.
 * LoadSettingsFromDb needs ConnectionString to be set first, and it seeds the item statuses that
 * IsLoaded checks. SaveSettingsToDb writes settings back and stamps LastSettingsUpdateToDB, which
 * ReloadSettings compares with the business unit file's date to decide whether to save and reload.
 * Most lookup methods forward to caches that this load fills.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Internal;
using MelsaRia.Internal.Licensing;
using static MelsaRia.Internal.Hash;

namespace MelsaRia.X9SQL
{
	using System.Threading;

	public static class X9Settings
	{
		/// <summary>
		/// Empty until LoadSettingsFromDb adds status codes 0 to 4; its count drives IsLoaded.
		/// </summary>
		public static DynItemStatuses AllItemStatuses;
		public static DynCloseStatuses AllCloseStatuses;
		public static DynOverdrawnStatuses AllOverdrawnStatuses;
		public static DynReviewActions AllReviewActions;
		public static bool EnableServiceBroker;

		/// <summary>
		/// Runs once, before any member is first used. Members not assigned here or by an
		/// initializer start at null, zero or false until hosting code sets them;
		/// LoadSettingsFromDb does not assign these plain properties.
		/// </summary>
		static X9Settings()
		{
			EnableServiceBroker = true;

			// Empty until the host assigns it; SaveSettingsToDb and LoadSettingsFromDb throw while
			// it is null or empty.
			ConnectionString = "";

			AllItemStatuses = new DynItemStatuses();
			AllCloseStatuses = new DynCloseStatuses();
			AllOverdrawnStatuses = new DynOverdrawnStatuses();
			AllReviewActions = new DynReviewActions();

			AutoLoad = true;
			StaleMinutes = 1;
			Stopping = false;
			NumberOfSOARetries = 10;
			WaitBetweenSOARetriesMs = 300;
			BackgroundDelete = false;
			BackgroundDeleteBlockSize = 1000;
			BackgroundDeleteIdleSeconds = 60;
			WorkFolder = "";
			CalendarMarginDays = 10;
			AllowReverseMember = false;
			NotifyIfPostingNoteFails = true;

			UseWorkaroundForIsInRole = false;
			WorkaroundPrincipalContextType = 1;
			DomainTraceOn = false;

			EnableSOA = false;
			CleanupIncomingFiles = false;
			QualifierEXE = "C:\\Program Files\\MelsaRia\\X9Qualifier\\Bin\\X9Qualifier.exe";
			MinutesToHoldItemReservation = 90;
			HashType = HashType.FIPS_SHA256;
			EnableIncomingICLUpdater = false;
			EnableOutgoingICLUpdater = false;
			ICLUpdaterEXE = "ICLUpdater.exe";
			ICLUpdaterDisplayName = "ICL Updater";
			AccountTranslationFile = "AccountXREFTable.csv";
			UseLINQForBusinessDay = false;
			MaxHashLength = 1000;

			InclearingPostingFolder = "";
			InclearingPostingDestinationName = "";
			ExportInclearingPostingFile = false;
			AutoExportInclearingPostingFile = true;
			DepositFileFormat = EFileFormatType.Wells;
			SeqNumFormatAddLeading0or1 = true;
			InclearingPostingFileType = PostingFileType.Catalyst;
			IRDPrintToFile = false;
			IRDPrintToFileName = "";
			ScheduleReturnICL = false;
			ScheduleArchiveImagesForPayed = false;
			ScheduleArchiveImagesForReturns = false;
			ScheduleReports = false;
			ScheduleUsageReport = false;
			ArchiveImagesAfterFileLoad = false;
			ReturnICLRequireValidItems = true;
			ICLExtension = ".937";
			SNMP_Enable = false;
			SNMP_OID = "1.3.6.1.4.1.50758"; //Private Enterprise extension block
			SNMP_Community = "Private";
			SNMP_AtStartup = false;
			AutoDeposit = false;
		}

		public static bool EnableIclFormatFiles { get; set; } = false;
		public static string DefaultIclFormat { get; set; } = "Default";

		public static HashType HashType { get; set; }
		/// <summary>
		/// Throws unless the licence check returns exactly 1; every other value counts as not
		/// licensed.
		/// </summary>
		public static void CheckAuthorization()
		{
			if (AmpLM.AMPSQL_IsEnabled() != 1)
				throw new Exception("The current MelsaRia license does not include AMPSQL.");
		}
		/// <summary>
		/// Starts at -1. Writes go through Interlocked.Exchange, so the 64-bit store is atomic;
		/// reads are plain field reads.
		/// </summary>
		public static long FileIDtoMoveRoutingItemsToException {
			get { return m_FileIDforMoveRoutingItemsToException; }
			set { Interlocked.Exchange(ref m_FileIDforMoveRoutingItemsToException, value); }
		}
		private static long m_FileIDforMoveRoutingItemsToException = -1;
		/// <summary>
		/// Cached settings record. The properties below fall back to defaults when one of its
		/// fields is null, and each successful LoadSettingsFromDb replaces the whole record.
		/// </summary>
		private static VersionAndSettings m_versionParams = new VersionAndSettings();
		public static string ConnectionString { get; set; }
		public static bool Stopping { get; set; }
		/// <summary>
		/// Becomes true once LoadSettingsFromDb has added its item statuses; the static constructor
		/// leaves the collection empty.
		/// </summary>
		public static bool IsLoaded {
			get { return (AllItemStatuses.Count() > 0); }
		}
		// Default to RT and LVTR only when there is a bad AUX.
		public static bool IfAuxIsNullUseRTandOnUsOnly {
			get {
				if (m_versionParams.IfAuxIsNullUseRTandOnUsOnly != null)
					return (bool)m_versionParams.IfAuxIsNullUseRTandOnUsOnly;
				return false;
			}
			set { m_versionParams.IfAuxIsNullUseRTandOnUsOnly = value; }
		}

		public static bool TraceSQL {
			get {
				if (m_versionParams.TraceSQL != null)
					return (bool)m_versionParams.TraceSQL;
				return false;
			}
			// Pushes the flag to the database through DbVersion before it updates the cache, so
			// each assignment makes a database call that needs ConnectionString. If that call
			// throws, the cached value stays as it was.
			set {
				var opt = new SqlOptions(ConnectionString, new DBLogger());
				DbVersion.EnableTraceSQL(opt, value);
				m_versionParams.TraceSQL = value;
			}
		}
		/// <summary>
		/// Reads as 50 when the record has no value. Like TraceSQL, assigning writes to the
		/// database first and only then to the cache.
		/// </summary>
		public static int SQLMonitorPercentOfTimeout {
			get {
				if (m_versionParams.SQLMonitorPercentOfTimeout != null)
					return (int)m_versionParams.SQLMonitorPercentOfTimeout;
				return 50;
			}
			set {
				var opt = new SqlOptions(ConnectionString, new DBLogger());
				DbVersion.UpdateSQLMonitorPercentOfTimeout(opt, value);
				m_versionParams.SQLMonitorPercentOfTimeout = value;
			}
		}

		public static List<ReturnCode> ReturnCodes {
			get { return XmlReturnCodes.ReturnCodes; }
		}

		public static bool AutoLoad { get; set; }

		public static string MatchRoutingNum { get; set; }

		public static bool AutoGenerateSeqNums { get; set; }

		public static int StaleMinutes { get; set; }

		public static bool X9Returns_InForwards_OutReturns {
			get { return m_versionParams.SystemMode == ESystemMode.X9Returns_InForwards_OutReturns; }
		}

		public static bool VendorMode {
			get { return m_versionParams.SystemMode == ESystemMode.Vendor; }
		}

		public static bool MultiSuspectMode {
			get { return m_versionParams.SystemMode == ESystemMode.MultiSuspect; }
		}

		public static bool ReturnDeposits_Routing_InReturns_OutForwards {
			get { return m_versionParams.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards; }
		}

		public static bool ReturnDeposits_NonRouting_InReturns_OutForwards {
			get { return m_versionParams.SystemMode == ESystemMode.ReturnDeposits_NonRouting_InReturns_OutForwards; }
		}

		/// <summary>
		/// An unset mode reads as X9Returns_InForwards_OutReturns here, whereas the mode flags
		/// above compare the raw nullable value and are all false while it is null.
		/// </summary>
		public static ESystemMode SystemMode {
			get { return m_versionParams.SystemMode ?? ESystemMode.X9Returns_InForwards_OutReturns; }
		}

		/// <summary>
		/// Fee amount added to an item
		/// </summary>
		public static decimal FeeAmount {
			get { return m_versionParams.FeeAmount != null ? (decimal)m_versionParams.FeeAmount : decimal.Zero; }
		}

		/// <summary>
		/// LoadSettingsFromDb uses this to decide whether business unit configuration is required.
		/// </summary>
		public static bool BusinessQueuesAndRouting {
			get { return ReturnDeposits_Routing_InReturns_OutForwards; }
		}

		public static string FeeGeneralLedger { get; set; }
		public static string FeeCostCenter { get; set; }

		public static string FedGeneralLedger { get; set; }
		public static string FedCostCenter { get; set; }

		/// <summary>
		/// Resolves the unit through GetBusinessUnit on every read, so the value follows whatever
		/// business unit configuration is currently loaded.
		/// </summary>
		public static string RedepositGeneralLedger {
			get { return GetBusinessUnit(RoutingRules.RedepositOrReturnItemCategoryID).GeneralLedgerAccount; }
		}
		public static string LoanCollectionGeneralLedger {
			get { return GetBusinessUnit(RoutingRules.LoanCollectionItemCategoryID).GeneralLedgerAccount; }
		}

		public static Dictionary<string, Vendor>.ValueCollection Vendors {
			get { return XmlVendors.Vendors; }
		}

		public static Dictionary<int, BusinessUnit>.ValueCollection BusinessUnits {
			get { return XmlBusinessUnits.BusinessUnits; }
		}

		public static string Version {
			get { return m_versionParams.Version; }
		}

		public static EItemStatus?[] SubCategoryItemStatus {
			get { return m_versionParams.SubCategoryItemStatus; }
		}

		public static int? WebsiteUserID {
			get { return m_versionParams.WebsiteUserID; }
		}

		public static int? ServiceUserID {
			get { return m_versionParams.ServiceUserID; }
		}

		public static int? DatabaseUserID {
			get { return m_versionParams.DatabaseUserID; }
		}

		/// <summary>
		/// Falls back to a fixed short name when the record has none.
		/// </summary>
		public static string SystemShortName {
			get { return m_versionParams.SystemShortName != null ? m_versionParams.SystemShortName : "DALSANO"; }
		}

		public static string OutboundBOFDFolder { get; set; }

		public static string OutboundArchiveFolder { get; set; }

		public static string AccountingServiceConfig { get; set; }

		public static string ReturnLetterDestinationFolder { get; set; }
		public static string ReturnLetterPrepFolder { get; set; }
		public static string RedepositLetterDestinationFolder { get; set; }
		public static string PrinterIRD { get; set; }
		public static string PrinterOverdrawn { get; set; }
		public static string PrinterNonOverdrawn { get; set; }
		public static string ReturnsCSVFolder { get; set; }
		public static int CalendarMarginDays { get; set; }
		public static string PrinterRedeposit { get; set; }

		public static bool UseWorkaroundForIsInRole { get; set; }

		public static int WorkaroundPrincipalContextType { get; set; }

		public static bool DomainTraceOn { get; set; }

		public static int CompleteFileTries { get; set; }
		public static int CompleteFileSleepMs { get; set; }

		public static int CompleteFileConfirmTries { get; set; }
		public static int CompleteFileConfirmSleepMs { get; set; }

		public static int CompleteFileRecord99Tries { get; set; }
		public static int CompleteFileRecord99SleepMs { get; set; }

		public static int X9LibTries { get; set; }
		public static int X9LibSleepMs { get; set; }

		public static string PrefixReturnICL { get; set; }
		public static string PrefixForwardICL { get; set; }

		public static bool PrintRedepositLetters { get; set; }

		public static string LetterFederallyInsuredText { get; set; }

		public static string ConfigDir { get; set; }
		public static string XsdDir { get; set; }
		
		public static DateTime LastSettingsUpdateToDB { get; set; }

		public static bool AllowReverseMember { get; set; }

		public static bool ScanAsync {
			get { return false; }
		}

		public static int DefaultItemCategoryID {
			get { return 3; }
		}

		#region New iCat stuff
		public static int NumberOfSOARetries { get; set; }
		public static int WaitBetweenSOARetriesMs { get; set; }
		public static int WaitSystemDownMs { get; set; }
		public static int LoadProgressItemInterval { get; set; }
		public static int LoadProgressReturnItemInterval { get; set; }
		public static bool BackgroundDelete { get; set; }
		public static int BackgroundDeleteBlockSize { get; set; }
		public static int BackgroundDeleteIdleSeconds { get; set; }
		#endregion

		public static string WorkFolder { get; set; }

		public static bool EnableSOA { get; set; }

		public static string QualifierEXE { get; set; }

		public static string QualifierGoodErrors { get; set; }

		public static bool CleanupIncomingFiles { get; set; }

		public static string ICLUpdaterEXE { get; set; }
		public static string ICLUpdaterDisplayName { get; set; }
		public static string AccountTranslationFile { get; set; }

		public static int ReturnReasonDisplayLength { get; set; }

		public static int MinutesToHoldItemReservation { get; set; }

		public static bool EnableIncomingICLUpdater { get; set; }

		public static bool EnableOutgoingICLUpdater { get; set; }

		public static bool NotifyIfPostingNoteFails { get; set; }

		/// <summary>
		/// Each read atomically increments the shared counter and returns the new value: the first
		/// read yields 1, and no two reads return the same number.
		/// </summary>
		public static int PaperCaptureCounter {
			get { return Interlocked.Increment(ref _PaperCaptureCounter); }
		}

		public static string PaperCaptureArchiveFolder { get; set; }

		public static bool UseLINQForBusinessDay { get; set; }

		public static int MaxHashLength { get; set; }

		public static string InclearingPostingFolder { get; set; }

		public static string InclearingPostingDestinationName { get; set; }

		public static bool ExportInclearingPostingFile { get; set; }

		public static EFileFormatType DepositFileFormat { get; set; }

		public static bool SeqNumFormatAddLeading0or1 { get; set; }

		public static PostingFileType InclearingPostingFileType { get; set; }

		/// <summary>
		/// Set-only. The name is looked up in the enum's by-name table and cast; an unknown name or
		/// any other exception in the lookup silently falls back to Catalyst.
		/// </summary>
		public static string InclearingPostingFileTypeAsString {
			set {
				try {
					InclearingPostingFileType = (PostingFileType)EnumHelper.GetAllByName<PostingFileType>()[value];
				} catch {
					InclearingPostingFileType = PostingFileType.Catalyst;
				}
			}
		}

		public static bool AutoExportInclearingPostingFile { get; set; }

		private static int _PaperCaptureCounter = 0;

		/// <summary>
		/// True only when ExportInclearingPostingFile and AutoExportInclearingPostingFile are both
		/// true.
		/// </summary>
		public static bool ExportInclearingPostingFileAfterIngest { get { return ExportInclearingPostingFile && AutoExportInclearingPostingFile; } }

		public static bool IRDPrintToFile { get; set; }

		public static string IRDPrintToFileName { get; set; }

		public static string ReportHeader { get; set; }
		public static string ReportIdForAuditReport { get; set; }
		public static string ReportTitleForAuditReport { get; set; }

		public static string DestinationRoutingNum { get; set; }
		public static string EndorsingBankRoutingNum { get; set; }

		public static int DuplicateBusinessDaysToSearch { get; set; }

		/// <summary>
		/// The getter has a side effect: a DuplicateBusinessDaysToSearch of zero or less is reset
		/// to 5. Business days become calendar days by adding two days per full five-day week, plus
		/// one. Example: 5 gives weeks 1 and goes 8 days back; 12 gives weeks 2 and goes 17 days
		/// back. Both are counted from the current local time.
		/// </summary>
		public static DateTime DuplicateStartDate {
			get {
				if (DuplicateBusinessDaysToSearch <= 0)
					DuplicateBusinessDaysToSearch = 5;
				int weeks = DuplicateBusinessDaysToSearch/5;
				int adjust = DuplicateBusinessDaysToSearch+(weeks*2)+1;
				return DateTime.Now.AddDays(-adjust);
			}
		}

		public static bool ScheduleReturnICL { get; set; }
		public static bool ScheduleArchiveImagesForPayed { get; set; }
		public static bool ScheduleArchiveImagesForReturns { get; set; }
		public static bool UseWaitingForReview { get { return X9Returns_InForwards_OutReturns; } }
		/// <summary>
		/// True only in X9Returns_InForwards_OutReturns mode when ReturnICLRequireValidItems is
		/// also set.
		/// </summary>
		public static bool UseInvalidForReturn { get { return X9Returns_InForwards_OutReturns && ReturnICLRequireValidItems; } }
		public static bool ScheduleReports { get; set; }
		public static bool ArchiveImagesAfterFileLoad { get; set; }
		public static bool ReturnICLRequireValidItems { get; set; }
		public static bool ScheduleUsageReport { get; set; }
		public static string ICLExtension { get; set; }

		public static bool SNMP_Enable { get; set; }
		public static string SNMP_OID { get; set; }
		public static string SNMP_Community { get; set; }
		public static bool SNMP_AtStartup { get; set; }
		public static bool AutoDeposit { get; set; }
		public static string ScannerUploadFolder { get; set; }
		public static string ScannerVerifiedImageFolder { get; set; }
		public static string VerifyUrl { get; set; }

		/// <summary>
		/// Get sub-queues for a business unit
		/// </summary>
		/// <param name="id">Business unit ID</param>
		/// <returns></returns>
		public static IEnumerable<DynItemStatus> GetSubQueuesForCategory(int id)
		{
			// Returns an empty collection, not null, when no business unit has this ID. Otherwise
			// it returns the unit's own SubQueues reference.
			var queues = new DynItemStatuses();
			var unit = XmlBusinessUnits.GetBusinessUnit(id);
			if (unit != null)
				queues = unit.SubQueues;
			return queues;
		}

		/// <summary>
		/// Get business unit from cache
		/// </summary>
		/// <param name="id">Business unit ID.  Valid items are in ItemCategoryID table</param>
		/// <returns></returns>
		public static BusinessUnit GetBusinessUnit(int id)
		{
			return XmlBusinessUnits.GetBusinessUnit(id);
		}

		/// <summary>
		/// Get business unit from bank account type
		/// </summary>
		/// <param name="accountType"></param>
		/// <returns></returns>
		public static BusinessUnit GetBusinessUnitByAccountType(string accountType)
		{
			return XmlBusinessUnits.GetBusinessUnitByAccountType(accountType);
		}

		public static bool IsValidAccountType(string accountType)
		{
			return XmlBusinessUnits.IsValidAccountType(accountType);
		}

		public static RoutingRules RoutingRules
		{
			get { return XmlBusinessUnits.RoutingRules; }
		}

		public static List<ItemCategory> ItemCategories
		{
			// Builds a new list from the category cache on every read, so adding to or removing
			// from the list leaves the cache unchanged.
			get { return XmlItemCategories.m_categories.Values.ToList(); }
		}

		public static int ItemCategoryCount
		{
			get { return XmlItemCategories.m_categories.Count; }
		}

		public static bool File68sPossible { get { return false; } }
		public static bool CashLetter68sPossible { get { return false; } }
		public static bool Bundle68sPossible { get { return false; } }
		public static bool Item68sPossible { get { return true; } }
		public static bool ReturnItem68sPossible { get { return true; } }

		public static void SaveSettingsToDb(string dir, VersionAndSettings vs)
		{
			// Writes the version settings first, then return codes and item categories from dir.
			// Business units are saved only when the passed record is in routing return-deposit
			// mode; vendors are saved when the cached mode, not vs, is Vendor.
			if (string.IsNullOrEmpty(ConnectionString))
				throw new Exception("Unable to xml files.  Connection string not set.");

			var options = DbCommon.GetOptions(ConnectionString);
			DbVersion.SetSettings(options, vs);
			XmlReturnCodes.SaveToDb(dir);
			XmlItemCategories.SaveToDb(dir);

			if (vs.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
				XmlBusinessUnits.SaveToDb(dir);

			if (VendorMode)
				XmlVendors.SaveToDb(dir);

			// ReloadSettings compares this stamp with the business unit file's date.
			LastSettingsUpdateToDB = DateTime.Now;
		}

		/// <summary>
		/// This is called at startup from all programs.
		/// Loads configuration from the database
		/// </summary>
		public static void LoadSettingsFromDb()
		{
			if (string.IsNullOrEmpty(ConnectionString))
				throw new Exception("Unable to load settings.  Connection string not set.");

			// Order matters here. Categories, channels and return codes load first, and a failure
			// in any of them is logged and skipped. Version settings load next; if that fails, the
			// previous record is kept. The mode read from that record then chooses vendor or
			// business unit setup.
			try {
				DBLogger logger = new DBLogger(); logger.AuditType = EAuditType.Server;
				SqlOptions options = new SqlOptions(ConnectionString, logger);
				var b = new Benchmark();

				var tpXmlBusinessUnits = new XmlBusinessUnits();

				try {
					XmlItemCategories.LoadFromDb();
				} catch (Exception ex) {
					logger.LogErrorMessage(ex, "Error loading categories from database.");
				}

				try {
					Channels.LoadFromDb();
				} catch (Exception ex) {
					logger.LogErrorMessage(ex, "Error loading channels from database.");
				}
				
				try {
					XmlReturnCodes.LoadFromDb();
				} catch (Exception ex) {
					logger.LogErrorMessage(ex, "Error loading return codes from database.");
				}

				try {
					m_versionParams = DbVersion.GetSettings(options);
				} catch (Exception ex) {
					logger.LogErrorMessage(ex, "Error loading version settings from database.");
				}

				// Vendors come from an XML string stored in the settings record. A malformed
				// string throws, and the outer catch rewraps it.
				if (m_versionParams.SystemMode == ESystemMode.Vendor && m_versionParams.Vendors != null) {
					XmlVendors.LoadVendors(XDocument.Parse(m_versionParams.Vendors), false);
				}

				// In routing mode the business unit XML is required. If it is missing, the throw
				// below is caught by the outer handler and reported as the generic load failure
				// with this message appended. Other modes get a minimal business unit setup.
				if (BusinessQueuesAndRouting) {
					if (!string.IsNullOrWhiteSpace(m_versionParams.BusinessUnits)) {
						tpXmlBusinessUnits.LoadFromDb(m_versionParams.BusinessUnits);
						var unit = GetBusinessUnit(3); // Ensures the gl exists
						tpXmlBusinessUnits.SaveToDbMore();
					} else
						throw new Exception("Business unit configuration is not set.  Restart X9SQL Service to reload settings. If problem persists then X9SQL Service user may not have proper database rights.");
				} else {
					tpXmlBusinessUnits.InitMinimal();
				}

				// Seeds the fixed status codes 0 to 4 with the enum names; this is what makes
				// IsLoaded true.
				AllItemStatuses.Add(0, EItemStatus.Presented.ToString());
				AllItemStatuses.Add(1, EItemStatus.MarkedForReturn.ToString());
				AllItemStatuses.Add(2, EItemStatus.Returned.ToString());
				AllItemStatuses.Add(3, EItemStatus.WaitingReview.ToString());
				AllItemStatuses.Add(4, EItemStatus.InvalidForReturn.ToString());

				UserRole.ClearRoles();// force reload of roles for authentication

				logger.Benchmark = b.Duration;
				logger.LogTechyMessage("Loaded settings from database");
			}
			catch(X9Exception x9ex)
			{
				throw new Exception(string.Format("{0}. {1}", x9ex.Result, x9ex.Message));
			}
			catch (Exception ex) {
				throw new Exception("Unable to load the version and settings from the database. " + ex.Message);
			}
		}

		public static void ReloadSettings(bool inBackground)
		{
			// Never throws: every failure inside the try is logged under this logger and then
			// swallowed.
			var logger = new DBLogger("Reload Settings");
			
			try {
				var options = DbCommon.GetOptions(ConnectionString);
				// Background callers limit the options to a single try.
				if (inBackground)
					options.NumberOfTries = 1;
				var vs = DbVersion.GetSettings(options);
				// Values are reassigned only when they differ, because each setter writes back to
				// the database. A null from the database becomes false or 50.
				if (TraceSQL != vs.TraceSQL)
					TraceSQL = (vs.TraceSQL != null) ? (bool)vs.TraceSQL : false;
				if (SQLMonitorPercentOfTimeout != vs.SQLMonitorPercentOfTimeout)
					SQLMonitorPercentOfTimeout = (vs.SQLMonitorPercentOfTimeout != null ? (int)vs.SQLMonitorPercentOfTimeout : 50);

				if (ReturnDeposits_Routing_InReturns_OutForwards) {
					var lastBUchange = XmlCommon.GetFileDate(ConfigDir, "BusinessUnits");
					// LastSettingsUpdateToDB keeps DateTime.MinValue until SaveSettingsToDb runs
					// in this process. So, with no prior save, any real file date counts as newer
					// and triggers a save and reload.
					if (lastBUchange > LastSettingsUpdateToDB) { // configuration changed in xml file
						// The file's XML replaces the business unit text in the freshly read
						// record. That record is saved with the rest of the settings and then
						// reloaded, so the caches match the file.
						var xdocBU = XmlCommon.LoadFile(ConfigDir, "BusinessUnits");
						vs.BusinessUnits = xdocBU.ToString();
						SaveSettingsToDb(ConfigDir, vs);
						LoadSettingsFromDb();
						logger.LogInformationMessage(string.Format("Business unit configuration was updated on {0}. Configuration reloaded.", lastBUchange));
					}
				}
			} catch (Exception ex) {
				logger.LogErrorMessage(ex);
			}
		}

		/// <summary>
		/// The lookup methods from here on forward to the caches that LoadSettingsFromDb fills.
		/// </summary>
		public static string GetReason(char? code, string catcode = null)
		{
			return XmlReturnCodes.GetReason(code, catcode);
		}

		public static string GetShortReason(char? code, string catcode = null)
		{
			return XmlReturnCodes.GetShortReason(code, catcode);
		}

		public static ReturnCode GetReturnCode(char? code, string catCode)
		{
			return XmlReturnCodes.GetReturnCode(code, catCode);
		}

		public static ReturnCode GetReturnCode(string key)
		{
			return XmlReturnCodes.GetReturnCode(key);
		}

		public static ReturnCode GetReturnCode(string code, string catCode)
		{
			// Only the first character of code is used; a null or empty code passes a null
			// character code through.
			char? cc = null;
			if (code != null && code.Length > 0)
				cc = code[0];
			return XmlReturnCodes.GetReturnCode(cc, catCode);		
		}

		public static char? ConvertFromCatalystCode(string code)
		{
			return XmlReturnCodes.ConvertFromCatalystCode(code);
		}

		public static Vendor GetVendor(string id)
		{
			return XmlVendors.GetVendor(id);
		}

		public static bool VendorExists(string id)
		{
			return XmlVendors.VendorExists(id);
		}

		public static string ChannelShortText(int? id)
		{
			return Channels.ChannelShortText(id);
		}

		public static string ChannelText(int? id)
		{
			return Channels.ChannelText(id);
		}

		public static IEnumerable<Channel> GetChannels()
		{
			return Channels.GetChannels();
		}

		public static Channel GetChannel(int? id)
		{
			return Channels.GetChannel(id);
		}

		public static Channel GetChannel(string strFileName)
		{
			return Channels.GetChannel(strFileName);
		}

		public static int GetChannelIDWithSequenceNum(string seq)
		{
			return Channels.GetChannelIDWithSequenceNum(seq);
		}

		public static int GetChannelID(string shortName)
		{
			return Channels.GetChannelId(shortName);
		}

		public static string GetItemCategoryFullName(int? id)
		{
			return XmlItemCategories.GetItemCategoryFullName(id);
		}

		public static ItemCategory GetItemCategory(int? id)
		{
			return XmlItemCategories.GetItemCategory(id);
		}
	}
}
