/*
 * Gathers folder paths, retry counts and delays, SMTP notification values and the display time
 * zone as settable properties with defaults. The format folder is not stored but computed from
 * ConfigFolder, so changing ConfigFolder also moves where IclFormatRepository reads and writes
 * format files.
 */
using MelsaRia.Interfaces;
using System;
using System.IO;

namespace MelsaRia.Icl
{
    public class IclSettings
    {
        public string DefaultIclFormat { get; set; } = "Default";

        public string WorkFolder { get; set; } = @"c:\MelsaRia\Work";

        public string LogFolder { get; set; } = @"c:\MelsaRia\Log";
        public string ErrorFolder { get; set; } = @"c:\MelsaRia\Error";

        public string ArchiveFolder { get; set; } = @"c:\MelsaRia\Archive";

        public string ConfigFolder { get; set; } = @"c:\MelsaRia\Config";

        public string IclDataFolder { get; set; } = @"c:\MelsaRia\IclData";
        public string IclDestinationFolder { get; set; } = @"c:\MelsaRia\Icl";
        /// <summary>
        /// A public field rather than a property, with no default, so it stays null until assigned.
        /// </summary>
        public ILogger Log;

        /// <summary>
        /// Count and delay in milliseconds; the names match the X9NumberOfRetries and
        /// X9WaitBetweenRetriesMs parameters of BaseX9Passes.
        /// </summary>
        public int X9NumberOfRetries { get; set; } = 3;
        public int X9WaitBetweenRetriesMs { get; set; } = 100;

        public int FileNumberOfRetries { get; set; } = 5;
        public int FileWaitBetweenRetriesMs { get; set; } = 1000;


		#region Notification
		public bool EnableNotifications { get; set; }
        public string SMTP_Host { get; set; }
        public string SMTP_Username { get; set; }
        public string SMTP_Password { get; set; }
        public string SMTP_From { get; set; }
        public bool SMTP_UseSSL { get; set; } = true;
        public int SMTP_Port { get; set; } = 587;

        public string SMTP_NotifyTo { get; set; }
        public string SMTP_ErrorTo { get; set; }
        public string SMTP_AdminTo { get; set; }
        #endregion

        #region Local and UTC

        public TimeZoneInfo DisplayTimeZone { get; set; } = TimeZoneInfo.Local;


        #endregion
        /// <summary>
        /// Recomputed on every read, so it always follows the current ConfigFolder.
        /// </summary>
        public string IclFormatFolder
        {
            get
            {
                return Path.Combine(ConfigFolder, "IclFormats");
            }
        }
    }
}
