/*
 * Holds three user-scoped string settings: the X9.37 file to print, the work folder and the output
 * file. Each is read and written through the settings base indexer under its property's name.
 * Every caller of Default shares one instance.
 */
namespace Snippets
{
    /// <summary>
    /// The snippets' settings: the X9.37 file to print, the work folder and the output file.
    /// User-scoped, so a caller can change them before printing.
    /// </summary>
    public sealed class Settings1 : global::System.Configuration.ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the instance so that access to its settings is thread-safe.
        /// </summary>
        private static Settings1 defaultInstance = (Settings1)global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings1());

        public static Settings1 Default
        {
            get { return defaultInstance; }
        }

        [global::System.Configuration.UserScopedSetting()]
        [global::System.Configuration.DefaultSettingValue(@"c:\temp\1Item.937")]
        public string IclFilename
        {
            // The indexer key is the property's name. Renaming one without the other makes the
            // lookup fail.
            get { return (string)this["IclFilename"]; }
            set { this["IclFilename"] = value; }
        }

        [global::System.Configuration.UserScopedSetting()]
        [global::System.Configuration.DefaultSettingValue(@"c:\work")]
        public string WorkDirectory
        {
            get { return (string)this["WorkDirectory"]; }
            set { this["WorkDirectory"] = value; }
        }

        [global::System.Configuration.UserScopedSetting()]
        [global::System.Configuration.DefaultSettingValue(@"c:\temp\1Item.pdf")]
        public string OutputFilename
        {
            get { return (string)this["OutputFilename"]; }
            set { this["OutputFilename"] = value; }
        }
    }
}
