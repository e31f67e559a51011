/*
 * Runs the ICL updater console program on one set of file paths and turns its exit code and output
 * files into log entries. The public Run creates a DBLogger, and the private Run quotes the six
 * paths into a command line and starts the program. On a zero exit code, GetResults reads the
 * exception and report files named by the options. The returned flag is true only when the program
 * exits with success, no exception file appears and the results are read without an exception.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Text;
using System.Xml.Linq;
using MelsaRia.Tools;


using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.RunApp
{
    public class ICLUpdater
    {
        /// <summary>
        /// Returns false when the exception file exists or reading throws; a missing report file is
        /// logged as no changes and does not by itself cause a failure.
        /// </summary>
        static bool GetResults(ref DBLogger log, ICLUpdaterOptions o)
        {
            bool results = true;

            try
            {
                bool hasResults = false;
                if (File.Exists(o.ExceptionFileName))
                {
                    results = false;
                    log.LogErrorMessage("Exceptions found: " + File.ReadAllText(o.ExceptionFileName));
                    hasResults = true;
                }
                if (File.Exists(o.ReportFileName))
                {
                    var lines = File.ReadAllLines(o.ReportFileName);
                    int count = 0;
                    // Each line that starts with Examined counts as one changed item.
                    foreach (string s in lines)
                    {
                        if (s.StartsWith("Examined"))
                            count++;
                    }

                    log.LogInformationMessage(string.Format("{0} items were changed by {1}", count, X9Settings.ICLUpdaterDisplayName));
                    hasResults = true;

                    StringBuilder item = new StringBuilder();

                    // Walks the report from the end and prepends each non-blank line, so an item
                    // is an Examined line plus the lines after it, up to the next Examined line.
                    // For the lines Header, Examined A, x, blank, Examined B, y, this logs
                    // "Examined B y " and then "Examined A x ". Header is left in the builder and
                    // is not logged.
                    for (int i = lines.Length - 1; i >= 0; i--)
                    {
                        var l = lines[i];
                        if (!string.IsNullOrWhiteSpace(l))
                        {
                            item.Insert(0, string.Format("{0} ", l));
                        }
                        if (l.StartsWith("Examined"))
                        {
                            log.LogItemInformationMessage(o.AuditType, item.ToString());
                            item.Clear();
                        }
                    }
                }
                else
                {
                    log.LogInformationMessage(string.Format("No items were changed by {0}", X9Settings.ICLUpdaterDisplayName));
                    hasResults = true;
                }
                if (!hasResults)
                    log.LogInformationMessage(string.Format("{0} ran with no results", X9Settings.ICLUpdaterDisplayName));
            }
            catch (Exception e1)
            {
                results = false;
                log.LogErrorMessage(e1, "Unable to get results for " + X9Settings.ICLUpdaterDisplayName);
            }
            return results;
        }

        /// <summary>
        /// Exit codes of the updater program; a code with no member here still casts, and ToString
        /// prints it as its number.
        /// </summary>
        enum ICLExitCode
        {
            Success = 0,
            Error = -1,
            InputError = 101,
            FileOrDirDoesNotExist = 102,
            ConvertToCsvError = 103,
            ConvertFromCsvError = 104,
            CrossRefFileError = 105,
            UpdateCsvError = 106
        }
        /// <summary>
        /// Doubles a run of trailing backslashes so that, under the usual Windows argument parsing,
        /// the closing quote placed after the value is not read as escaped. For example, C:\work\
        /// becomes C:\work\\. A value with no trailing backslash is returned unchanged, and so are
        /// null and empty.
        /// </summary>
        internal static string EscapeTrailingBackslashes(string s)
        {
            if (string.IsNullOrEmpty(s))
                return s;
            int n = 0;
            while (n < s.Length && s[s.Length - 1 - n] == '\\')
                n++;
            return s + new string('\\', n);
        }

        static Tools.Extensions.ProcessEx.Result Run(ref DBLogger log, string command, ICLUpdaterOptions o)
        {
            StringBuilder args = new StringBuilder();

            // The argument order is fixed: input, output, work folder, account translation file,
            // report file and exception file, each in double quotes.
            args.AppendFormat("\"{0}\" \"{1}\" \"{2}\" \"{3}\" \"{4}\" \"{5}\" ",
                       EscapeTrailingBackslashes(o.InputFileName),
                       EscapeTrailingBackslashes(o.OutputFileName),
                       EscapeTrailingBackslashes(o.WorkFolder),
                       EscapeTrailingBackslashes(o.AccountTranslationFile),
                       EscapeTrailingBackslashes(o.ReportFileName),
                       EscapeTrailingBackslashes(o.ExceptionFileName)
               );

            // Appends the command line to the diagnostic text, which the public Run later prefixes
            // with the exit code and the process result.
            log.TechyInfo += " Args:" + args.ToString();

            return ProcessEx.ExecuteConsoleApp(new Process(), X9Settings.ICLUpdaterEXE, args.ToString());
        }

        public static bool Run(ICLUpdaterOptions o, out bool okToLoad)
        {
            bool ok = true;
            Tools.Extensions.ProcessEx.Result result = new Tools.Extensions.ProcessEx.Result();
            DBLogger log = new DBLogger(X9Settings.ICLUpdaterDisplayName);

            log.AuditType = o.AuditType;

            okToLoad = true;
            string command = X9Settings.ICLUpdaterDisplayName;

            try
            {
                log.ForceTechyInfo = true;
                log.TechyInfo = o.ToString();
                Tools.Benchmark b = new Tools.Benchmark();

                log.Subject = X9Settings.ICLUpdaterDisplayName + " " + Path.GetFileName(o.OriginalFileName);
                log.LogInformationMessage(string.Format("Starting {0}...", command.InsertSpacesBeforeCaps()));

                result = Run(ref log, command, o);
                log.Benchmark = b.Duration;
                // The raw exit code is cast to ICLExitCode so that its name, not just its number,
                // reaches the diagnostic text and the error message.
                ICLExitCode exitCode = (ICLExitCode)result.ExeExitCode;
                ok = (exitCode == ICLExitCode.Success);
                log.TechyInfo = exitCode.ToString() + " " + result.ToString() + " " + log.TechyInfo;
                log.ForceTechyInfo = true;
                if (ok)
                {
                    if (!GetResults(ref log, o))
                    {
                        ok = false;
                    }
                }
                else
                {
                    // Tells an unset or missing executable path apart from a program that ran and
                    // returned a failing code.
                    if (!string.IsNullOrEmpty(X9Settings.ICLUpdaterEXE) && File.Exists(X9Settings.ICLUpdaterEXE))
                        log.LogErrorMessage(string.Format("Error running {0}. {1}.", command.InsertSpacesBeforeCaps(),
                                   exitCode.ToString().InsertSpacesBeforeCaps()));
                    else
                        log.LogErrorMessage(string.Format("Error running {0}. ICLUpdaterEXE file name not found. {1}",
                            command.InsertSpacesBeforeCaps(), X9Settings.ICLUpdaterEXE));
                }
            }
            catch (System.Exception e1)
            {
                log.LogErrorMessage(e1, string.Format("Error running {0}", command));
                ok = false;
            }
            return ok;
        }
    }
}
