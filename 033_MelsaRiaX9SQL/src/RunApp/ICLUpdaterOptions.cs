/*
 * Options for the ICL updater run. They add the account translation file and derive the report and
 * exception file names in X9Settings.WorkFolder, not in the options' own WorkFolder.
 */
using System.IO;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.RunApp
{
    public class ICLUpdaterOptions : BaseRunAppOptions
    {
        public string AccountTranslationFile { get; set; }
        public string ExceptionFileName { get { return Path.Combine(X9Settings.WorkFolder,"ICLUpdater_"+DateTimeStamp+".err"); } }
        public string ReportFileName { get { return Path.Combine(X9Settings.WorkFolder, "ICLUpdater_" + DateTimeStamp + ".rpt"); } }

        /// <summary>
        /// Set once when the instance is created, so ExceptionFileName and ReportFileName give the
        /// same paths on every read. The updater and GetResults therefore use the same two files.
        /// </summary>
        protected string DateTimeStamp = DateTimeEx.ToYYYYMMDD_HHMM_TimeTicks(System.DateTime.Now);

        public ICLUpdaterOptions() : base() { }
        public ICLUpdaterOptions(BaseRunAppOptions o) : base(o) { }

        protected override void OnValidate(string topic)
        {
            if (string.IsNullOrEmpty(AccountTranslationFile))
                throw new System.Exception(topic+" account translation file not set");
        }
        protected override string OnFormatOptions()
        {
            return string.Format("AccountTranslationFile:{0} ExceptionFileName:{1} ReportFileName:{2} Exe:{3}", AccountTranslationFile, ExceptionFileName, ReportFileName, X9Settings.ICLUpdaterEXE);
        }
    }
}
