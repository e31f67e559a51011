using System;
using System.Configuration;
using System.Globalization;
using System.IO;

namespace MelsaRia.Tools
{
    /// <summary>
    /// Reads and writes the appSettings of the program's config file.
    /// </summary>
    public static class axConfig
    {
        /// <summary>
        /// A missing key and an empty value both give an empty string.
        /// </summary>
        public static string GetConfigValue(string key)
        {
            return ConfigurationManager.AppSettings[key] ?? string.Empty;
        }

        /// <summary>
        /// A missing key and an empty value both give the default.
        /// </summary>
        public static string GetConfigValue(string key, string defaultValue)
        {
            var value = GetConfigValue(key);
            return value.Length == 0 ? defaultValue : value;
        }

        /// <summary>
        /// "true" in any case is true, any other value false; the default when the key is missing or empty.
        /// </summary>
        public static bool GetConfigValueAsBool(string key, bool defaultValue)
        {
            var value = GetConfigValue(key);
            return value.Length == 0 ? defaultValue : value.Trim().Equals("TRUE", StringComparison.OrdinalIgnoreCase);
        }

        public static int GetConfigValueAsInt(string key, int defaultValue)
        {
            int result;
            return int.TryParse(GetConfigValue(key), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        public static decimal GetConfigValueAsDecimal(string key, decimal defaultValue)
        {
            decimal result;
            return decimal.TryParse(GetConfigValue(key), NumberStyles.Number, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        /// <summary>
        /// A date, a date and time, or a time of day such as "23:00" (which gives that time today).
        /// </summary>
        public static DateTime GetConfigValueAsDateTime(string key, DateTime defaultValue)
        {
            DateTime result;
            return DateTime.TryParse(GetConfigValue(key), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out result) ? result : defaultValue;
        }

        /// <summary>
        /// A relative path is taken from the program's folder. An empty value stays empty.
        /// </summary>
        public static string GetConfigValueAsAbsolutePath(string key, string defaultValue)
        {
            var value = GetConfigValue(key, defaultValue);
            if (string.IsNullOrEmpty(value) || Path.IsPathRooted(value))
                return value;
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, value));
        }

        /// <summary>
        /// Sets the key in the config file, adding it when missing, and reloads appSettings.
        /// </summary>
        public static void SaveOrAddAppSetting(string key, string value)
        {
            var config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            var settings = config.AppSettings.Settings;
            if (settings[key] == null)
                settings.Add(key, value);
            else
                settings[key].Value = value;
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
        }
    }
}
