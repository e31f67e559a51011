/*
 * Runs the external qualifier console program named in X9Settings.QualifierEXE on an X9 file and
 * reads its XML results. RunAndLog checks the QOptions paths and calls Run to build the command
 * line and start the program. It treats the run as good when the exit code appears in
 * X9Settings.QualifierGoodErrors. On a good run it counts non-conforming items through
 * GetQualifierResults; on a bad one it decides whether the file may still be loaded. Progress and
 * errors go to a DBLogger with the file-load audit type.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.Properties;
using MelsaRia.X9Lib;
using MelsaRia.X9Lib.X9CriticalError;


namespace MelsaRia.X9SQL
{
    public static class X9Qualifier
    {
        #region Public Methods

        //-------------------------------------------------------------------
        // See if the qualifier returned results
        //-------------------------------------------------------------------
        public static bool GetQualifierResults(string resultsFile, out int numNonConformingItems, out int numItems)
        {
            // Create a logger

            var log = new DBLogger
                {
                    AuditType = EAuditType.FileLoad
                };

            // Returns false only when the file cannot be loaded or read. Missing elements are not
            // an error and leave their count at 0.
            bool retVal = true;
            numNonConformingItems = 0;
            numItems = 0;

            try
            {
                // Load file as XML

                XDocument doc = XDocument.Load(resultsFile);

                // Count the number of nonconforming items

                foreach (XElement el in doc.Descendants(XName.Get("NonConformingItem")))
                {
                    // Every NonConformingItem element at any depth counts once.
                    numNonConformingItems++;
                }

                // Get number of items

                foreach (XElement el in doc.Descendants(XName.Get("FileItems")))
                {
                    // Only the first FileItems element is read.
                    numItems = el.ElementAsInt(0);
                    break;
                }
            }
            catch (Exception ex)
            {
                // Can't read qualifier results. Return failure

                retVal = false;
                log.LogErrorMessage(ex, "Unable to count results from " + resultsFile);
            }

            return retVal;
        }


        /// <summary>
        /// Paths for one qualifier run; ResultsFile is derived from WorkFolder and InputFileName.
        /// </summary>
        public class QOptions
        {
            #region Public Properties

            public string OriginalFileName { get; set; }
            public string InputFileName { get; set; }
            public string OutputFileName { get; set; }
            public string WorkFolder { get; set; }
            public string ResultsFolder { get; set; }
            public string IniFileName { get; set; }

            #endregion

            #region Derived Properties

            /// <summary>
            /// File name part of the input path, e.g. C:\in\batch.x9 gives batch.x9.
            /// </summary>
            public string RootFileName
            {
                get { return Path.GetFileName(InputFileName); }
            }

            /// <summary>
            /// The results file GetQualifierResults reads. For example, WorkFolder C:\work and
            /// input batch.x9 give C:\work\batch.x9.xml.
            /// </summary>
            public string ResultsFile
            {
                get { return Path.Combine(WorkFolder, RootFileName + ".xml"); }
            }
            #endregion
        }


        /// <summary>
        /// Builds "command input output -w workfolder" with optional -r and -i parts, quoting every
        /// path. It then starts the configured executable through ProcessEx and returns its result.
        /// </summary>
        public static MelsaRia.Internal.Extensions.ProcessEx.Result Run(string command, QOptions o)
        {
            var benchmark = new Benchmark();
            var sb        = new StringBuilder();

            // QUALIFIER command sourceFile destFile [-r resultsFile | -i iniFile | 
            //                              -z validationFile | -c checkDigitStyle]

            sb.AppendFormat("{0} {1} {2} -w {3} ", command, QuoteArg(o.InputFileName), QuoteArg(o.OutputFileName), QuoteArg(o.WorkFolder));

            if (!string.IsNullOrEmpty(o.ResultsFolder))
            {
                // Paths are inserted in quotes, so a path containing spaces reaches the tool
                // as a single argument.
                sb.AppendFormat("-r {0} ", QuoteArg(o.ResultsFolder));
            }

            if (!string.IsNullOrEmpty(o.IniFileName))
            {
                sb.AppendFormat("-i {0} ", QuoteArg(o.IniFileName));
            }

            var process = new Process();

            ProcessEx.Result result = ProcessEx.ExecuteConsoleApp(process, X9Settings.QualifierEXE, sb.ToString());

            return result;
        }

        /// <summary>
        /// Wraps a path in double quotes. A null path comes back as null, which AppendFormat writes
        /// as nothing, so that argument disappears. Example: C:\work\ has one trailing backslash
        /// and becomes "C:\work\\".
        /// </summary>
        private static string QuoteArg(string s)
        {
            if (s == null)
            {
                return s;
            }

            // Trailing backslashes are doubled so they do not escape the closing quote.
            int trailing = s.Length - s.TrimEnd('\\').Length;
            return "\"" + s + new string('\\', trailing) + "\"";
        }

        /// <summary>
        /// Returns true when the exit code is listed as good. okToLoad turns false only for a bad
        /// exit code meaning a missing mandatory field or a validation failure; any other bad
        /// outcome leaves it true.
        /// </summary>
        public static bool RunAndLog(string command, QOptions o, out bool okToLoad)
        {
            bool retVal = true;

            // Start Qualifier

            MelsaRia.Internal.Extensions.ProcessEx.Result result   = new MelsaRia.Internal.Extensions.ProcessEx.Result();
            var                                              log      = new DBLogger(StringEx.InsertSpacesBeforeCaps(command));
            // Stays true when an exception is caught below, since only retVal is changed there.
            okToLoad = true; // Assume OK

            try
            {
                log.AuditType     = EAuditType.FileLoad;
                log.ForceTechyInfo = true;
                log.TechyInfo      =
                    string.Format("Command:{4} Input:{0} Output:{1} Results File:{2} Ini:{3}",
                                  o.InputFileName, o.OutputFileName, o.ResultsFile, o.IniFileName, command);

                var benchmark = new Benchmark();

                if (o == null)
                {
                    throw new Exception("Qualifier options not set");
                }

                // Make sure Qualifier IniFile exists, if set

                if (!string.IsNullOrEmpty(o.IniFileName) && !File.Exists(o.IniFileName))
                {
                    // An unset ini file is allowed; one that is set must exist.
                    throw new Exception(o.IniFileName + " does not exist");
                }

                if (string.IsNullOrEmpty(o.OriginalFileName))
                {
                    throw new Exception("Qualifier original file not set");
                }

                if (string.IsNullOrEmpty(o.InputFileName))
                {
                    throw new Exception("Qualifier input file not set");
                }

                if (string.IsNullOrEmpty(o.OutputFileName))
                {
                    throw new Exception("Qualifier output file not set");
                }

                if (!File.Exists(o.InputFileName))
                {
                    throw new Exception(string.Format("Input file {0} does not exist",
                                                      o.InputFileName));
                }

                // The subject uses the original file name rather than the input path, so log
                // entries name the file as it was received.
                log.Subject = string.Format("{0} {1}", StringEx.InsertSpacesBeforeCaps(command),
                                            Path.GetFileName(o.OriginalFileName));
                log.LogInformationMessage(string.Format("Starting {0}...", StringEx.InsertSpacesBeforeCaps(command)));

                result = Run(command, o);
                log.Benchmark = benchmark.Duration;

                // The raw exit code is cast to X9Result for the log and for the okToLoad test.
                var exitResult = (X9Result)result.ExeExitCode;
                // See if exit result indicates error

                retVal = Array.Exists(X9Settings.QualifierGoodErrors.Split(", ".ToCharArray()),
                                      s => s.Equals(result.ExeExitCode.ToString()));

                log.TechyInfo = string.Format("Command:{0} Result:{1} ExitCode:{2}({3}). {3}", command,
                                              result.ResultCode, exitResult, result.ExeExitCode, result.Message);
                log.ForceTechyInfo = true;

                // A results file that cannot be read is logged as an error but does not change
                // retVal.
                if (retVal)
                {
                    int numItems     = -1;
                    int numNonConforming = -1;

                    // Count the number of non-conforming items in results file

                    if (GetQualifierResults(o.ResultsFile, out numNonConforming, out numItems))
                    {
                        log.LogInformationMessage(string.Format("{0} of {1} item(s) were non-conforming for {2}", numNonConforming, numItems,
                                                               StringEx.InsertSpacesBeforeCaps(command)));
                    }
                    else
                    {
                        // Didn't get results, log this
                        log.LogErrorMessage(string.Format("Unable to get results for {0}",
                                                          StringEx.InsertSpacesBeforeCaps(command)));
                    }
                }
                else
                {
                    okToLoad = (exitResult != X9Result.QualifierMandatoryFieldNotFound &&
                                exitResult != X9Result.QualifierValidationFailure);

                    if (result.ExeExitCode != 0 &&
                        result.ResultCode == ProcessEx.EResultCode.Success)
                    {
                        result.ResultCode = ProcessEx.EResultCode.Process;
                    }

                    log.LogErrorMessage(string.Format(
                                            "Error running X9Qualifier {0}. {1}",
                                            StringEx.InsertSpacesBeforeCaps(command), exitResult));
                }
            }
            catch (Exception exQualifier)
            {
                // Failed checks and other exceptions end here: they are logged with the command
                // and the method returns false.
                log.LogErrorMessage(exQualifier,
                                    string.Format("Error running X9Qualifier {0}", command));
                retVal = false;
            }

            return retVal;
        }

        #endregion Public Methods
    }
}
