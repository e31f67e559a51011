/*
 * Holds system-wide configuration with in-code defaults and overwrites them from stored name/value
 * settings when Load is called. Load reads the system identifier first. DefaultSettings then
 * resets the product-dependent values from the SystemKey built from that identifier. After that,
 * each property is looked up by name in RawSettings, which fetches every stored row once and
 * caches it. Typed Setting overloads check each row's declared data type, convert its text value,
 * and return the caller's default when no row matches. The per-batch-type getters choose between
 * the regular, Hold and Virtual variants of name codes, name formats and edit flags.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models {
  public class SystemSettings {
    #region attributes

    /// <summary>
    /// Starts at 1; Load replaces it with the stored "SystemIdentifier" row or, if none, with the
    /// seed it is given.
    /// </summary>
    public int SystemIdentifier { get; set; } = 1;

    public SystemProduct Product {
      // Built fresh from SystemIdentifier on every read, so it follows any later change to the
      // identifier.
      get {
        var key = new SystemKey { SystemIdentifier = SystemIdentifier };
        return key.Product;
      }
    }

    public bool EnableServiceBroker { get; set; }

    public bool EnableOrbographDirect { get; set; }

    public bool EnableOrbographSimulator { get; set; }

    public bool OrbographOnSameServer { get; set; } = true;

    public string OrbographVersion { get; set; } = "1.6";

    public CurrencyType Currency1 { get; set; }

    public CurrencyType? Currency2 { get; set; }

    public CurrencyType? Currency3 { get; set; }

    public bool EnableTransactions { get; set; } = true;

    public bool EnableAccounting { get; set; } = true;

    public bool EnableSections { get; set; } = true;

    public SectionAccess DefaultSectionAccess { get; set; } = SectionAccess.Isolated;

    public bool EnableDuplicates { get; set; } = true;

    public bool EnableScanner { get; set; }

    public bool EnableBatchControlTotals { get; set; } = true;

    public bool RejectCanadianRTs { get; set; } = true;

    public bool RequireCanadianRTs { get; set; }

    /// <summary>
    /// Hold and Virtual have their own lists; any other batch type falls back to the regular
    /// BatchNameCodes.
    /// </summary>
    public List<string> GetBatchNameCodes(BatchType batchType) {
      switch (batchType) {
        case BatchType.Hold:
          return HoldBatchNameCodes;
        case BatchType.Virtual:
          return VirtualBatchNameCodes;
        default:
          return BatchNameCodes;
      }
    }

    public bool EnableVerifyIsHealthy { get; set; } = true;

    public bool ICLByBatch { get; set; } = true;

    public bool EmailICLReport { get; set; } = true;

    /// <summary>
    /// Load rebuilds these lists by splitting the stored string on commas, so they are empty when
    /// no row exists or its value is empty.
    /// </summary>
    public List<string> VirtualBatchNameCodes { get; set; } = new List<string>();

    public List<string> HoldBatchNameCodes { get; set; } = new List<string>();

    public List<string> BatchNameCodes { get; set; } = new List<string>();

    public string VirtualBatchNameFormat { get; set; } = "Virtual-@ndx-@mmddyyyy-@hhmmtt";

    public string HoldBatchNameFormat { get; set; } = "Hold-@ndx-@mmddyyyy-@hhmmtt";

    public string BatchNameFormat { get; set; } = "Batch-@ndx-@mmddyyyy-@hhmmtt";

    /// <summary>
    /// Same dispatch as GetBatchNameCodes: Hold and Virtual use their own format, and every other
    /// type uses BatchNameFormat.
    /// </summary>
    public string GetBatchNameFormat(BatchType batchType) {
      switch (batchType) {
        case BatchType.Hold:
          return HoldBatchNameFormat;
        case BatchType.Virtual:
          return VirtualBatchNameFormat;
        default:
          return BatchNameFormat;
      }
    }

    public bool EnableBatchNameEdits { get; set; } = true;

    public bool EnableVirtualBatchNameEdits { get; set; } = true;

    public bool EnableHoldBatchNameEdits { get; set; } = true;

    public bool GetEnableBatchNameEdits(BatchType batchType) {
      switch (batchType) {
        case BatchType.Hold:
          return EnableHoldBatchNameEdits;
        case BatchType.Virtual:
          return EnableVirtualBatchNameEdits;
        default:
          return EnableBatchNameEdits;
      }
    }

    /// <summary>
    /// Name-to-value tables used by the CurrencyType and SectionAccess Setting overloads to turn a
    /// stored enum name into its value; they are built once per instance.
    /// </summary>
    private readonly IDictionary<string, int> _currencyDict = EnumHelper.GetAllByName<CurrencyType>();

    private readonly IDictionary<string, int> _sectionAccessDict = EnumHelper.GetAllByName<SectionAccess>();

    public string OrboUrl { get; set; } = "https://verify.service.example/OrboAnyWhere/OrboService.svc";

    public string OrboBindingType { get; set; } = "wsHttpBinding";

    public string OrboSecurityMode { get; set; } = "Transport";

    public string OrboMessageEncoding { get; set; } = "Mtom";

    /// <summary>
    /// Currency1 always comes first, followed by Currency2 and Currency3 when they are non-null;
    /// for example CAD, null, EUR yields [CAD, EUR].
    /// </summary>
    public List<CurrencyType> Currencies {
      get {
        var list = new List<CurrencyType>();
        list.Add(Currency1);
        if (Currency2 != null) {
          list.Add(Currency2.Value);
        }

        if (Currency3 != null) {
          list.Add(Currency3.Value);
        }

        return list;
      }
    }

    /// <summary>
    /// Looks only at Currency2, so Currency3 alone does not make this true.
    /// </summary>
    public bool MultiCurrency {
      get {
        if (Currency2 == null)
          return false;
        return true;
      }
    }

    /// <summary>
    /// Null until RawSettings is first read; after that it holds every stored row for the life of
    /// this instance.
    /// </summary>
    private List<SystemSetting> _rawSettings;

    public List<SystemSetting> RawSettings {
      // On first access this loads all rows from the repository and caches them; later reads reuse
      // the cached list, so rows changed afterwards are not seen by this instance.
      get {
        if (_rawSettings == null) {
          var repo = new SystemSettingsRepository();
          _rawSettings = repo.GetAll();
        }

        return _rawSettings;
      }
    }

    public int OrboWaitBetweenRetiresMs { get; set; } = 1000;

    public bool OrboEnableStaticCredentials { get; set; }

    public bool OrboShowPI { get; set; }

    public int OrboRetries { get; set; }

    public bool EnableLogMonitor { get; set; } = true;

    public int LogMonitorIntervalMinutes { get; set; } = 30;

    public int LogMonitorLookBackMinutes { get; set; } = 60;

    public bool EnableBusinessCalendar { get; set; } = true;

    public bool BusinessDayRequiresUserActivity { get; set; } = true;

    public bool BusinessDayRequiresWeekday { get; set; } = true;

    public bool EnableFrontOnlyChecks { get; set; }

    public override string ToString() {
      // Formats only a subset of the settings; if formatting throws, it falls back to the default
      // object string.
      try {
        return string.Format(
          "SystemIdentifier:{0} EnableServiceBroker:{1} EnableOrobographDirect:{2} OrbographVersion:{3} Currency1:{4} Currency2:{5} RejectCanadianRTs:{6} RequireCanadianRTs:{7}",
          SystemIdentifier, EnableServiceBroker, EnableOrbographDirect, OrbographVersion, Currency1, Currency2,
          RejectCanadianRTs, RequireCanadianRTs);
      } catch {
        return base.ToString();
      }
    }

    #endregion

    #region methods

    public void Load(int systemIdentifierSeed) {
      // Must run first because DefaultSettings and Product both derive from SystemIdentifier; this
      // call also triggers the one-time load of RawSettings.
      SystemIdentifier = Setting("SystemIdentifier", systemIdentifierSeed);
      // Replaces the property initializers with product-specific values, so each following Setting
      // call falls back to those values rather than the initializer defaults.
      DefaultSettings();
      EnableServiceBroker = Setting("EnableServiceBroker", EnableServiceBroker);
      EnableOrbographDirect = Setting("EnableOrbographDirect", EnableOrbographDirect);
      EnableOrbographSimulator = Setting("EnableOrbographSimulator", EnableOrbographSimulator);
      OrbographVersion = Setting("OrbographVersion", OrbographVersion);
      Currency1 = Setting("Currency1", Currency1) ?? CurrencyType.USD;
      Currency2 = Setting("Currency2", Currency2);
      Currency3 = Setting("Currency3", Currency3);
      RejectCanadianRTs = Setting("RejectCanadianRTs", RejectCanadianRTs);
      RequireCanadianRTs = Setting("RequireCanadianRTs", RequireCanadianRTs);
      OrbographOnSameServer = Setting("OrbographOnSameServer", OrbographOnSameServer);
      // These ignore the current list values: with the "" default, a missing or empty row gives an
      // empty list.
      BatchNameCodes = SettingStringList("BatchNameCodes", "");
      VirtualBatchNameCodes = SettingStringList("VirtualBatchNameCodes", "");
      HoldBatchNameCodes = SettingStringList("HoldBatchNameCodes", "");
      BatchNameFormat = Setting("BatchNameFormat", BatchNameFormat);
      VirtualBatchNameFormat = Setting("VirtualBatchNameFormat", VirtualBatchNameFormat);
      HoldBatchNameFormat = Setting("HoldBatchNameFormat", HoldBatchNameFormat);
      EnableBatchNameEdits = Setting("EnableBatchNameEdits", EnableBatchNameEdits);
      EnableVirtualBatchNameEdits = Setting("EnableVirtualBatchNameEdits", EnableVirtualBatchNameEdits);
      EnableHoldBatchNameEdits = Setting("EnableHoldBatchNameEdits", EnableHoldBatchNameEdits);
      ICLByBatch = Setting("ICLByBatch", ICLByBatch);
      EmailICLReport = Setting("EmailICLReport", EmailICLReport);
      EnableTransactions = Setting("EnableTransactions", EnableTransactions);
      EnableAccounting = Setting("EnableAccounting", EnableAccounting);
      EnableSections = Setting("EnableSections", EnableSections);
      EnableDuplicates = Setting("EnableDuplicates", EnableDuplicates);
      EnableBatchControlTotals = Setting("EnableBatchControlTotals", EnableBatchControlTotals);
      // Passes a null default so the fallback can depend on EnableSections, which is loaded just
      // above: Isolated when sections are enabled, Lockout otherwise. This line must stay after
      // the EnableSections line.
      DefaultSectionAccess = Setting("DefaultSectionAccess", (SectionAccess?)null) ?? (EnableSections ? SectionAccess.Isolated : SectionAccess.Lockout);

      OrboUrl = Setting("OrboUrl", OrboUrl);
      OrboEnableStaticCredentials = Setting("OrboEnableStaticCredentials", OrboEnableStaticCredentials);
      OrboShowPI = Setting("OrboShowPI", OrboShowPI);
      OrboBindingType = Setting("OrboBindingType", OrboBindingType);
      OrboSecurityMode = Setting("OrboSecurityMode", OrboSecurityMode);
      OrboMessageEncoding = Setting("OrboMessageEncoding", OrboMessageEncoding);
      OrboRetries = Setting("OrboRetries", OrboRetries);
      OrboWaitBetweenRetiresMs = Setting("OrboWaitBetweenRetiresMs", OrboWaitBetweenRetiresMs);
      EnableLogMonitor = Setting("EnableLogMonitor", EnableLogMonitor);
      LogMonitorIntervalMinutes = Setting("LogMonitorIntervalMinutes", LogMonitorIntervalMinutes);
      LogMonitorLookBackMinutes = Setting("LogMonitorLookBackMinutes", LogMonitorLookBackMinutes);
      EnableVerifyIsHealthy = Setting("EnableVerifyIsHealthy", EnableVerifyIsHealthy);
      // The default here comes from Product rather than the initializer: false for Mobile systems,
      // true for all others.
      EnableBusinessCalendar = Setting("EnableBusinessCalendar", Product != SystemProduct.Mobile);
      BusinessDayRequiresUserActivity = Setting("BusinessDayRequiresUserActivity", BusinessDayRequiresUserActivity);
      BusinessDayRequiresWeekday = Setting("BusinessDayRequiresWeekday", BusinessDayRequiresWeekday);
      EnableFrontOnlyChecks = Setting("EnableFrontOnlyChecks", EnableFrontOnlyChecks);
      EnableScanner = Setting("EnableScanner", EnableScanner);
    }

    /// <summary>
    /// For Mobile products it turns on direct Orbograph with version "1.6". The Mobile2 sub-product
    /// additionally runs Orbograph on the same server, uses CAD then USD, and flips the Canadian
    /// routing rules from rejecting to requiring. Other products get an empty version and USD only.
    /// </summary>
    private void DefaultSettings() {
      var key = new SystemKey {
        SystemIdentifier = SystemIdentifier
      };
      
      EnableOrbographDirect = false;
      OrbographVersion = "";
      OrbographOnSameServer = false;
      if (key.Product == SystemProduct.Mobile) {
        EnableOrbographDirect = true;
        OrbographVersion = "1.6";
      }

      if (key.SubProduct == SystemSubProduct.Mobile2) {
        OrbographOnSameServer = true;
      }

      Currency1 = CurrencyType.USD;
      Currency2 = null;
      Currency3 = null;
      RejectCanadianRTs = true;
      RequireCanadianRTs = false;
      if (key.SubProduct == SystemSubProduct.Mobile2) {
        Currency1 = CurrencyType.CAD;
        Currency2 = CurrencyType.USD;
        RejectCanadianRTs = false;
        RequireCanadianRTs = true;
      }

      // For Mobile these flags invert: ICL reports are emailed, and per-batch ICL, sections,
      // transactions, accounting and duplicates are all off.
      EmailICLReport = key.Product == SystemProduct.Mobile;
      ICLByBatch = key.Product != SystemProduct.Mobile;
      EnableSections = key.Product != SystemProduct.Mobile;
      EnableTransactions = key.Product != SystemProduct.Mobile;
      EnableAccounting = key.Product != SystemProduct.Mobile;
      EnableDuplicates = key.Product != SystemProduct.Mobile;
      // Batch control totals stay on only when the sub-product is not HostedLockbox and the
      // product is not Mobile.
      EnableBatchControlTotals = key.SubProduct != SystemSubProduct.HostedLockbox && key.Product != SystemProduct.Mobile;
      EnableFrontOnlyChecks = false;
    }

    private SystemSetting Setting(string name) {
      // Names are matched with exact string equality. When names repeat, the first matching row
      // wins and the rest are ignored. Returns null when nothing matches.
      var matches = RawSettings.Where(s => s.Name == name).ToList();
      if (matches == null || matches.Count() < 1) {
        return null;
      }

      return matches.First();
    }

    /// <summary>
    /// The row must be typed String or this throws; a stored null value keeps the default.
    /// </summary>
    private string Setting(string name, string defaultValue) {
      string result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.String) {
        throw new Exception($"{raw} is not an integer setting");
      }

      if (raw.Value != null) {
        result = raw.Value;
      }

      return result;
    }

    /// <summary>
    /// The row must be typed Integer. A value that fails conversion is rethrown with the row's
    /// description attached.
    /// </summary>
    private int Setting(string name, int defaultValue) {
      var result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.Integer) {
        throw new Exception($"{raw} is not an integer setting");
      }

      try {
        result = raw.Value.ToInteger();
      } catch (Exception exc) {
        throw new Exception("Unable to get integer setting for " + raw, exc);
      }

      return result;
    }

    /// <summary>
    /// The row must be typed Boolean. The default is also passed to ToBool, and any conversion
    /// exception is wrapped with the row's description.
    /// </summary>
    private bool Setting(string name, bool defaultValue) {
      var result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.Boolean) {
        throw new Exception($"{raw} is not an bool setting");
      }

      try {
        result = raw.Value.ToBool(defaultValue);
      } catch (Exception exc) {
        throw new Exception("Unable to get bool setting for " + raw, exc);
      }

      return result;
    }

    /// <summary>
    /// The row must be typed Decimal; its value is converted with ToDecimalOrNull.
    /// </summary>
    private decimal? Setting(string name, decimal? defaultValue) {
      decimal? result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.Decimal) {
        throw new Exception($"{raw} is not an decimal setting");
      }

      try {
        result = raw.Value.ToDecimalOrNull();
      } catch (Exception exc) {
        throw new Exception("Unable to get decimal setting for " + raw, exc);
      }

      return result;
    }

    /// <summary>
    /// Accepts rows typed either DateTime or Time and converts them with ToDateTimeOrNull.
    /// </summary>
    private DateTime? Setting(string name, DateTime? defaultValue) {
      DateTime? result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.DateTime && raw.Type != SettingDataType.Time) {
        throw new Exception($"{raw} is not an datetime/time setting");
      }

      try {
        result = raw.Value.ToDateTimeOrNull(false);
      } catch (Exception exc) {
        throw new Exception("Unable to get datetime/time setting for " + raw, exc);
      }

      return result;
    }

    /// <summary>
    /// The row must be typed Enum, and a null or empty value keeps the default. A name missing from
    /// _currencyDict makes the dictionary indexer throw KeyNotFoundException, which is rethrown
    /// naming the bad value.
    /// </summary>
    private CurrencyType? Setting(string name, CurrencyType? defaultValue) {
      CurrencyType? result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.Enum) {
        throw new Exception($"{raw} is not an Enum setting");
      }

      if (!string.IsNullOrEmpty(raw.Value)) {
        try {
          result = (CurrencyType)_currencyDict[raw.Value];
        } catch (Exception exc) {
          throw new Exception($"Currency setting value {raw.Value} is invalid. {raw}", exc);
        }
      }

      return result;
    }

    /// <summary>
    /// Works the same way as the currency overload, but resolves the name through
    /// _sectionAccessDict.
    /// </summary>
    private SectionAccess? Setting(string name, SectionAccess? defaultValue) {
      SectionAccess? result = defaultValue;
      var raw = Setting(name);
      if (raw == null)
        return defaultValue;
      if (raw.Type != SettingDataType.Enum) {
        throw new Exception($"{raw} is not an Enum setting");
      }

      if (!string.IsNullOrEmpty(raw.Value)) {
        try {
          result = (SectionAccess)_sectionAccessDict[raw.Value];
        } catch (Exception exc) {
          throw new Exception($"SectionAccess setting value {raw.Value} is invalid. {raw}", exc);
        }
      }

      return result;
    }

    /// <summary>
    /// Splits on commas without trimming, so "A, B" gives ["A", " B"] and "A,,B" keeps an empty
    /// middle entry. Any failure, including a wrong row type, is rethrown with the setting name.
    /// </summary>
    private List<string> SettingStringList(string name, string defaultValue) {
      var returnList = new List<string>();

      try {
        string list = Setting(name, defaultValue);
        if (string.IsNullOrEmpty(list)) {
          return returnList;
        }

        var split = list.Split(',');
        if (split != null && split.Length > 0) {
          returnList = split.ToList();
        }
      } catch (Exception exc) {
        throw new Exception("Unable to parse string list for " + name, exc);
      }

      return returnList;
    }

    #endregion
  }
}
