/*
 * Holds the file paths and audit type shared by the external tool runs, with a validation routine
 * and a log-friendly text form. Validate checks the shared fields and then calls the subclass hook
 * OnValidate. ToString likewise appends the subclass text from OnFormatOptions.
 */
namespace MelsaRia.X9SQL.RunApp
{
    public abstract class BaseRunAppOptions
    {
        public string OriginalFileName { get; set; }
        public string InputFileName { get; set; }
        public string OutputFileName { get; set; }
        public string WorkFolder { get; set; }
        public EAuditType AuditType { get; set; }
        /// <summary>
        /// The file name part of InputFileName without its folder, so D:\in\cash.x9 gives cash.x9;
        /// it is null when InputFileName is null.
        /// </summary>
        public string RootFileName { get { return System.IO.Path.GetFileName(InputFileName); } }


        public BaseRunAppOptions()
        {
            AuditType = EAuditType.FileLoad;
        }
        /// <summary>
        /// Copies the five shared settings only, so any field a subclass adds keeps its default.
        /// </summary>
        public BaseRunAppOptions(BaseRunAppOptions o)
        {
            AuditType = o.AuditType;
            OriginalFileName = o.OriginalFileName;
            InputFileName = o.InputFileName;
            OutputFileName = o.OutputFileName;
            WorkFolder = o.WorkFolder;
        }

        protected abstract void OnValidate(string topic);
        protected abstract string OnFormatOptions();

        /// <summary>
        /// Throws on the first failure: the three names are checked for null or empty before the
        /// input file is looked up on disk, and OnValidate runs only if all of those pass.
        /// </summary>
        public void Validate(string topic)
        {
            if (string.IsNullOrEmpty(OriginalFileName))
                throw new System.Exception(topic + " original file not set");

            if (string.IsNullOrEmpty(InputFileName))
                throw new System.Exception(topic + " input file not set");

            if (string.IsNullOrEmpty(OutputFileName))
                throw new System.Exception(topic + " output file not set");

            if (!System.IO.File.Exists(InputFileName))
                throw new System.Exception(string.Format("Input file {0} does not exist for {1}",InputFileName,topic));

            OnValidate(topic);
        }

        public override string ToString()
        {
            return string.Format("Input:{0} Output:{1} {2}", InputFileName, OutputFileName,OnFormatOptions());
        }
    }
}
