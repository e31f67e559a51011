/*
 * Gives derived ICL jobs a set of numbered passes, each with its own X9Lib instance working in its
 * own folder under the job's work folder. A derived class calls StartPass for each step; StartPass
 * first runs EndPass, which points Source937 and Source936 at files in the folder of the pass
 * being left, so a step reads what the previous pass wrote. HandleResult turns an X9Lib result
 * into log entries and, unless downgraded to a warning, an exception. The field setters skip empty
 * or over-long values and report X9Lib failures only as warnings.
 */
using System;
using System.IO;
using System.Collections.Generic;

using MelsaRia.Tools;
using MelsaRia.X9Lib;

namespace MelsaRia.Internal.ICL
{
    public abstract class BaseX9Passes
    {
        #region properties
        /// <summary>
        /// The Source paths are set by EndPass; they stay null until a pass has been started and
        /// then left, so during the first started pass Source937 is still null.
        /// </summary>
        protected string PassRootName = null;
        protected string SubRoot = null;
        protected string Source937 = null;
        protected string Source936 = null;
        protected string Source937SubRoot = null;
        protected string Source936SubRoot = null;
        #endregion

        #region constructor
        // Passes:       Number of passes to process, if using StartPass you can pass in any number and create the extras later
        // rootWorkDir   Full path to your job's root work folder.  Each pass will be a subfolder of this folder. 
        // startRootFileName    The base for the names of each step must be unique: e.g.  input.937   It is the root off which all the work iterates: for example input-1.937 is then created from input.937.  The next step would be input-2.937, etc.  Good idea to use a GUID for this.
        protected BaseX9Passes(int passes, string rootWorkDir, string startRootFileName, bool enableLogging, int X9NumberOfRetries = 0, int X9WaitBetweenRetriesMs = 100)
        {
            try
            {
                // Passes must be set before PreparePasses, which loops up to it; with an empty
                // startRootFileName no instances are built, and PreparePasses must be called later
                // before StartPass can succeed.
                Passes = passes;
                EnableLogging = enableLogging;
                if (!string.IsNullOrEmpty(startRootFileName))
                {
                    // A fresh GUID names the pass folders, so each job gets its own set of folders
                    // under rootWorkDir.
                    PreparePasses(rootWorkDir, Guid.NewGuid().ToString(), startRootFileName, X9NumberOfRetries, X9WaitBetweenRetriesMs);
                }

                PassRootName = startRootFileName; // each pass is root-1.ext, root-2.ext, etc.
            }
            catch (Exception ex)
            {
                throw new Exception("Error in BaseX9Passes constructor", ex);
            }
        }
        /// <summary>
        /// Each call appends Passes new instances without clearing the list, so a second call makes
        /// pass numbers beyond Passes valid, pointing at the second set of folders. Folders are
        /// named uniqueId_1 up to uniqueId_N; with Passes 3 and an id of abc they are abc_1, abc_2
        /// and abc_3.
        /// </summary>
        public void PreparePasses(string rootWorkDir, string uniqueId, string startRootFileName, int X9NumberOfRetries = 0, int X9WaitBetweenRetriesMs = 100)
        {
            try
            {
                PassRootName = startRootFileName; // each pass is root-1.ext, root-2.ext, etc.
                for (int x = 1; x <= Passes; x++)
                {
                    IX9Lib x9 = new X9Lib.X9Lib();
                    x9.WorkingDirectory = Path.Combine(rootWorkDir, uniqueId + "_" + x.ToString());
                    x9.EnableLogging = EnableLogging;
                    x9.EnableVerboseLogging = EnableLogging;
                    x9.NumberOfRetries = X9NumberOfRetries;
                    x9.WaitBetweenRetriesMs = X9WaitBetweenRetriesMs;
                    // The folder is created before the instance is listed, so if creation fails
                    // that pass is not added.
                    Directory.CreateDirectory(x9.WorkingDirectory);
                    x9PassList.Add(x9);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error in BaseX9Passes constructor", ex);
            }
        }
        #endregion
        #region protected methods

        protected virtual void LogErrorMessage(string msg, string techy)
        {
        }
        protected virtual void LogErrorMessage(Exception ex, string msg, string techy)
        {
        }
        protected virtual void LogSuccessMessage(string msg, string techy, string benchmark)
        {
        }

        /// <summary>
        /// Success plus the four codes accepted by IsWarningResult count as good; every other
        /// result is a failure.
        /// </summary>
        public static bool IsGoodResult(X9Result result)
        {
            return (result == X9Result.IOP_RESULT_SUCCESS || IsWarningResult(result));
        }
        public static bool IsWarningResult(X9Result result)
        {
            if (result == X9Result.IOP_RESULT_DATA_ERROR ||
                result == X9Result.IOP_RESULT_99_SYNC ||
                result == X9Result.IOP_RESULT_99_INVALID_REC6X ||
                result == X9Result.IOP_RESULT_99_INVALID_REC7X)
            {
                return true;
            }

            return false;
        }

        protected bool IgnoreNonConforming { get; set; } = true;

        protected void HandleResult(X9Result result, string errorMsg, string successMsg = "", string techy = "", string benchmark = "", bool asWarning=false)
        {
            // Bad results are logged in both modes; asWarning only decides whether the method
            // returns or throws afterwards.
            if (!IsGoodResult(result))
            {
                string msg = string.Format("{0} ({1})", errorMsg, result);
                LogErrorMessage(msg, techy);

                // Reading the X9Lib log needs x9Pass set by StartPass; the file is optional and
                // skipped when absent.
                string logFile = Path.Combine(x9Pass.WorkingDirectory, "ax9lib.err");
                if (File.Exists(logFile))
                {
                    // Line breaks become a marker so the whole file goes into a single log entry.
                    string lastLog = File.ReadAllText(logFile).Replace("\n", "**LINEBREAK**");
                    if (asWarning)
                    {
                        LogErrorMessage("X9Lib WARNING see " + logFile, lastLog + " TECHY:" + techy);
                    }
                    else
                    {
                        LogErrorMessage("X9Lib ERROR see " + logFile, lastLog + " TECHY:" + techy);
                    }
                }
                if (asWarning)
                {
                    result = X9Result.IOP_RESULT_SUCCESS;
                    return;
                }
                throw new Exception(msg);

            }
            // Reached only for good results, and only logs when a success message was given.
            if (!string.IsNullOrEmpty(successMsg))
            {
                LogSuccessMessage(successMsg, techy, benchmark);
            }
        }
        protected void HandleResultAsWarning(X9Result result, string errorMsg, string successMsg = "", string techy = "", string benchmark = "")
        {
            HandleResult(result, errorMsg, successMsg, techy, benchmark,true);
        }
        #endregion

        #region internal properties

        /// <summary>
        /// The default 5 is replaced by the constructor's value. NextPass counts StartPass calls
        /// from 1 and does not decide which pass is selected.
        /// </summary>
        protected int Passes = 5;
        protected int NextPass = 1;

        protected string LogKey = "";
        protected bool EnableLogging;


        #endregion

        #region Pass Related

        protected string PassDirectory { get { return x9Pass == null ? "" : x9Pass.WorkingDirectory; } }

        /// <summary>
        /// Index 0 holds pass 1; StartPass subtracts one from the pass number.
        /// </summary>
        List<IX9Lib> x9PassList = new List<IX9Lib>();

        protected IX9Lib x9Pass = null;


        protected int Pass;
        #endregion
        /// <summary>
        /// Accepts 1 up to the number of prepared instances and throws otherwise, so with three
        /// prepared passes StartPass(4) fails. EndPass runs before switching, so the Source paths
        /// point into the previous pass's folder; the record 61 version values are set again on
        /// every start.
        /// </summary>
        protected void StartPass(int pass, string subRoot = "")
        {
            if (pass < 1) { throw new Exception("Pass must be 1 or greater"); }
            if (pass > x9PassList.Count) { throw new Exception(string.Format("Pass {0} is not in range {1}", pass, x9PassList.Count)); }

            EndPass();

            this.Pass = pass;
            SubRoot = subRoot;
            x9Pass = x9PassList[pass - 1];
            x9Pass.VersionSourceRecord61 = 1;
            x9Pass.VersionDestRecord61 = 0;
            NextPass = NextPass + 1;
        }
        /// <summary>
        /// Does nothing before the first pass. The SubRoot paths use the SubRoot still current,
        /// which StartPass changes only after this call, so they carry the previous pass's
        /// sub-root.
        /// </summary>
        protected void EndPass()
        {
            if (x9Pass != null)
            {
                Source937 = Path.Combine(x9Pass.WorkingDirectory, PassRootName + ".937");
                Source936 = Path.Combine(x9Pass.WorkingDirectory, PassRootName + ".936");
                Source937SubRoot = Path.Combine(x9Pass.WorkingDirectory, SubRoot + ".937");
                Source936SubRoot = Path.Combine(x9Pass.WorkingDirectory, SubRoot + ".936");
            }

        }

        #region allready built methods

        /// <summary>
        /// Hands the front and rear image paths from configFolder to axFile.CopyFile with the
        /// current pass folder; any exception is logged, not rethrown, so later steps run on
        /// without stopping.
        /// </summary>
        protected void CopyCreditImages(string configFolder, string front61 = "front61.tif", string rear61 = "back61.tif")
        {
            string frontTiff = Path.Combine(configFolder, front61);
            string backTiff = Path.Combine(configFolder, rear61);
            try
            {
                axFile.CopyFile(frontTiff, PassDirectory);
                axFile.CopyFile(backTiff, PassDirectory);

            }
            catch (Exception ex)
            {
                LogErrorMessage(ex, "Error copying front and/or rear images to work folder", $"Front:{frontTiff} Rear:{backTiff}");
            }
        }
        /// <summary>
        /// An empty value is skipped without a log entry; an over-long one is logged and skipped,
        /// so processing continues with that field left as it was.
        /// </summary>
        protected bool OkToSetField(string value, int maxLength, string context)
        {
            if (string.IsNullOrEmpty(value)) { return false; }
            if (value.Length > maxLength)
            {
                 LogErrorMessage($"Length of {value} is longer than {maxLength}.  {context} will not be updated, but ICL processing will continue. ", LogKey);
                 return false; 
            }
            return true;
        }
        /// <summary>
        /// Returns success without calling X9Lib when the value is skipped. Otherwise it writes to
        /// Source937, the file from the previous pass, and a failure is only logged as a warning,
        /// so the caller must check the returned result itself.
        /// </summary>
        protected X9Result SetFieldTOC(int tocCount,
          System.UIntPtr ptrToc, Int32 cashLetter, Int32 bundle,
          Int32 item, Int32 record, Int32 field, Int32 occurrence,
          string data, int maxLength)
        {
            X9Result result = X9Result.IOP_RESULT_SUCCESS;
            string context = $"R{record}F{field}";
            if (OkToSetField(data, maxLength, context))
            {
                result = x9Pass.SetFieldTOC(tocCount, ptrToc, this.Source937, cashLetter, bundle, item, record, field, occurrence, data);
                this.HandleResultAsWarning(result, "Unable to set " + context + " with " + data + ". " + this.LogKey);
            }
            return result;
        }
        /// <summary>
        /// Same skip and warning rules as SetFieldTOC, but called without table-of-contents
        /// positions, only record and field.
        /// </summary>
        protected X9Result SetAllFields(Int32 record, Int32 field, string data, int maxLength)
        {
            X9Result result = X9Result.IOP_RESULT_SUCCESS;
            string context = $"R{record}F{field}";
            if (OkToSetField(data, maxLength, context))
            {
                result = x9Pass.SetAllFields(this.Source937, record, field, data);
                this.HandleResultAsWarning(result, "Unable to set " + context + " with " + data + ". " + this.LogKey);
            }
            return result;
        }
        #endregion
    }
}
