/*
 * Runs the X9 qualifier console program with a given command and one set of options, and logs the
 * outcome. The public Run validates the options and starts the program through the private Run. It
 * treats the exit code as good when the code appears in X9Settings.QualifierGoodErrors. On a good
 * code, GetResults reads counts from the XML results file. okToLoad is cleared only for the two
 * conformance failure exit codes, so other failures, and exceptions, leave loading allowed.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Text;
using System.Xml.Linq;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9Lib;

namespace MelsaRia.X9SQL.RunApp
{
    public static class X9Qualifier
    {
        /// <summary>
        /// Counts every NonConformingItem element and takes the item total from the first FileItems
        /// element, through ElementAsInt with 0 passed. With no FileItems element, the total stays
        /// 0. A load or parse error is logged and returns false.
        /// </summary>
        static bool GetResults(ref DBLogger log, X9QualifierOptions o, out int numNonConformingItems, out int numItems)
        {
            bool results = true;

            numNonConformingItems = 0;
            numItems = 0;

            try
            { 
                XDocument xDoc = XDocument.Load(o.ResultsFile);
                foreach (XElement nonConforming in xDoc.Descendants("NonConformingItem"))
                {
                    numNonConformingItems += 1;
                }
                foreach (XElement item in xDoc.Descendants("FileItems"))
                {
                    numItems = item.ElementAsInt(0);
                    break;
                }
            }
            catch (Exception e1)
            {
                results = false;
                log.LogErrorMessage(e1, "Unable to count results from " + o.ResultsFile);
            }
            return results;
        }
        static Tools.Extensions.ProcessEx.Result Run(string command, X9QualifierOptions o)
        {
            Tools.Benchmark b = new Tools.Benchmark();

            StringBuilder args = new StringBuilder();

            // Builds the command, the quoted input and output, and -w with the quoted work folder;
            // -r and -i follow only when their values are set.
            args.AppendFormat("{0} \"{1}\" \"{2}\" -w \"{3}\" ",
                       command,
                       o.InputFileName,
                       o.OutputFileName,
                       ICLUpdater.EscapeTrailingBackslashes(o.WorkFolder)
               );

            if (!string.IsNullOrEmpty(o.ResultsFolder))
                args.AppendFormat("-r \"{0}\" ", ICLUpdater.EscapeTrailingBackslashes(o.ResultsFolder));

            if (!string.IsNullOrEmpty(o.IniFileName))
                args.AppendFormat("-i \"{0}\" ", o.IniFileName);

            return ProcessEx.ExecuteConsoleApp(new Process(), X9Settings.QualifierEXE, args.ToString());
        }

        public static bool Run(string command, X9QualifierOptions o, out bool okToLoad)
        {
            bool ok = true;
            Tools.Extensions.ProcessEx.Result result = new Tools.Extensions.ProcessEx.Result();
            DBLogger log = new DBLogger(command.InsertSpacesBeforeCaps());

            log.AuditType = o.AuditType;

            okToLoad = true;

            try
            {
                log.AuditType = EAuditType.FileLoad;
                log.ForceTechyInfo = true;
                log.TechyInfo = string.Format("Command:{0} {1}", command, o.ToString());
                Tools.Benchmark b = new Tools.Benchmark();

                if (o == null)
                    throw new System.Exception("Qualifier options not set");

                o.Validate("Qualifier");

                log.Subject = Path.GetFileName(o.OriginalFileName);
                log.LogInformationMessage(string.Format("Starting {0}...", command.InsertSpacesBeforeCaps()));

                result = Run(command, o);
                log.Benchmark = b.Duration;
                X9Result exitCode = (X9Result)result.ExeExitCode;
                // QualifierGoodErrors is split on commas and spaces, and each part is compared as
                // text with the exit code. For the list 0,4, exit codes 0 and 4 count as good and
                // every other code counts as a failure.
                ok = Array.Exists(X9Settings.QualifierGoodErrors.Split(new char[] { ',', ' ' }), s => { return s.Equals(result.ExeExitCode.ToString()); });
                log.TechyInfo = string.Format("Command:{0} {1}", command, exitCode.ToString());
                log.ForceTechyInfo = true;
                if (ok)
                {
                    // A failure to read the results is logged as an error but leaves ok true, so
                    // the method still returns success.
                    if (GetResults(ref log, o, out int totalNonConformingItems, out int totalItems))
                    {
                        log.LogInformationMessage(string.Format("{0} of {1} item(s) were non-conforming for {2}", totalNonConformingItems, totalItems, command.InsertSpacesBeforeCaps()));
                    }
                    else
                    {
                        log.LogErrorMessage(string.Format("Unable to get results for {0}", command.InsertSpacesBeforeCaps()));
                    }
                }
                else
                {
                    // Loading stays allowed for every failing code except the image and file
                    // conformance failures.
                    okToLoad = (exitCode != X9Result.ImageFailsX9ConformanceRule) && (exitCode != X9Result.FileFailsX9ConformanceRule);
                    if (result.ExeExitCode != 0 && result.ResultCode == Tools.Extensions.ProcessEx.EResultCode.Ok)
                        result.ResultCode = Tools.Extensions.ProcessEx.EResultCode.Failed;
                    log.LogErrorMessage(string.Format("Error running X9Qualifier {0}. {1}", command.InsertSpacesBeforeCaps(), exitCode));
                }
            }
            catch (System.Exception e1)
            {
                log.LogErrorMessage(e1, string.Format("Error running X9Qualifier {0}", command));
                ok = false;
            }
            return ok;
        }
    }
}
