/*
 * Qualifier options: an optional results folder and ini file, plus the results XML path that
 * GetResults reads.
 */
using System.IO;
using MelsaRia.Tools.Extensions;

namespace MelsaRia.X9SQL.RunApp
{
    public class X9QualifierOptions : BaseRunAppOptions
    {
        public string ResultsFolder { get; set; }
        public string IniFileName { get; set; }
        /// <summary>
        /// The work folder plus the input file name with .xml added, so cash.x9 becomes
        /// cash.x9.xml.
        /// </summary>
        public string ResultsFile { get { return Path.Combine(WorkFolder, RootFileName+".xml"); } }

        public X9QualifierOptions() : base() { }

        /// <summary>
        /// An unset ini file is allowed, but a set one must exist.
        /// </summary>
        protected override void OnValidate(string topic)
        {
            if (!string.IsNullOrEmpty(IniFileName) && !File.Exists(IniFileName))
                throw new System.Exception(IniFileName + " does not exist");
        }
        protected override string OnFormatOptions()
        {
            return string.Format("Results File:{0} Ini:{1}", ResultsFile, IniFileName);
        }
    }
}
