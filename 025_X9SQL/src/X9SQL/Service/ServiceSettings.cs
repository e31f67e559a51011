/*
 * Loads the service's processing options from the application config file into static fields and
 * properties of this class, and into shared objects: X9Settings, X9Archive, X9Calendar,
 * Notification, the LoadOptions instance, PurgeOptions and ExportOptions. LoadConfigSettings must
 * run first. It reads every key, applies defaults and range clamps, turns text values into flags,
 * then calls SetupIclFormats and copies values into ExportOptions. ValidateConfigSettings then
 * checks that required values are present and that configured directories exist, logs every
 * problem, and returns false when processing should not continue. FormattedString renders the
 * loaded values for the service log; it and ValidateConfigSettings dereference objects that stay
 * null until LoadConfigSettings creates them.
 */
using System;
using System.Configuration;
using System.Text;
using MelsaRia.Icl;
using MelsaRia.Internal;
using MelsaRia.Tools;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.ICL;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace X9SQL.Service
{
	/// <summary>
	/// This class initializes processing options from the program's config file (X9SQL.exe.config)
	/// </summary>
	public static class ServiceSettings
	{
		// Base connection string for connecting to the database (loaded from X9SQLService.exe.config). Use a full connection string with user id and password.
		public static string m_strDBConnection = "";

		/// <summary>
		/// Keeps 8192 when InternalBufferSize cannot be converted. ValidateConfigSettings raises
		/// anything below 4096 to 4096, so a configured 1024 ends up as 4096.
		/// </summary>
		public static int m_nInternalBufferSize = 8192;

		// This boolean will determine if X9Service should process x9 files.  Processing consists of loading files from a 
		// 'watch' directory, validating and storing the files, creating x9 batches, and archiving the original input files.
		public static bool m_bInboundX937EnableProcessing = false;
		/// <summary>
		/// Set to true only when EnableInboundX937RecoveryProcessing reads TRUE in any letter case.
		/// LoadConfigSettings never sets it back to false.
		/// </summary>
		public static bool m_bInboundX937RecoveryEnableProcessing = false;

		// This int specifies the amount of time between Windows' checks of the 'watch' directory to see if there are new files
		public static int m_nDirPollingInternal = 180000;

		// This string specifies the directories for different processing stages, loaded from X9SQLService.exe.config
		public static string m_strInboundX937WatchDir = "";
		/// <summary>
		/// Read from InboundX937RecoveryWatchDir. Unlike the other inbound directories, it is
		/// neither checked by ValidateConfigSettings nor written by FormattedString.
		/// </summary>
		public static string m_strInboundX937RecoveryWatchDir = "";
		/// <summary>
		/// Also becomes m_LoadOptions.WorkFolder and the parent folder of ValidationWorkDir. An
		/// empty value (missing key) is reported by ValidateConfigSettings only when inbound
		/// processing is enabled.
		/// </summary>
		public static string m_strInboundX937WorkDir = "";
		public static string m_strInboundX937ReportDir = "";
		public static string m_strInboundX937ErrorDir = "";
		public static string m_strShortTermArchiveDir = "";
		/// <summary>
		/// Read from IniDir. It is shown in the dump but is not checked for existence.
		/// </summary>
		public static string m_strIniDir = "";

		/// <summary>
		/// Computed on every read, so it follows later changes to m_strInboundX937WorkDir. With a
		/// work dir of C:\Work it returns C:\Work\Validation; before the work dir is loaded it is
		/// empty, and Path.Combine returns the relative path Validation.
		/// </summary>
		public static string ValidationWorkDir
		{
			get
			{
				return System.IO.Path.Combine(m_strInboundX937WorkDir, "Validation");
			}
		}
		/// <summary>
		/// X9Returns or X9Deposits
		/// </summary>
		public static MelsaRia.X9SQL.ESystemMode SystemMode { get; set; }

		/// <summary>
		/// The following string, duplicate file, image and micr, will be used to determine if processing should be 
		/// completed for the corresponding type of check.  The only way to turn on this feature is to enter the string
		/// TRUE in the configuration file.  Any other string will be assumed to be false.
		/// </summary>
		public static string m_strInboundX937DupFileCheck = "";
		/// <summary>
		/// Like the other three duplicate strings, only the text FALSE in any letter case changes
		/// behaviour. Empty, TRUE or any other text leaves the matching check at its field default.
		/// </summary>
		public static string m_strInboundX937DupImgCheck = "";
		public static string m_strInboundX937DupMicrCheck = "";
		public static string m_strInboundX937DupSeqNumCheck = "";

		/// <summary>
		/// The following variables will hold the status of the processing option from the web config.
		/// </summary>
		public static bool m_bInboundX937SkipDuplicateFiles = false;
		/// <summary>
		/// The skip flag above works the other way round from its source:
		/// InboundX937CheckForDuplicateFiles set to FALSE makes it true, and it is passed on as
		/// LoadOptions.AllowDuplicateFiles. The three check flags start true and are only cleared
		/// by FALSE.
		/// </summary>
		public static bool m_bInboundX937CheckDuplicateImages = true;
		public static bool m_bInboundX937CheckDuplicateMicr = true;
		public static bool m_bInboundX937CheckDuplicateSeqNums = true;

		/// <summary>
		/// This boolean will determine if X9Service should process CTX files.  Processing consists of loading 
		/// CTX files from batches already defined and stored in the MelsaRia staging database, add them to an X9 file, 
		/// and write the completed file to a set directory
		/// </summary>
		public static bool m_bOutboundX937EnableProcessing = false;

		/// <summary>
		/// This string specifies the directories for different processing stages, loaded from X9Service.exe.config
		/// </summary>
		public static string m_strOutboundX937WatchDir = "";
		public static string m_strOutboundX937WorkDir = "";
		/// <summary>
		/// For FileCopy this holds a destination path, and for FTP a connection string, per the
		/// messages in ValidateConfigSettings. It is required only when outbound processing is
		/// enabled and the transport is known.
		/// </summary>
		public static string m_strOutboundX937SendLocation = "";
		public static string m_strOutboundX937ErrorDir = "";
		/// <summary>
		/// Also copied to X9Settings.OutboundArchiveFolder and ExportOptions.CompletedFolder when
		/// the settings load.
		/// </summary>
		public static string m_strOutboundX937ArchiveDir = "";

		//if we are configured to export ECP files, then as each outbound x937 file is processed
		//     we will also create ECP files
		public static bool m_bConvertToCsv = false;
		/// <summary>
		/// Must exist only when ExportOptions.ConvertToCsv is true; LoadConfigSettings copies that
		/// value from m_bConvertToCsv. It also becomes ExportOptions.CsvDestinationFolder.
		/// </summary>
		public static string m_strX937CSVDir = "";


		// used to find work that is hung, then we will mark it as failed
		public static int m_nStaleMinutes = 1;

		/// <summary>
		/// This TransportMethod enumeration will be set to indicate what transport method should be used to send the outbound X9 file.
		/// This value is read in from the <X9Service>.exe.config and set by calling DetermineTansportMethod.
		/// </summary>
		public static TransportMethod m_eOutboundX937Transport = TransportMethod.Unknown;

		/// <summary>
		/// This int value will hold the number of file processing threads that we want to run.  This is specified in the config file.
		/// </summary>
		public static int m_nFileThreads = 1;  // THIS MUST BE SINGLE THREAD FOR DUPLICATE CHECKING TO WORK PROPERLY

		/// <summary>
		/// This int value will hold the number of item routing threads that we want to run.  This is specified in the config file.
		/// </summary>
		public static int m_nItemRoutingThreads = 2;

		/// <summary>
		/// This int value will hold the number of file preload threads that we want to run.  This is specified in the config file.
		/// </summary>
		public static int m_nPreLoadThreads = 3;

		// An instance of this class is populated from information within config file.  Other methods within this
		// class call methods from the LoadOptions class (within the X9 util DLL) to process the X9 file
		public static LoadOptions m_LoadOptions = new LoadOptions();

		/// <summary>
		/// Returns the same instance as the public field m_LoadOptions. That object is created when
		/// the class is initialised, so this is never null, and every caller shares and can change
		/// one object.
		/// </summary>
		public static LoadOptions ServiceLoadOptions
		{
			get
			{
				return m_LoadOptions;
			}
		}

		/// <summary>
		/// The scheduled times below are filled by LoadConfigSettings. When a key is absent, the
		/// default is an offset from a moment one minute after loading, so jobs without a
		/// configured time come due a few minutes after startup.
		/// </summary>
		public static DateTime DepositTime { get; set; }
		public static DateTime RedepositTime { get; set; }
		public static DateTime AdjustmentTime { get; set; }
		public static DateTime ReportTime { get; set; }

		/// <summary>
		/// LetterPrepTime defaults to the start moment itself, and LetterPrintTime to ten minutes
		/// after it.
		/// </summary>
		public static DateTime LetterPrepTime { get; set; }
		public static DateTime LetterPrintTime { get; set; }

		/// <summary>
		/// Read from LetterPrepDaysAgo and LetterPrintDaysAgo, both defaulting to 0. This class
		/// only stores them.
		/// </summary>
		public static int LetterPrepDaysAgo { get; set; }
		public static int LetterPrintDaysAgo { get; set; }

		/// <summary>
		/// Printed in the dump for every system mode.
		/// </summary>
		public static DateTime WorkDayStartTime { get; set; }

		/// <summary>
		/// These four folders are read without a default and are not checked by
		/// ValidateConfigSettings.
		/// </summary>
		public static string RedepositDestinationFolder { get; set; }
		public static string DepositDestinationFolder { get; set; }
		public static string AdjustmentDestinationFolder { get; set; }
		public static string ReportDestinationFolder { get; set; }

		/// <summary>
		/// These three times are printed only when X9Settings.X9Returns_InForwards_OutReturns is
		/// true.
		/// </summary>
		public static DateTime ReturnICLTime { get; set; }
		public static DateTime ArchiveImagesPayedTime { get; set; }
		public static DateTime ArchiveImagesReturnedTime { get; set; }

		/// <summary>
		/// Defaults to 5 when SOAHealthPollingIntervalMins is absent.
		/// </summary>
		public static int SOAHealthPollingIntervalMins { get; set; }

		/// <summary>
		/// Defaults to 5000.
		/// </summary>
		public static int MaxRedepositsPerFile { get; set; }

		/// <summary>
		/// Defaults to 26.
		/// </summary>
		public static int MaxLinesPerPage { get; set; }

		/// <summary>
		/// Both default to FED-NA when their keys are absent.
		/// </summary>
		public static string FedGeneralLedger { get; set; }
		public static string FedCostCenter { get; set; }

		/// <summary>
		/// Null until LoadConfigSettings creates it. FormattedString dereferences it, so calling
		/// FormattedString before loading throws NullReferenceException.
		/// </summary>
		public static MelsaRia.X9SQL.Maintain.PurgeOptions PurgeOptions { get; set; }

		/// <summary>
		/// Null until LoadConfigSettings creates it, just before SetupIclFormats fills its header
		/// fields. ValidateConfigSettings reads it unconditionally, so it needs a prior load.
		/// </summary>
		public static ExportOptions ExportOptions { get; set; }

		/// <summary>
		/// Defaults to 15. The ledger and cost-centre values default to empty text.
		/// </summary>
		public static decimal FeeAmount { get; set; }
		public static string FeeGeneralLedger { get; set; }
		public static string FeeCostCenter { get; set; }

		public static string SystemShortName { get; set; }

		/// <summary>
		/// Left-aligns a label in a 34-character column. PadRight never truncates, so a longer
		/// label runs past the column; the 44-character purge label for return files in the
		/// database is followed directly by its value.
		/// </summary>
		static string Pad(string str)
		{
			return str.PadRight(34);
		}

		/// <summary>
		/// Three spaces plus a 31-wide pad give the same 34-character total as Pad. Indented
		/// sub-settings therefore line up their values with top-level ones while their labels look
		/// nested.
		/// </summary>
		static string Indent(string str)
		{
			return "   " + str.PadRight(31);
		}

		/// <summary>
		/// Builds one label-and-value line per setting, with blank lines between groups, and
		/// returns the whole block as one string. Call it only after LoadConfigSettings: it reads
		/// PurgeOptions, which is null until then.
		/// </summary>
		public static string FormattedString()
		// This method is used to dump the config parameters to the service log file.
		{
			StringBuilder sb = new StringBuilder();

			sb.Append(Pad("Internal Buffer Size:"));
			sb.Append(m_nInternalBufferSize.ToString());
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Enabled Inbound X937 Processing:"));
			sb.Append(m_bInboundX937EnableProcessing.ToString());
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Watch Directory:"));
			sb.Append(m_strInboundX937WatchDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Work Directory:"));
			sb.Append(m_strInboundX937WorkDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Report Directory:"));
			sb.Append(m_strInboundX937ReportDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Archive Directory:"));
			// The archive directory is stored on X9Archive rather than in a field of this class.
			// LoadConfigSettings writes InboundX937ArchiveDir there.
			sb.Append(X9Archive.SystemArchiveDir);
			sb.Append(Environment.NewLine);
			
			sb.Append(Indent("Inbound X937 Error Directory:"));
			sb.Append(m_strInboundX937ErrorDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Qualifier INI Directory:"));
			sb.Append(m_strIniDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Shorterm Archive Directory:"));
			sb.Append(m_strShortTermArchiveDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Dup File Check:"));
			sb.Append(m_strInboundX937DupFileCheck);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Inbound X937 Dup Image Check:"));
			sb.Append(m_strInboundX937DupImgCheck);
			sb.Append(Environment.NewLine);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Enabled Outbound X937 Processing:"));
			sb.Append(m_bOutboundX937EnableProcessing.ToString());
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Transport Method:"));
			sb.Append(m_eOutboundX937Transport.ToString());
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Send Location:"));
			sb.Append(m_strOutboundX937SendLocation);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Watch Directory:"));
			sb.Append(m_strOutboundX937WatchDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Work Directory:"));
			sb.Append(m_strOutboundX937WorkDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Error Directory:"));
			sb.Append(m_strOutboundX937ErrorDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("Outbound X937 Archive Directory:"));
			sb.Append(m_strOutboundX937ArchiveDir);
			sb.Append(Environment.NewLine);

			sb.Append(Indent("ConvertToCsv:") + m_bConvertToCsv + Environment.NewLine);
			sb.Append(Indent("X937 CSV Directory:") + m_strX937CSVDir + Environment.NewLine);

			// SMTP values come from the Notification statics that LoadConfigSettings fills from
			// the SMTP_ keys.
			sb.Append(Pad("SMTP") + Environment.NewLine);
			sb.Append(Pad("host:") + " " + Notification.Host + Environment.NewLine);
			sb.Append(Pad("username:") + " " + Notification.Username + Environment.NewLine);
			// The password itself is never written; any non-empty value prints as eight asterisks.
			// After LoadConfigSettings it is never empty, because an empty password is replaced by
			// a fixed string, so this line always shows asterisks once loading has run.
			sb.Append(Pad("password:") + " " + (string.IsNullOrEmpty(Notification.Password) ? "" : "********") + Environment.NewLine);
			sb.Append(Pad("port:") + " " + Notification.Port + Environment.NewLine);
			sb.Append(Pad("useSSL:") + " " + Notification.UseSSL + Environment.NewLine);
			sb.Append(Pad("from:") + " " + Notification.From + Environment.NewLine);
			sb.Append(Pad("notifyTo:") + Notification.NotifyTo + Environment.NewLine);
			sb.Append(Pad("errorTo:") + Notification.ErrorTo + Environment.NewLine);
			sb.Append(Pad("errorAdminTo:") + Notification.ErrorAdminTo + Environment.NewLine);

			sb.Append(Pad("Number of File Threads:"));
			sb.Append(m_nFileThreads);
			sb.Append(Environment.NewLine);
			sb.Append(Environment.NewLine);

			// LoadOptions supplies its own text for the load settings.
			sb.Append(ServiceLoadOptions.ToString());
			sb.Append(Environment.NewLine);

			// These purge values come from PurgeOptions, which LoadConfigSettings fills with
			// defaults when the keys are absent.
			sb.Append(Pad("Purge Days to Keep Files In Database:"));
			sb.Append(PurgeOptions.DaysToKeepFilesInDatabase);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Purge Days to Keep Return Files In Database:"));
			sb.Append(PurgeOptions.DaysToKeepReturnFilesInDatabase);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Purge Days to Keep Files On Disk:"));
			sb.Append(PurgeOptions.DaysToKeepFilesOnDisk);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Purge Days to Keep Return Files On Disk:"));
			sb.Append(PurgeOptions.DaysToKeepReturnFilesOnDisk);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Purge Days to Keep Work Files On Disk:"));
			sb.Append(PurgeOptions.DaysToKeepWorkFilesOnDisk);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Purge Time:"));
			// ToShortTimeString prints only the time of day in the current culture's format. The
			// date part of these DateTime values never appears in the dump.
			sb.Append(PurgeOptions.PurgeTime.ToShortTimeString());
			sb.Append(Environment.NewLine);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Stale File Minutes:"));
			sb.Append(m_nStaleMinutes);
			sb.Append(Environment.NewLine);
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Work Day Start Time:"));
			sb.Append(WorkDayStartTime.ToShortTimeString());
			sb.Append(Environment.NewLine);

			// Letter and movement times are shown only in the ReturnDeposits routing mode. The
			// flag is read from X9Settings; this method does not look at SystemMode.
			if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
			{

				sb.Append(Pad("Letter Prep Time:"));
				sb.Append(LetterPrepTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Letter Print Time:"));
				sb.Append(LetterPrintTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Report Time:"));
				sb.Append(ReportTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Adjustment Time:"));
				sb.Append(AdjustmentTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Redeposit Time:"));
				sb.Append(RedepositTime.ToShortTimeString());
				sb.Append(Environment.NewLine);
			}

			sb.Append(Pad("Report Time:"));
			sb.Append(ReportTime.ToShortTimeString());
			sb.Append(Environment.NewLine);

			// Return ICL and image archive times are shown only in X9Returns mode.
			if (X9Settings.X9Returns_InForwards_OutReturns)
			{
				sb.Append(Pad("Return ICL Time:"));
				sb.Append(ReturnICLTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Archive Images Payed Time:"));
				sb.Append(ArchiveImagesPayedTime.ToShortTimeString());
				sb.Append(Environment.NewLine);

				sb.Append(Pad("Archive Images Returned Time:"));
				sb.Append(ArchiveImagesReturnedTime.ToShortTimeString());
				sb.Append(Environment.NewLine);
			}

			sb.Append(Pad("Adjustment Time:"));
			sb.Append(AdjustmentTime.ToShortTimeString());
			sb.Append(Environment.NewLine);

			sb.Append(Pad("Redeposit Time:"));
			sb.Append(RedepositTime.ToShortTimeString());
			sb.Append(Environment.NewLine);
			return sb.ToString();
		}

		/// <summary>
		/// Reads keys in a fixed order because several values feed later ones: the duplicate
		/// strings feed the duplicate flags, which feed m_LoadOptions, and the routing number and
		/// ExportOptions must exist before SetupIclFormats. Most keys go through axConfig helpers
		/// that take an explicit default; the rest go through GetConfigValue, which yields empty
		/// text for a missing key. The enable flags and duplicate flags only ever move away from
		/// their field defaults, so a second call does not undo an earlier TRUE or FALSE.
		/// </summary>
		public static void LoadConfigSettings(DBLogger log)
		// This method loads the incoming parameters from the configuration file.  Appropriate methods within
		// the LoadOptions class are then called to ensure that the properties that are to be used have been 
		// configured properly.
		{
			m_strDBConnection = GetConfigValue("ConnectionString");
			// The connection string is handed to the logger before anything later in this method
			// logs.
			log.DBConnection = m_strDBConnection;

			string strTemp = string.Empty;
			// A missing key gives empty text, and Convert.ToInt32 throws FormatException on empty
			// or non-numeric text. The error is logged and the previous buffer size stays, which
			// is 8192 on the first load.
			strTemp = GetConfigValue("InternalBufferSize");

			try
			{
				m_nInternalBufferSize = Convert.ToInt32(strTemp);
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex);
			}


			//defaults to X9REturns
			SystemMode = ESystemMode.X9Returns_InForwards_OutReturns;
			// Precedence is as follows. ReturnDepositMode beats Item25ReturnMode because it is
			// checked later, and a non-empty SystemMode string below overrides both.
			// Item25ReturnMode on its own only repeats the default.
			if (axConfig.GetConfigValueAsBool("Item25ReturnMode", false))
			{
				SystemMode = ESystemMode.X9Returns_InForwards_OutReturns;

			}

			if (axConfig.GetConfigValueAsBool("ReturnDepositMode", false))
			{
				SystemMode = ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards;

			}

			string sysString = "";
			try
			{
				// Two short names are accepted directly. Any other non-empty text is looked up in
				// Defs.m_xmlToSystemMode. If anything in this block throws, the catch sets
				// X9Returns, even when ReturnDepositMode had chosen ReturnDeposits.
				sysString = axConfig.GetConfigValue("SystemMode", "");
				if (!string.IsNullOrEmpty(sysString))
				{
					// as a special case, can set system mode to an incomplete ESystemMode, it will assume Item25
					if (sysString == "Item25Return")
					{
						SystemMode = ESystemMode.X9Returns_InForwards_OutReturns;
					}
					else if (sysString == "ReturnDeposit")
					{
						SystemMode = ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards;
					}
					else
					{
						SystemMode = Defs.m_xmlToSystemMode[sysString];
					}
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, "Error setting system mode " + sysString + ". Defaulting to X9Returns");
				SystemMode = ESystemMode.X9Returns_InForwards_OutReturns;    // for backward compatiblity
			}

			//default to one folder for backward comp
			X9Archive.ArchiveSchemeText = axConfig.GetConfigValue("ArchiveScheme", "OneFolder");
			// The archive scheme defaults to OneFolder. The start date is read as a DateTime with
			// a fixed default.
			X9Archive.ArchiveSchemeStartDate = axConfig.GetConfigValueAsDateTime("ArchiveSchemeStartDate", new DateTime(2000, 1, 1));

			X9Settings.ScannerUploadFolder = axConfig.GetConfigValue("ScannerUploadFolder", @"C:\X9ImageClearing\Scanner");
			X9Settings.ScannerVerifiedImageFolder = axConfig.GetConfigValue("ScannerVerifiedImageFolder", @"C:\X9ImageClearing\Images");

			X9Settings.VerifyUrl = axConfig.GetConfigValue("VerifyUrl", "https://verify.imageclearing.example");

			X9Settings.EnableServiceBroker = axConfig.GetConfigValueAsBool("EnableServiceBroker", true);

			// Default times are offsets from one minute after loading. If loading happens at
			// 10:00, runStart is 10:01, so ReturnICLTime defaults to 10:03,
			// ArchiveImagesReturnedTime to 10:04, ArchiveImagesPayedTime to 10:05, ReportTime to
			// 10:06, DepositTime, RedepositTime and LetterPrintTime to 10:11, and AdjustmentTime
			// to 10:21.
			DateTime runStart = DateTime.Now.AddMinutes(1);

			RedepositDestinationFolder = axConfig.GetConfigValue("RedepositDestinationFolder");
			DepositDestinationFolder = axConfig.GetConfigValue("DepositDestinationFolder");
			AdjustmentDestinationFolder = axConfig.GetConfigValue("AdjustmentDestinationFolder");
			ReportDestinationFolder = axConfig.GetConfigValue("ReportDestinationFolder");

			X9Settings.PaperCaptureArchiveFolder = axConfig.GetConfigValue("PaperCaptureArchiveFolder");

			// CalendarMarginDays is read twice: here into X9Settings with default 10, and again
			// below into X9Calendar with default 12. The two targets differ only when the key is
			// absent.
			X9Settings.CalendarMarginDays = axConfig.GetConfigValueAsInt("CalendarMarginDays", 10);
			X9Settings.AllowReverseMember = axConfig.GetConfigValueAsBool("AllowReverseMember", false);
			X9Settings.ReturnLetterDestinationFolder = axConfig.GetConfigValue("ReturnLetterDestinationFolder");

			X9Settings.ReturnLetterPrepFolder = axConfig.GetConfigValue("ReturnLetterPrepFolder");

			X9Settings.RedepositLetterDestinationFolder = axConfig.GetConfigValue("RedepositLetterDestinationFolder");

			X9Settings.ReturnsCSVFolder = axConfig.GetConfigValue("ReturnsCSVFolder");

			X9Settings.PrinterIRD = axConfig.GetConfigValue("PrinterIRD");
			X9Settings.PrinterOverdrawn = axConfig.GetConfigValue("PrinterOverdrawn");
			X9Settings.PrinterNonOverdrawn = axConfig.GetConfigValue("PrinterNonOverdrawn");

			X9Settings.PrinterRedeposit = axConfig.GetConfigValue("PrinterRedeposit");
			X9Settings.PrintRedepositLetters = axConfig.GetConfigValueAsBool("PrintRedepositLetters", true);

			X9Settings.LetterFederallyInsuredText = axConfig.GetConfigValue("LetterFederallyInsuredText", "2016 Sample Credit Union SCU 40165-CH-{0} (9-16)");

			X9Settings.OutboundBOFDFolder = axConfig.GetConfigValue("OutboundBOFDFolder");

			X9Settings.UseLINQForBusinessDay = axConfig.GetConfigValueAsBool("UseLINQForBusinessDay", false);
			X9Settings.MaxHashLength = axConfig.GetConfigValueAsInt("MaxHashLength", 1000);

			X9Settings.InclearingPostingFolder = axConfig.GetConfigValue("InclearingPostingFolder");
			X9Settings.InclearingPostingDestinationName = axConfig.GetConfigValue("InclearingPostingDestinationName", "Bank-Name");

			// moving these default settings to this location due to thyer dependancy on other settings
			X9Settings.ExportInclearingPostingFile = axConfig.GetConfigValueAsBool("ExportInclearingPostingFile", false);
			// The posting file type is stored as text on X9Settings. ExportOptions later copies
			// X9Settings.InclearingPostingFileType, so this must be read before that copy.
			X9Settings.InclearingPostingFileTypeAsString = axConfig.GetConfigValue("InclearingPostingFileType", "Catalyst");
			X9Settings.AutoExportInclearingPostingFile = axConfig.GetConfigValueAsBool("AutoExportInclearingPostingFile", true);

			X9Settings.SeqNumFormatAddLeading0or1 = axConfig.GetConfigValueAsBool("SeqNumFormatAddLeading0or1", true);

			X9Settings.IRDPrintToFile = axConfig.GetConfigValueAsBool("IRDPrintToFile", false);
			X9Settings.IRDPrintToFileName = axConfig.GetConfigValue("IRDPrintToFileName", "");

			X9Settings.ReportHeader = axConfig.GetConfigValue("ReportHeader", "**** MelsaRia ****");
			X9Settings.ReportIdForAuditReport = axConfig.GetConfigValue("ReportIdForAuditReport", "DALSANO130.06");
			X9Settings.ReportTitleForAuditReport = axConfig.GetConfigValue("ReportTitleForAuditReport", "System Log");

			X9Settings.ScheduleReturnICL = axConfig.GetConfigValueAsBool("ScheduleReturnICL", false);

			X9Settings.ScheduleReports = axConfig.GetConfigValueAsBool("ScheduleReports", false);
			X9Settings.CompleteFileTries = axConfig.GetConfigValueAsInt("CompleteFileTries", 180);          //# of times to check for file completeness
			X9Settings.CompleteFileSleepMs = axConfig.GetConfigValueAsInt("CompleteFileSleepMs", 1000);       //Time to wait between each try
			X9Settings.CompleteFileConfirmTries = axConfig.GetConfigValueAsInt("CompleteFileConfirmTries", 5);      //# of times to check each element
			X9Settings.CompleteFileConfirmSleepMs = axConfig.GetConfigValueAsInt("CompleteFileConfirmSleepMs", 100);   //Time to wait between eash time to check each element
			X9Settings.CompleteFileRecord99Tries = axConfig.GetConfigValueAsInt("CompleteFileRecord99Tries", 30);    //# of times to check each record99 (we think this take some time)
			X9Settings.CompleteFileRecord99SleepMs = axConfig.GetConfigValueAsInt("CompleteFileRecord99SleepMs", 20000);  //Time to wait between eash time to check each record 99

			X9Settings.PrefixReturnICL = axConfig.GetConfigValue("PrefixReturnICL", "RET_");
			X9Settings.PrefixForwardICL = axConfig.GetConfigValue("PrefixForwardICL", "BOFD");

			X9Settings.X9LibTries = axConfig.GetConfigValueAsInt("X9LibTries", 10);
			X9Settings.X9LibSleepMs = axConfig.GetConfigValueAsInt("X9LibSleepMs", 2000);

			X9Settings.ArchiveImagesAfterFileLoad = axConfig.GetConfigValueAsBool("ArchiveImagesAfterFileLoad", false);
			X9Settings.ScheduleArchiveImagesForPayed = axConfig.GetConfigValueAsBool("ScheduleArchiveImagesForPayed", false);
			X9Settings.ScheduleArchiveImagesForReturns = axConfig.GetConfigValueAsBool("ScheduleArchiveImagesForReturns", false);

			X9Settings.ReturnICLRequireValidItems = axConfig.GetConfigValueAsBool("ReturnICLRequireValidItems", true);

			// Replace removes every dot, not only a leading one. The default .937 becomes 937, and
			// a configured .ICL becomes ICL.
			X9Settings.ICLExtension = axConfig.GetConfigValue("ICLExtension", ".937").Replace(".", "");

			X9Settings.SNMP_Enable = axConfig.GetConfigValueAsBool("SNMP_Enable", false);
			X9Settings.SNMP_OID = axConfig.GetConfigValue("SNMP_OID", "1.3.6.1.4.1.50758");
			X9Settings.SNMP_Community = axConfig.GetConfigValue("SNMP_Community", "Private");
			X9Settings.SNMP_AtStartup = axConfig.GetConfigValueAsBool("SNMP_AtStartup", false);

			ReturnICLTime = axConfig.GetConfigValueAsDateTime("ReturnICLTime", runStart.AddMinutes(2));
			ArchiveImagesPayedTime = axConfig.GetConfigValueAsDateTime("ArchiveImagesPayedTime", runStart.AddMinutes(4));
			ArchiveImagesReturnedTime = axConfig.GetConfigValueAsDateTime("ArchiveImagesReturnedTime", runStart.AddMinutes(3));

			RedepositTime = axConfig.GetConfigValueAsDateTime("RedepositTime", runStart.AddMinutes(10));

			DepositTime = axConfig.GetConfigValueAsDateTime("DepositTime", runStart.AddMinutes(10));
			AdjustmentTime = axConfig.GetConfigValueAsDateTime("AdjustmentTime", runStart.AddMinutes(20));
			ReportTime = axConfig.GetConfigValueAsDateTime("ReportTime", runStart.AddMinutes(5));

			MaxRedepositsPerFile = axConfig.GetConfigValueAsInt("MaxRedepositsPerFile", 5000);
			MaxLinesPerPage = axConfig.GetConfigValueAsInt("MaxLinesPerPage", 26);

			FedGeneralLedger = axConfig.GetConfigValue("FedGeneralLedgerAccount", "FED-NA");
			FedCostCenter = axConfig.GetConfigValue("FedCostCenter", "FED-NA");

			LetterPrepTime = axConfig.GetConfigValueAsDateTime("LetterPrepTime", runStart);
			LetterPrintTime = axConfig.GetConfigValueAsDateTime("LetterPrintTime", runStart.AddMinutes(10));

			LetterPrepDaysAgo = axConfig.GetConfigValueAsInt("LetterPrepDaysAgo", 0);
			LetterPrintDaysAgo = axConfig.GetConfigValueAsInt("LetterPrintDaysAgo", 0);

			SOAHealthPollingIntervalMins = axConfig.GetConfigValueAsInt("SOAHealthPollingIntervalMins", 5);

			// In C# the literal 070000 is the int 70000, since C# has no octal literals. That int
			// is the argument SetTime receives, applied to runStart.
			WorkDayStartTime = axConfig.GetConfigValueAsDateTime("WorkDayStartTime", runStart.SetTime(070000));
			X9Calendar.CalendarMarginDays = axConfig.GetConfigValueAsInt("CalendarMarginDays", 12);

			// XsdDir falls back to ConfigDir, so ConfigDir must be read first. SetupIclFormats
			// later passes ConfigDir to the format repository as its config folder.
			X9Settings.ConfigDir = axConfig.GetConfigValueAsAbsolutePath("ConfigDir", @"C:\X9ImageClearing\Config");
			X9Settings.XsdDir = axConfig.GetConfigValueAsAbsolutePath("XsdDir", X9Settings.ConfigDir);


			X9Settings.AccountingServiceConfig = axConfig.GetConfigValueAsAbsolutePath("AccountingServiceConfig", "");
			// Mirrored into X9ServerGlobals so that code reading that class sees the same
			// accounting config path.
			X9ServerGlobals.AccountingServiceConfig = X9Settings.AccountingServiceConfig;

			FeeAmount = axConfig.GetConfigValueAsDecimal("FeeAmount", 15M);
			FeeGeneralLedger = axConfig.GetConfigValue("FeeGeneralLedger", "");
			FeeCostCenter = axConfig.GetConfigValue("FeeCostCenter", "");

			SystemShortName = axConfig.GetConfigValue("SystemShortName", "DALSANO");

			// GetConfigValue never returns null, so ToUpper cannot meet null here even when the
			// key is missing. Only TRUE in any letter case enables inbound processing.
			if (GetConfigValue("EnableInboundX937Processing").ToUpper() == "TRUE")
				m_bInboundX937EnableProcessing = true;

			if (GetConfigValue("EnableInboundX937RecoveryProcessing").ToUpper() == "TRUE")
				m_bInboundX937RecoveryEnableProcessing = true;

			m_strInboundX937WatchDir = GetConfigValue("InboundX937WatchDir");
			m_strInboundX937RecoveryWatchDir = GetConfigValue("InboundX937RecoveryWatchDir");
			m_strInboundX937WorkDir = GetConfigValue("InboundX937WorkDir");
			m_strInboundX937ReportDir = GetConfigValue("InboundX937ReportDir");
			// Stored on X9Archive. FormattedString, ValidateConfigSettings and
			// m_LoadOptions.FinalFileRestingDirectory all read it back from there.
			X9Archive.SystemArchiveDir = GetConfigValue("InboundX937ArchiveDir");
			m_strInboundX937ErrorDir = GetConfigValue("InboundX937ErrorDir");
			m_strShortTermArchiveDir = GetConfigValue("ShortTermArchiveDir");
			m_strIniDir = GetConfigValue("IniDir");  // directory containing ini files for the qualifier

			// Uses the same 180000 default as the field initializer, so a missing key leaves the
			// value unchanged.
			m_nDirPollingInternal = axConfig.GetConfigValueAsInt("DirPollingInterval", 180000);

			// Unlike the enable flags, this is assigned directly, so a later load can turn CSV
			// conversion off again.
			m_bConvertToCsv = GetConfigValue("ConvertToCsv").ToUpper() == "TRUE";
			m_strX937CSVDir = GetConfigValue("X937CSVDir");

			// These are the input processing options
			m_strInboundX937DupFileCheck = GetConfigValue("InboundX937CheckForDuplicateFiles");
			m_strInboundX937DupImgCheck = GetConfigValue("InboundX937CheckForDuplicateImages");
			m_strInboundX937DupMicrCheck = GetConfigValue("InboundX937CheckForDuplicateMicr");
			m_strInboundX937DupSeqNumCheck = GetConfigValue("InboundX937CheckForDuplicateSeqNums");

			if (GetConfigValue("EnableOutboundX937Processing").ToUpper() == "TRUE")
				m_bOutboundX937EnableProcessing = true;

			m_strOutboundX937WatchDir = GetConfigValue("OutboundX937WatchDir");
			m_strOutboundX937WorkDir = GetConfigValue("OutboundX937WorkDir");
			m_strOutboundX937SendLocation = GetConfigValue("OutboundX937SendLocation");
			m_strOutboundX937ErrorDir = GetConfigValue("OutboundX937ErrorDir");
			m_strOutboundX937ArchiveDir = GetConfigValue("OutboundX937ArchiveDir");

			// This string should hold the transport (by file copy or ftp) method to use
			m_eOutboundX937Transport = DetermineTansportMethod("OutboundX937TransportMethod");

			// Now we set properties in our export options
			X9Settings.OutboundArchiveFolder = m_strOutboundX937ArchiveDir;

			Notification.Host = GetConfigValue("SMTP_Host");
			Notification.Username = GetConfigValue("SMTP_Username");
			Notification.Password = GetConfigValue("SMTP_Password");
			// An empty or missing SMTP_Password is replaced by a fixed non-empty string, so
			// Notification never holds an empty password after this point.
			if (string.IsNullOrEmpty(Notification.Password))
			{
				Notification.Password = "SMTP_PASSWORD_PLACEHOLDER";
			}

			int port;
			// TryParse sets port to 0 when it fails, so the explicit fallback is needed. A missing
			// or non-numeric SMTP_Port becomes 25.
			if (!int.TryParse(GetConfigValue("SMTP_Port"), out port))
			{
				port = 25;
			}
			Notification.Port = port;
			// Only TRUE in any letter case turns SSL on; missing, empty or any other text leaves
			// it off.
			Notification.UseSSL = GetConfigValue("SMTP_UseSSL").ToUpper() == "TRUE";
			Notification.From = GetConfigValue("SMTP_From");
			Notification.NotifyTo = GetConfigValue("SMTP_NotifyTo");
			Notification.ErrorTo = GetConfigValue("SMTP_ErrorTo");
			Notification.ErrorAdminTo = GetConfigValue("SMTP_ErrorAdminTo");

			// Store the config params to the static properties to be used by this service.
			if (m_strInboundX937DupFileCheck.ToUpper() == "FALSE") m_bInboundX937SkipDuplicateFiles = true;
			if (m_strInboundX937DupImgCheck.ToUpper() == "FALSE") m_bInboundX937CheckDuplicateImages = false;
			if (m_strInboundX937DupMicrCheck.ToUpper() == "FALSE") m_bInboundX937CheckDuplicateMicr = false;
			if (m_strInboundX937DupSeqNumCheck.ToUpper() == "FALSE") m_bInboundX937CheckDuplicateSeqNums = false;

			// Counts outside 1 to 100 are replaced by the default and a warning is logged.
			// NumberOfFileThreads set to 0 or 150 becomes 1, logged as "Changed Number of Threads
			// from 0 to 1." for the first case.
			m_nFileThreads = axConfig.GetConfigValueAsInt("NumberOfFileThreads", 1);
			if (m_nFileThreads < 1 || m_nFileThreads > 100)
			{
				int configured = m_nFileThreads;
				m_nFileThreads = 1;
				log.LogWarningMessage(string.Format("Changed Number of Threads from {0} to {1}.", configured, m_nFileThreads));
			}

			// The same range rule applies, with a fallback of 2; a configured 0 becomes 2.
			m_nItemRoutingThreads = axConfig.GetConfigValueAsInt("NumberOfItemRoutingThreads", 2);
			if (m_nItemRoutingThreads < 1 || m_nItemRoutingThreads > 100)
			{
				int configured = m_nItemRoutingThreads;
				m_nItemRoutingThreads = 2;
				log.LogWarningMessage(string.Format("Changed Number of Item Routing Threads from {0} to {1}.", configured, m_nItemRoutingThreads));
			}

			// Pre-load threads have a lower ceiling of 20, so a configured 25 becomes 3 with a
			// warning.
			m_nPreLoadThreads = axConfig.GetConfigValueAsInt("NumberOfPreLoadFileThreads", 3);
			if (m_nPreLoadThreads < 1 || m_nPreLoadThreads > 20)
			{
				int configured = m_nPreLoadThreads;
				m_nPreLoadThreads = 3;
				log.LogWarningMessage(string.Format("Changed Number of Pre Load Threads from {0} to {1}.", configured, m_nPreLoadThreads));
			}

			// Only a lower bound applies: 0 or a negative value becomes 1, and any larger value is
			// kept.
			m_nStaleMinutes = axConfig.GetConfigValueAsInt("StaleMinutes", 1);
			if (m_nStaleMinutes < 1)
			{
				int configured = m_nStaleMinutes;
				m_nStaleMinutes = 1;
				log.LogWarningMessage(string.Format("Changed Number of Stale Minutes from {0} to {1}.", configured, m_nStaleMinutes));
			}

			// set this as a staic because we need it at some stage where we don't have an instance
			X9Settings.StaleMinutes = m_nStaleMinutes;

			X9Settings.NumberOfSOARetries = axConfig.GetConfigValueAsInt("NumberOfSOARetries", 10);
			X9Settings.WaitBetweenSOARetriesMs = axConfig.GetConfigValueAsInt("WaitBetweenSOARetriesMs", 300);

			X9Settings.BackgroundDelete = axConfig.GetConfigValueAsBool("BackgroundDelete", false);
			X9Settings.BackgroundDeleteBlockSize = axConfig.GetConfigValueAsInt("BackgroundDeleteBlockSize", 1000);
			X9Settings.BackgroundDeleteIdleSeconds = axConfig.GetConfigValueAsInt("BackgroundDeleteIdleSeconds", 60);

			X9Settings.WaitSystemDownMs = axConfig.GetConfigValueAsInt("WaitSystemDownMs", 10000);

			X9Settings.LoadProgressItemInterval = axConfig.GetConfigValueAsInt("LoadProgressItemInterval", 10000);
			X9Settings.LoadProgressReturnItemInterval = axConfig.GetConfigValueAsInt("LoadProgressReturnItemInterval", 100);
			X9Settings.NotifyIfPostingNoteFails = axConfig.GetConfigValueAsBool("NotifyIfPostingNoteFails", true);

			X9Settings.EnableSOA = axConfig.GetConfigValueAsBool("EnableSOA", false);

			X9Settings.CleanupIncomingFiles = axConfig.GetConfigValueAsBool("CleanupIncomingFiles", false);

			// A relative path is taken from the service's folder, as for ConfigDir (Mono starts a program
			// named by a relative path only when it has the execute bit).
			X9Settings.QualifierEXE = axConfig.GetConfigValueAsAbsolutePath("QualifierEXE", @"C:\Program Files\MelsaRia\X9Qualifier\Bin\X9Qualifier.exe");
			// The qualifier's accepted error codes are stored as one space-separated string. This
			// class does not split or check it.
			X9Settings.QualifierGoodErrors = axConfig.GetConfigValue("QualifierGoodErrors", "0 151 156");

			X9Settings.EnableIncomingICLUpdater = axConfig.GetConfigValueAsBool("EnableIncomingICLUpdater", false);
			X9Settings.EnableOutgoingICLUpdater = axConfig.GetConfigValueAsBool("EnableOutgoingICLUpdater", false);
			X9Settings.ICLUpdaterEXE = axConfig.GetConfigValue("ICLUpdaterEXE", "ICLUpdater.exe");
			X9Settings.ICLUpdaterDisplayName = axConfig.GetConfigValue("ICLUpdaterDisplayName", "ICL Updater");

			X9Settings.AccountTranslationFile = axConfig.GetConfigValue("AccountTranslationFile", "AccountXREFTable.csv");

			X9Settings.MinutesToHoldItemReservation = axConfig.GetConfigValueAsInt("MinutesToHoldItemReservation", 90);

			// EnableFIPS 
			// true = normal MD5/SHA256 Hash Types
			// false = HashType otherimplementation
			if (! axConfig.GetConfigValueAsBool("EnableFIPS", true))
			{
				X9Settings.HashType = Hash.HashType.SHA256;
			}

			// These copies depend on the duplicate flags derived above and on
			// X9Archive.SystemArchiveDir, so they must stay after those assignments.
			m_LoadOptions.AllowDuplicateFiles = m_bInboundX937SkipDuplicateFiles;
			m_LoadOptions.CheckForDuplicateImages = m_bInboundX937CheckDuplicateImages;
			m_LoadOptions.CheckForDuplicateMicr = m_bInboundX937CheckDuplicateMicr;
			m_LoadOptions.CheckForDuplicateSeqNums = m_bInboundX937CheckDuplicateSeqNums;
			m_LoadOptions.FinalFileRestingDirectory = X9Archive.SystemArchiveDir;
			m_LoadOptions.WorkFolder = m_strInboundX937WorkDir;
			m_LoadOptions.CheckForDuplicateItems = axConfig.GetConfigValueAsBool("CheckForDuplicateItems", false);
			m_LoadOptions.AutoGenerateSeqNums = axConfig.GetConfigValueAsBool("AutoGenerateSeqNums", false);
			m_LoadOptions.SeqNumFormat = axConfig.GetConfigValue("SeqNumFormat", "YYMMDDCCCCCCCCC");
			m_LoadOptions.AutoInsert28Records = axConfig.GetConfigValueAsBool("AutoInsert28Record", false);
			// Copied to X9Settings.MatchRoutingNum right away. SetupIclFormats also uses it as
			// X9Settings.EndorsingBankRoutingNum when no ICL format is loaded, which is why
			// SetupIclFormats runs after this line.
			m_LoadOptions.EndorsingBankRoutingNum = axConfig.GetConfigValue("EndorsingBankRoutingNum", "123456789");
			X9Settings.MatchRoutingNum = m_LoadOptions.EndorsingBankRoutingNum;
			X9Settings.AutoGenerateSeqNums = m_LoadOptions.AutoGenerateSeqNums;
			m_LoadOptions.EndorsingBankIdentifier = (EEndorsingBankIdentifier)axConfig.GetConfigValueAsInt("EndorsingBankIdentifier", 3);
			m_LoadOptions.RejectFileIfTooManyDuplicates = axConfig.GetConfigValueAsBool("RejectFileIfTooManyDuplicates", false);
			m_LoadOptions.MaxDuplicatesAllowed = axConfig.GetConfigValueAsInt("MaxDuplicatesAllowed", 100);
			m_LoadOptions.MaxReturnDuplicatesAllowed = axConfig.GetConfigValueAsInt("MaxReturnDuplicatesAllowed", 0);
			m_LoadOptions.IfAuxIsNullUseRTandOnUsOnly = axConfig.GetConfigValueAsBool("IfAuxIsNullUseRTandOnUsOnly", false);
			m_LoadOptions.NumberOfRetries = axConfig.GetConfigValueAsInt("NumberOfRetries", 10);
			m_LoadOptions.WaitBetweenRetriesMs = axConfig.GetConfigValueAsInt("WaitBetweenRetriesMs", 1000);
			// ProcessVendors is read again below for ExportOptions, so loading and export share
			// one key and one default of true.
			m_LoadOptions.VendorMode = axConfig.GetConfigValueAsBool("ProcessVendors", true);
			m_LoadOptions.AutoGenForwardFileAfterIngest = axConfig.GetConfigValueAsBool("InboundX937AutoGenForwardFile", true);
			m_LoadOptions.AutoGenReturnFileAfterIngest = axConfig.GetConfigValueAsBool("InboundX937AutoGenReturnFile", true);

			// hafd to set up global first
			// This setting is used to determine how many business days back to search for duplicate items.
			X9Settings.DuplicateBusinessDaysToSearch = axConfig.GetConfigValueAsInt("DuplicateBusinessDaysToSearch", 5);
			// Only the exact, case-sensitive text ResetDaily selects a daily reset. A missing key,
			// or resetdaily in lower case, gives Continuous.
			if (axConfig.GetConfigValue("SeqNumCounterType") == "ResetDaily")
			{
				m_LoadOptions.SeqNumCounterType = ECounterType.ResetDaily;
			}
			else
			{
				m_LoadOptions.SeqNumCounterType = ECounterType.Continuous;
			}

			// PurgeTime defaults to midnight of the day taken from DateTime.Now at load time.
			var midnightToday = DateTime.Now.AtMidnight();

			// Created only when null, so a second load updates the same PurgeOptions object
			// instead of replacing it.
			if (PurgeOptions == null) PurgeOptions = new MelsaRia.X9SQL.Maintain.PurgeOptions();
			PurgeOptions.PurgeTime = axConfig.GetConfigValueAsDateTime("PurgeTime", midnightToday);
			PurgeOptions.DaysToKeepFilesInDatabase = axConfig.GetConfigValueAsInt("PurgeDaysToKeepFilesInDatabase", 500);
			PurgeOptions.DaysToKeepReturnFilesInDatabase = axConfig.GetConfigValueAsInt("PurgeDaysToKeepReturnFilesInDatabase", 1000);
			PurgeOptions.DaysToKeepFilesOnDisk = axConfig.GetConfigValueAsInt("PurgeDaysToKeepFilesOnDisk", 500);
			PurgeOptions.DaysToKeepWorkFilesOnDisk = axConfig.GetConfigValueAsInt("PurgeDaysToKeepWorkFilesOnDisk", 1);
			PurgeOptions.DaysToKeepReturnFilesOnDisk = axConfig.GetConfigValueAsInt("PurgeDaysToKeepReturnFilesOnDisk", 1000);
			PurgeOptions.DaysToKeepExportFilesOnDisk = axConfig.GetConfigValueAsInt("DaysToKeepExportFilesOnDisk", 10);

			// The legacy single key turns log purging on and sets all five log categories to one
			// count. The specific keys below then override each category. With legacy 30 and
			// PurgeDaysToKeepErrorLogsInDatabase set to 90, error logs are kept 90 days and the
			// other categories 30.
			if (!string.IsNullOrEmpty(axConfig.GetConfigValue("PurgeDaysToKeepLogsInDatabase")))
			{
				// older config style sets all variables
				int allDaysToKeep = axConfig.GetConfigValueAsInt("PurgeDaysToKeepLogsInDatabase", 10);

				PurgeOptions.EnableLogPurge = true;
				PurgeOptions.DaysToKeepItemLogs = allDaysToKeep;
				PurgeOptions.DaysToKeepInfoLogs = allDaysToKeep;
				PurgeOptions.DaysToKeepWarningLogs = allDaysToKeep;
				PurgeOptions.DaysToKeepErrorLogs = allDaysToKeep;
				PurgeOptions.DaysToKeepTechyLogs = allDaysToKeep;
			}

			// log settings are optional, they default to above
			PurgeOptions.EnableLogPurge = axConfig.GetConfigValueAsBool("EnableLogPurge", PurgeOptions.EnableLogPurge);
			PurgeOptions.DaysToKeepItemLogs = axConfig.GetConfigValueAsInt("PurgeDaysToKeepItemLogsInDatabase", PurgeOptions.DaysToKeepItemLogs);
			PurgeOptions.DaysToKeepInfoLogs = axConfig.GetConfigValueAsInt("PurgeDaysToKeepInfoLogsInDatabase", PurgeOptions.DaysToKeepInfoLogs);
			PurgeOptions.DaysToKeepWarningLogs = axConfig.GetConfigValueAsInt("PurgeDaysToKeepWarningLogsInDatabase", PurgeOptions.DaysToKeepWarningLogs);
			PurgeOptions.DaysToKeepErrorLogs = axConfig.GetConfigValueAsInt("PurgeDaysToKeepErrorLogsInDatabase", PurgeOptions.DaysToKeepErrorLogs);
			PurgeOptions.DaysToKeepTechyLogs = axConfig.GetConfigValueAsInt("PurgeDaysToKeepTechyLogsInDatabase", PurgeOptions.DaysToKeepTechyLogs);

			// Block size, wait and delete count default to whatever the PurgeOptions object
			// already holds, so a missing key leaves them unchanged.
			PurgeOptions.DeleteLogBlockSize = axConfig.GetConfigValueAsInt("DeleteLogBlockSize", PurgeOptions.DeleteLogBlockSize);
			PurgeOptions.WaitBetweenLogsDeletesMs = axConfig.GetConfigValueAsInt("WaitBetweenLogsDeletesMs", PurgeOptions.WaitBetweenLogsDeletesMs);
			PurgeOptions.NumberOfLogDeletes = axConfig.GetConfigValueAsInt("NumberOfLogDeletes", PurgeOptions.NumberOfLogDeletes);

			// ExportOptions must exist before SetupIclFormats, which writes encoding, byte order,
			// routing and name fields into it.
			if (ExportOptions == null) ExportOptions = new ExportOptions();

			// Set up ICL Formats
			SetupIclFormats(log);

			// Copy ExportOptions to other objects that need them
			ExportOptions.CompletedFolder = m_strOutboundX937ArchiveDir;
			ExportOptions.WorkFolder = m_strOutboundX937WorkDir;
			// this onoe will be used for returns.csv and other stuff like that
			X9Settings.WorkFolder = axConfig.GetConfigValue("GeneralWorkDir", m_strOutboundX937WorkDir);
			// ExportOptions.ProcessVendors and m_LoadOptions.VendorMode both come from the
			// ProcessVendors key with the same default.
			ExportOptions.ProcessVendors = axConfig.GetConfigValueAsBool("ProcessVendors", true);
			ExportOptions.ConvertToECP = axConfig.GetConfigValueAsBool("ExportConvertToECP", false);
			ExportOptions.RemoveDuplicates = axConfig.GetConfigValueAsBool("ExportRemoveDuplicates", false);
			ExportOptions.RemoveReturnedItems = axConfig.GetConfigValueAsBool("ExportRemoveReturnedItems", false);
			ExportOptions.RemoveMarkedForReturnItems = axConfig.GetConfigValueAsBool("ExportRemoveMarkedForReturnItems", false);
			ExportOptions.ECPDestinationFolder = axConfig.GetConfigValue("ExportECPDestinationFolder");
			ExportOptions.ExtractImageFolder = axConfig.GetConfigValue("ExtractImageFolder");
			ExportOptions.ReturnICLDestinationFolder = axConfig.GetConfigValue("ReturnICLDestinationFolder");
			ExportOptions.ExportDestinationFolder = axConfig.GetConfigValue("ExportICLDestinationFolder");
			ExportOptions.ConvertToCsv = m_bConvertToCsv;
			ExportOptions.CsvDestinationFolder = m_strX937CSVDir;
			ExportOptions.ReportTemplatesFolder = axConfig.GetConfigValueAsAbsolutePath("ReportTemplatesFolder", "");

			// Depends on ExportInclearingPostingFile and the posting file type being read earlier
			// in this method.
			ExportOptions.ConvertToPostingFile = X9Settings.ExportInclearingPostingFile;
			ExportOptions.InclearingPostingFileType = X9Settings.InclearingPostingFileType;

			X9Settings.AutoDeposit = axConfig.GetConfigValueAsBool("AutoDeposit", false);
			ExportOptions.DepositFileDestinationFormat = axConfig.GetConfigValueAsInt("DepositFileDestinationFormat", 38);
			ExportOptions.DepositFileRemoveRecords = axConfig.GetConfigValue("DepositFileRemoveRecords", "");

			ExportOptions.CanadianVersion = axConfig.GetConfigValue("CanadianVersion", "BMO");
			ExportOptions.CreditCustomer = axConfig.GetConfigValue("CreditCustomer", string.Empty);
			ExportOptions.CreditAccount = axConfig.GetConfigValue("CreditAccount", string.Empty);
			ExportOptions.CreditAccountCad = axConfig.GetConfigValue("CreditAccountCAD", string.Empty);
			ExportOptions.CreditRouting = axConfig.GetConfigValue("CreditRouting", string.Empty);
			ExportOptions.InstitutionRouting = axConfig.GetConfigValue("InstitutionRouting", string.Empty);
			ExportOptions.InstitutionRoutingCad = axConfig.GetConfigValue("InstitutionRoutingCad", string.Empty);
		}

		/// <summary>
		/// This method is used to make sure all of the required parameters where loaded from the config file.
		/// If any required setting was not loaded this method returns false, otherwise it returns true.
		/// </summary>
		/// <returns>True if all required settings were loaded or False if the service should not continue.</returns>
		public static bool ValidateConfigSettings(DBLogger log)
		{
			// Problems are collected in two lists instead of stopping at the first one, so a
			// single log entry names every missing value and another names every absent directory.
			bool bRet = true;
			StringBuilder sbMissing = new StringBuilder();
			StringBuilder sbDoesNotExist = new StringBuilder();

			// After loading, m_strDBConnection is never null, because GetConfigValue maps a
			// missing key to empty text.
			if (m_strDBConnection == string.Empty)
				sbMissing.AppendLine("  - Database connection string");

			// A small buffer is raised to 4096 rather than reported. This is the only setting this
			// method changes.
			if (m_nInternalBufferSize < 4096) m_nInternalBufferSize = 4096;

			if (m_bInboundX937EnableProcessing)
			{
				ValidateDir("Inbound X937 Watch Directory", m_strInboundX937WatchDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Inbound X937 Work Directory", m_strInboundX937WorkDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Inbound X937 Report Directory", m_strInboundX937ReportDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Inbound X937 Error Directory", m_strInboundX937ErrorDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Inbound X937 Archive Directory", X9Archive.SystemArchiveDir, ref sbMissing, ref sbDoesNotExist);
			}

			// This reads ExportOptions, so LoadConfigSettings must have run first, or this line
			// throws NullReferenceException.
			if (ExportOptions.ConvertToCsv)
			{
				ValidateDir("X937 Csv Directory", m_strX937CSVDir, ref sbMissing, ref sbDoesNotExist);
			}

			if (m_bOutboundX937EnableProcessing)
			{
				// Unknown means the transport key was missing or was neither FILECOPY nor FTP. The
				// send location is checked only when the transport is known.
				if (m_eOutboundX937Transport == TransportMethod.Unknown)
					sbMissing.AppendLine("  - Outbound X937 Transport Method missing");
				else if (m_strOutboundX937SendLocation == string.Empty)
				{
					if (m_eOutboundX937Transport == TransportMethod.FileCopy)
						sbMissing.AppendLine("  - Outbound X937 Send Location missing (it should contain a path to copy the file to)");
					else if (m_eOutboundX937Transport == TransportMethod.FTP)
						sbMissing.AppendLine("  - Outbound X937 Send Location missing (it should contain an FTP connection string)");
				}

				ValidateDir("Outbound X937 Watch Directory", m_strOutboundX937WatchDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Outbound X937 Work Directory", m_strOutboundX937WorkDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Outbound X937 Error Directory", m_strOutboundX937ErrorDir, ref sbMissing, ref sbDoesNotExist);
				ValidateDir("Outbound X937 Archive Directory", m_strOutboundX937ArchiveDir, ref sbMissing, ref sbDoesNotExist);
				// The export ICL destination is required whenever outbound processing is on,
				// whatever the ECP setting.
				ValidateDir("Export ICL Destination Folder", ExportOptions.ExportDestinationFolder, ref sbMissing, ref sbDoesNotExist);

				if (ExportOptions.ConvertToECP)
				{
					ValidateDir("ECP Destination Folder", ExportOptions.ECPDestinationFolder, ref sbMissing, ref sbDoesNotExist);
					ValidateDir("Return ICL Destination Folder", ExportOptions.ReturnICLDestinationFolder, ref sbMissing, ref sbDoesNotExist);
					ValidateDir("Extract Image Folder", ExportOptions.ExtractImageFolder, ref sbMissing, ref sbDoesNotExist);

					// The ten digit-named subfolders are checked only when the folder itself
					// exists. The first absent one adds a single message and ends the loop, so
					// folders 0 to 4 present and 5 absent still give one entry.
					if (System.IO.Directory.Exists(ExportOptions.ExtractImageFolder))
					{
						for (int i = 0; i < 10; i++)
						{
							if (!System.IO.Directory.Exists(String.Format(@"{0}\{1}", ExportOptions.ExtractImageFolder, i)))
							{
								sbDoesNotExist.AppendLine("ExtractImageFolder must have 10 subfolders named 0 to 9");
								break;
							}
						}
					}
				}
			}

			StringBuilder sbExtraCheckNote = new StringBuilder();

			// These notes cover only the file and image duplicate strings. They are logged as a
			// warning and do not change the return value.
			if (m_bInboundX937EnableProcessing)
			{
				if (m_strInboundX937DupFileCheck == string.Empty)
					sbExtraCheckNote.AppendLine("  - Inbound X937 UpdateIsDuplicate file check parameter missing, assuming TRUE");

				if (m_strInboundX937DupImgCheck == string.Empty)
					sbExtraCheckNote.AppendLine("  - Inbound X937 UpdateIsDuplicate image check parameter missing, assuming TRUE");
			}

			if (sbExtraCheckNote.Length > 0)
			{
				log.LogWarningMessage(
					"The following parameters were missing from the config file." +
					"  Processing will occur with the following assumptions:" + Environment.NewLine +
					sbExtraCheckNote.ToString());
			}

			// Any missing value makes the result false after logging the whole list as one error.
			if (sbMissing.Length > 0)
			{
				log.LogErrorMessage(
					"The following parameters were missing from the config file." +
					"  Processing can not continue and the service will be stopped." +
					" Please correct settings in the config file and restart this service." + Environment.NewLine +
					sbMissing.ToString());

				bRet = false;
			}

			// Directories that are set but absent are reported separately, and they also make the
			// result false.
			if (sbDoesNotExist.Length > 0)
			{
				log.LogErrorMessage(
					"The following directories do not exist." +
					"  Processing can not continue and the service will be stopped." +
					" Please create the directories and restart this service." + Environment.NewLine +
					sbDoesNotExist.ToString());

				bRet = false;
			}

			return bRet;
		}

		/// <summary>
		/// A null or empty path goes to the missing list with its label. A path with no directory
		/// behind it goes to the second list with its path, for example "  - Inbound X937 Work
		/// Directory D:\Work".
		/// </summary>
		private static void ValidateDir(string strConfigName, string strDir, ref StringBuilder sbMissing, ref StringBuilder sbDoesNotExist)
		// This method is used to make sure a requested parameter has been loaded and it refers to an 
		// existing directory.
		{
			if (string.IsNullOrEmpty(strDir))
			{
				sbMissing.AppendFormat("  - {0}\n", strConfigName);
			}
			else if (!System.IO.Directory.Exists(strDir))
			{
				sbDoesNotExist.AppendFormat("  - {0} {1}\n", strConfigName, strDir);
			}
		}

		/// <summary>
		/// Chooses where the export file-header values come from. When EnableIclFormatFiles is true
		/// it uses a named ICL format from the format repository; otherwise, or when that load
		/// fails, it uses individual config keys. Errors are logged and not rethrown, so
		/// LoadConfigSettings continues afterwards.
		/// </summary>
		private static void SetupIclFormats(DBLogger log)
		{
			try
			{
				//File format should take precedence
				X9Settings.EnableIclFormatFiles = axConfig.GetConfigValueAsBool("EnableIclFormatFiles", false);
				X9Settings.DefaultIclFormat = axConfig.GetConfigValue("DefaultIclFormat", "Default");

				IclFormat icl = null;
				// icl stays null unless the repository returns a format. That null is what selects
				// the legacy block below.
				if (X9Settings.EnableIclFormatFiles)
				{
					try
					{
						var iclSettings = new IclSettings()
						{
							WorkFolder = X9Settings.WorkFolder,
							ConfigFolder = X9Settings.ConfigDir,
							DefaultIclFormat = X9Settings.DefaultIclFormat,
						};

						IclFormatRepository iclFormatRepository = new IclFormatRepository(iclSettings);
						// A null result is turned into an exception, so the inner catch logs it
						// and icl stays null, which sends control to the legacy block.
						icl = iclFormatRepository.Get(X9Settings.DefaultIclFormat);

						// icl effects the config of other modules too :(
						if (icl != null)
						{
							X9Settings.EndorsingBankRoutingNum = icl.CreatorRouting;
							// Here the format decides both encoding and byte order. The legacy
							// path always uses EBCDIC and reads only the byte order from config.
							ExportOptions.FileEncodingType = icl.IsEbcdic ? FileEncodingType.EBCDIC : FileEncodingType.ASCII;
							ExportOptions.ByteOrderType = icl.IsMotorola ? ByteOrderType.Motorola : ByteOrderType.Intel;
							ExportOptions.DestinationRoutingNum = icl.DestinationRouting;
							X9Settings.DestinationRoutingNum = icl.DestinationRouting;
							ExportOptions.DestinationName = icl.R01F9_DestinationName;
							ExportOptions.OriginRoutingNum = icl.CreatorRouting;
							ExportOptions.OriginName = icl.R01F10_OriginName;
							ExportOptions.IsTestFile = icl.IsTestFile;

							log.LogTechyMessage("Loaded IclFormat " + X9Settings.DefaultIclFormat);
						}
						else
						{
							throw new Exception("No ICL format available.");
						}

					}
					catch (Exception ex)
					{
						log.LogErrorMessage(ex, "Unable to load " + X9Settings.DefaultIclFormat + ". Using icl settings from config file");
					}
				}

				//legacy setting if nothing found
				if (icl == null)
				{
					X9Settings.EndorsingBankRoutingNum = m_LoadOptions.EndorsingBankRoutingNum;
					ExportOptions.FileEncodingType = FileEncodingType.EBCDIC;
					// This is an exact, case-sensitive match. Any other value, including a missing
					// key, gives Intel.
					if (axConfig.GetConfigValue("ByteOrderType") == "Motorola")
						ExportOptions.ByteOrderType = ByteOrderType.Motorola;
					else
						ExportOptions.ByteOrderType = ByteOrderType.Intel;

					ExportOptions.DestinationRoutingNum = axConfig.GetConfigValue("DestinationRoutingNum");
					X9Settings.DestinationRoutingNum = ExportOptions.DestinationRoutingNum;
					ExportOptions.DestinationName = axConfig.GetConfigValue("DestinationName");
					ExportOptions.OriginRoutingNum = axConfig.GetConfigValue("OriginRoutingNum");
					ExportOptions.OriginName = axConfig.GetConfigValue("OriginName");
					ExportOptions.IsTestFile = axConfig.GetConfigValueAsBool("IsTestFile", false);
				}
			}
			catch (Exception ex)
			{
				log.LogErrorMessage(ex, "Error setting up Icl Formats");
			}
		}

		/// <summary>
		/// Reads ConfigurationManager.AppSettings. A missing key becomes empty text, so callers can
		/// compare values and call ToUpper without null checks. A configuration failure is rethrown
		/// as a plain Exception whose message adds the key name; the original exception type is
		/// lost.
		/// </summary>
		private static string GetConfigValue(string strKey)
		// This method is used to read an AppSetting stored in the config file
		{
			string strRet = string.Empty;

			try
			{
				strRet = ConfigurationManager.AppSettings[strKey];
			}
			catch (Exception ex)
			{
				throw new Exception(string.Format("Error accessing config key {0}. {1}", strKey, ex.Message));
			}

			if (strRet == null) strRet = string.Empty;
			return strRet;
		}

		/// <summary>
		/// The match is case-insensitive, so ftp, Ftp and FTP all give FTP. Anything else,
		/// including empty text from a missing key, stays Unknown.
		/// </summary>
		private static TransportMethod DetermineTansportMethod(string strKey)
		// This method is used to convert the outbound transport method string stored in the config file
		// and convert it to a recognized enumeration.
		{
			TransportMethod eRet = TransportMethod.Unknown;

			switch (GetConfigValue(strKey).ToUpper())
			{
				case "FILECOPY":
					eRet = TransportMethod.FileCopy;
					break;
				case "FTP":
					eRet = TransportMethod.FTP;
					break;
			}

			return eRet;
		}




	}
}
