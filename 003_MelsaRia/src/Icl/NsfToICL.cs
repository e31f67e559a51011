/*
 * Turns an NSF source file into an ICL file by running a chain of passes through the inherited
 * x9Pass object. The passes run in this order: conversion from NSF, header and control fields
 * written through the TOC, optional bundle limiting and record removal, a credit record, then
 * balancing and fields set across every record of a type. After bundle limiting, record removal
 * and the credit pass, Source937 is repointed at the same file name in the current PassDirectory,
 * so each later step reads the newest output. The result is copied to the destination, with an
 * optional empty .EOF companion, and reported through the Notifier.
 */
using System;
using System.IO;
using System.Threading;
using MelsaRia.Tools.Extensions;
using MelsaRia.Tools;
using MelsaRia.X9Lib;
using MelsaRia.Internal.ICL;

namespace MelsaRia.Icl
{
    public class NsfToICL : BaseX9Passes
    {
        /// <summary>
        /// Text of the most recent error or success log entry, starting empty; it becomes the
        /// detail of the failure notification, so that notice carries the last logged reason.
        /// </summary>
        private string _LastLogMessage = "";

        private string _NsfPathSource;
        private string _IclDestination;
        private string _RootWorkFolder;
        private IclFormat _IclFormat;
        private IclSettings _IclSettings;
        /// <summary>
        /// Milliseconds captured by the last UpdateLogMs; each log override copies it to
        /// Log.BenchmarkMs and then resets it to zero, so a message logged without a fresh
        /// measurement reports zero.
        /// </summary>
        private double _LogMs;
        /// <summary>
        /// A new Notifier is built from the settings on every access, so nothing is kept between
        /// notifications.
        /// </summary>
        private Notifier Notifier => new Notifier(_IclSettings);

        /// <summary>
        /// Validate runs last, so construction fails with its exception whenever the format does
        /// not pass.
        /// </summary>
        public NsfToICL(IclFormat format, string nsfPathSource, string iclDestination, IclSettings iclSettings)
            : base(4, iclSettings.WorkFolder, Path.GetFileName(nsfPathSource), true, iclSettings.X9NumberOfRetries, iclSettings.X9WaitBetweenRetriesMs)
        {
            _NsfPathSource = nsfPathSource;
            _IclDestination = iclDestination;
            _RootWorkFolder = iclSettings.WorkFolder;
            _IclFormat = format;
            _IclSettings = iclSettings;

            // Log is required because CreateICLFile reports every step through it, and the
            // notifications at its end depend on the messages it stores.
            if (_IclSettings == null)
            {
                throw new Exception("IclSettings is not set");
            }

            if (_IclSettings.Log == null)
            {
                throw new Exception("Log in IclSettings is not set");
            }

            //
            // Will throw an exception if there is a problem

            _IclFormat.Validate();
        }
        /// <summary>
        /// Returns Ok only when the finished file reached the destination. Any exception raised
        /// during the passes or copies is caught and turned into ERR_V_X9OUTPUT, so the caller gets
        /// a result rather than an exception.
        /// </summary>
        public X9Result CreateICLFile()
        {
            X9Result result = X9Result.Ok;
            // Tags log lines with both file names, e.g. "(NSF:in.nsf ICL:out.icl)"; techy starts
            // as this key and gains detail later.
            LogKey = "(NSF:" + Path.GetFileName(_NsfPathSource) + " ICL:" + Path.GetFileName(_IclDestination) + ")";
            string techy = LogKey;

            // Declared outside the try so the notification at the end can name the destination
            // even after a failure.
            string iclDestination = _IclDestination;
            try
            {
                Benchmark benchOverall = new Benchmark();
                Benchmark bench = new Benchmark();
                string destinationRouting = _IclFormat.DestinationRouting;
                string creatorRouting = _IclFormat.CreatorRouting;
                // Used later to derive the .EOF names; it is empty when the destination has no
                // extension, which turns EOF creation off.
                string fileExtension = Path.GetExtension(_IclDestination);


                bench.Start();
                StartPass(NextPass, "");

                //
                // Convert from NSF and set Balancing Methods and Totals

                for (int i = 0; i < _IclSettings.FileNumberOfRetries; i++)
                {
                    // Retries only on ERR_A_FILE or ERR_B_FILE, sleeping FileWaitBetweenRetriesMs
                    // each time; any other result, good or bad, leaves the loop at once. With
                    // three retries that all hit access errors, the last error survives the loop
                    // and reaches HandleResult. With FileNumberOfRetries at zero the loop never
                    // runs and result stays Ok.
                    result = x9Pass.ConvertFromNsf(_NsfPathSource, destinationRouting, creatorRouting, "", false, _IclFormat.EncodingAsEnum, _IclFormat.ByteOrderAsEnum);

                    if ((result == X9Result.ERR_A_FILE || result == X9Result.ERR_B_FILE))
                    {
                        //
                        // Access is denied

                        _IclSettings.Log.LogWarningMessage("A file access error occurred. Retrying converting from nsf file. " + LogKey);
                        Thread.Sleep(_IclSettings.FileWaitBetweenRetriesMs);
                    }
                    else
                    {
                        //
                        // All OK, escape from loop

                        break;
                    }
                }

                UpdateLogMs(bench);
                HandleResult(result, "Error converting from nsf file", "Converted from NSF", $"Pass {Pass} " + LogKey);

                bench.Start();
                EndPass();

                //
                // Set additional fields

                int tocCount;
                nuint pToc;

                // Loads the table of contents of the current Source937; pToc must be released with
                // UnLoadTOC once the field writes are finished.
                result = x9Pass.LoadTOC(Source937, out tocCount, out pToc);
                HandleResult(result, "Error loading TOC. " + LogKey);
                string testFileIndicator = _IclFormat.IsTestFile ? "T" : "P";

                // The test file indicator is "T" for a test file and "P" otherwise. The last argument
                // matches the value's width: 1 here, 18 for the names, 4 for the user field.
                result = SetFieldTOC(tocCount, pToc, 0, 0, 0, 1, 3, 0, testFileIndicator, 1);
                result = SetFieldTOC(tocCount, pToc, 0, 0, 0, 1, 9, 0, _IclFormat.R01F9_DestinationName, 18);
                result = SetFieldTOC(tocCount, pToc, 0, 0, 0, 1, 10, 0, _IclFormat.R01F10_OriginName, 18);
                result = SetFieldTOC(tocCount, pToc, 0, 0, 0, 1, 13, 0, _IclFormat.R01F13_UserField, 4);
                result = SetFieldTOC(tocCount, pToc, 0, 0, 0, 1, 14, 0, _IclFormat.R01F14_CompanionDocVersion, 1);
                result = SetFieldTOC(tocCount, pToc, 1, 0, 0, 10, 11, 1, _IclFormat.R10F11_OriginContactName, 14);
                result = SetFieldTOC(tocCount, pToc, 1, 0, 0, 10, 12, 1, _IclFormat.R10F12_OriginContactPhone, 10);
                result = SetFieldTOC(tocCount, pToc, 1, 0, 0, 10, 13, 1, _IclFormat.R10F13_FedWorkType, 1);
                // pToc must not be used after this release.
                x9Pass.UnLoadTOC(pToc);

                //
                // Limit the total bundles

                if (_IclFormat.BundleLimit > 0)
                {
                    // Runs only for a positive BundleLimit; the pass writes into its own
                    // PassDirectory, so Source937 then moves to the same file name there.
                    StartPass(NextPass, "");
                    x9Pass.VersionDestRecord61 = _IclFormat.DestinationFormat;      // If these options are not already set, a routing directory will be destorted
                    x9Pass.MaxBundleItems = _IclFormat.BundleLimit;
                    result = x9Pass.LimitBundles(Source937, _IclFormat.EncodingAsEnum, _IclFormat.ByteOrderAsEnum, _IclFormat.TifByteOrderAsEnum, false, false);
                    UpdateLogMs(bench);
                    HandleResult(result, $"Error limiting bundles to {_IclFormat.BundleLimit}", $"Limited bundles to {_IclFormat.BundleLimit}", $"Pass {Pass} " + LogKey);
                    Source937 = Path.Combine(PassDirectory, Path.GetFileName(Source937));
                }

                //
                // Remove records

                if (!string.IsNullOrEmpty(_IclFormat.RemoveRecords))
                {
                    // RemoveRecords lists the records to drop, and the pass is skipped when it is
                    // null or empty.
                    StartPass(NextPass, "");
                    result = x9Pass.ConvertFrom937Ex(Source937, X9CharType.unknown, X9ByteOrder.unknown, X9ByteOrder.unknown, false, false, _IclFormat.RemoveRecords, out string removedRecords, out int removedCount);
                    HandleResult(result, "Error deleting 54 records. " + LogKey);
                    UpdateLogMs(bench);
                    HandleResult(result, "Error setting fields and balancing", "Set fields and balanced", $"Pass {Pass} " + LogKey);
                    Source937 = Path.Combine(PassDirectory, Path.GetFileName(Source937));
                    bench.Start();
                }

                // Every option is set on x9Pass before ConvertFrom937, because that call reads
                // them; each boolean totals flag maps to Include or Exclude.
                StartPass(NextPass, "");
                x9Pass.VersionDestRecord61 = _IclFormat.DestinationFormat;
                x9Pass.AddCreditImages = _IclFormat.AddCreditImages ? X9YesNoOrDefault.YesJpeg : X9YesNoOrDefault.No;
                x9Pass.SequenceNumber = _IclFormat.CreditSequence;
                x9Pass.Add26ForCredit = _IclFormat.Add26FromCredit;
                x9Pass.Add28ForCredit = _IclFormat.Add28FromCredit;
                x9Pass.IncludeMicrOnCreditImage = _IclFormat.IncludeMicrOnCreditImage;
                x9Pass.AccountNumber = _IclFormat.CreditAccount;
                x9Pass.UpdateCreditImage = true;
                x9Pass.CreditItemTotalScheme = _IclFormat.IncludeCreditItemInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;
                x9Pass.CreditAmountTotalScheme = _IclFormat.IncludeCreditAmountInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;
                x9Pass.CreditImageTotalScheme = _IclFormat.IncludeCreditImageInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;

                x9Pass.DepositorName = _IclFormat.R01F10_OriginName;
                x9Pass.DepositorRouting = _IclFormat.CreditRouting;
                x9Pass.CreatorRouting = creatorRouting;
                // Done before ConvertFrom937 so the two credit images are in the working folder
                // when the credit record is added.
                CopyCreditImages(_IclSettings.ConfigFolder, "front61.tif", "back61.tif");
                result = x9Pass.ConvertFrom937(Source937, X9CharType.ascii, X9ByteOrder.MSB, X9ByteOrder.Intel, false, false);
                UpdateLogMs(bench);
                HandleResult(result, "Error adding credit record", "Added credit record", $"Pass {Pass} " + LogKey);

                bench.Start();
                EndPass();

                Source937 = Path.Combine(PassDirectory, Path.GetFileName(Source937));   // Source 937 should point to the directory for this pass

                // Set again so Balance uses the same inclusion choices as the credit pass.
                x9Pass.CreditItemTotalScheme = _IclFormat.IncludeCreditItemInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;
                x9Pass.CreditAmountTotalScheme = _IclFormat.IncludeCreditAmountInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;
                x9Pass.CreditImageTotalScheme = _IclFormat.IncludeCreditImageInTotals ? X9TotalingScheme.Include : X9TotalingScheme.Exclude;
                // The file now holds the credit in the destination format, and Balance reads it as its source.
                x9Pass.VersionSourceRecord61 = _IclFormat.DestinationFormat;
                // This result is the one HandleResult and the copy step check; the SetAllFields
                // calls below do not change it.
                result = x9Pass.Balance(Source937);

                if (_IclFormat.BaseFormat == 2)
                {
                    //
                    // Use 1.5, but override with 1.4 for backwards compatibility with old files

                    SetAllFields(61, 10, "3", 1);
                }

                // The last argument is the value width: 9 for routings, 18 for the account, 1 for
                // single flags, and 8 for today's date in YYYYMMDD form.
                SetAllFields(20, 10, _IclFormat.R20F10_ReturnRouting, 9);
                SetAllFields(26, 3, _IclFormat.R26F3_BOFDRouting, 9);
                SetAllFields(26, 6, _IclFormat.R26F6_BOFDAccount, 18);
                SetAllFields(52, 14, "0", 1);
                SetAllFields(90, 7, DateTime.Now.ToYYYYMMDD(), 8);


                UpdateLogMs(bench);
                HandleResult(result, "Error finishing", "Set final fields", "Passes Complete " + LogKey);

                iclDestination = _IclDestination;
                try
                {
                    //
                    // Success indicates we actually created the file, not that it was successful

                    if (IsGoodResult(result) && !string.IsNullOrEmpty(iclDestination))
                    {
                        // Only reached when IsGoodResult accepted the result, so a warning is
                        // reset here and the final notification can report success.
                        result = X9Result.Ok;       // Clean up in case we hit a warning

                        //
                        // Copy the ICL

                        axFile.CopyFileAndRenameWithRetry(Source937, iclDestination, _IclSettings.FileNumberOfRetries, _IclSettings.FileWaitBetweenRetriesMs);

                        //
                        // Create Ex.EOF file

                        if (_IclFormat.CreateEof && !string.IsNullOrEmpty(fileExtension))
                        {
                            // The extension text is replaced with ".EOF", e.g. "out.icl" becomes
                            // "out.EOF", in both the work path and the destination path.
                            string sourceEof = Source937.Replace(fileExtension, ".EOF");
                            string destEof = iclDestination.Replace(fileExtension, ".EOF");

                            try
                            {
                                // The empty marker is written in the work folder and copied like
                                // the ICL; a failure is only logged and does not change result.
                                File.WriteAllText(sourceEof, string.Empty);
                                axFile.CopyFileAndRenameWithRetry(sourceEof, destEof, _IclSettings.FileNumberOfRetries, _IclSettings.FileWaitBetweenRetriesMs);
                            }
                            catch (Exception ex)
                            {
                                //
                                // The EOF file it optional, so keep going

                                techy = ex.DeepMessage() + " " + LogKey;
                                LogErrorMessage("Error writing EOF file. All other processing will continue as usual. " + destEof, techy);
                            }

                            // The success log gets full paths, whether or not the EOF write
                            // failed.
                            techy = $"Full ICL:{iclDestination} EOF:{destEof} {LogKey}";
                        }

                        UpdateLogMs(benchOverall);
                        // The success entry reports the overall duration rather than the last
                        // step's.
                        LogSuccessMessage("Successfully created ICL file.", techy, benchOverall.Duration);
                    }
                    else
                    {
                        UpdateLogMs(benchOverall);
                        LogErrorMessage("Error creating ICL file. " + result.ToString(), techy);
                    }
                }
                catch (Exception ex)
                {
                    // Failures after the passes, such as copying to the destination, are mapped to
                    // a single output error.
                    result = X9Result.ERR_V_X9OUTPUT;
                    UpdateLogMs(benchOverall);
                    LogErrorMessage(ex, "Error creating ICL file", techy);
                }
            }
            catch (Exception ex)
            {
                // This path does not call UpdateLogMs, so the error entry carries whatever
                // duration the last step recorded.
                result = X9Result.ERR_V_X9OUTPUT;
                LogErrorMessage(ex, "Error creating ICL file", techy);
            }

            // Only an exact Ok counts as success; NotifyError passes _LastLogMessage so the notice
            // repeats the last logged reason.
            if (result == X9Result.Ok)
            {
                Notifier.NotifySuccess("Created ICL " + Path.GetFileName(iclDestination), $"Created ICL {iclDestination} for {Path.GetFileName(_NsfPathSource)}");
            }
            else
            {
                Notifier.NotifyError("ICL Failed", $"Error creating ICL {iclDestination} for {_NsfPathSource}", _LastLogMessage);
            }

            return result;
        }

        /// <summary>
        /// Any result other than Ok throws, warnings included, with the result name appended, e.g.
        /// "msg (ERR_A_FILE)".
        /// </summary>
        private static void HandleIfError(X9Result result, string msg)
        {
            if (result != X9Result.Ok)
            {
                throw new Exception($"{msg} ({result.ToString()})");
            }
        }
        /// <summary>
        /// Copies both images into the library's working directory as front61.tif and back61.tif,
        /// overwriting existing copies; a failed copy rethrows the original exception.
        /// </summary>
        private static void CopyCreditRecordImages(IX9Lib x9Lib, string creditFrontImage, string creditBackImage)
        {
            try
            {
                File.Copy(creditFrontImage, $"{x9Lib.WorkingDirectory}\\front61.tif", true);
                File.Copy(creditBackImage, $"{x9Lib.WorkingDirectory}\\back61.tif", true);

            }
            catch (Exception ex)
            {
                string msg = $"Cannot copy credit images to working folder {x9Lib.WorkingDirectory}. Error: {ex.Message}";
                throw;
            }
        }

        /// <summary>
        /// Stops the benchmark and stores its duration for the next log call; bench.Start must run
        /// again before the next step is measured.
        /// </summary>
        private void UpdateLogMs(Benchmark bench)
        {
            bench.Stop();
            _LogMs = bench.DurationMilliseconds;
        }

        /// <summary>
        /// Stores the last message, hands the measured time to the log and then clears it; without
        /// a log it throws with msg instead.
        /// </summary>
        protected override void LogErrorMessage(string msg, string techy)
        {
            if (_IclSettings.Log == null)
            {
                throw new Exception(msg);
            }
            else
            {
                _IclSettings.Log.BenchmarkMs = _LogMs;
                _LastLogMessage = msg + ". " + techy;
                _IclSettings.Log.LogErrorMessage(msg, techy);
                _LogMs = 0;
            }
        }

        /// <summary>
        /// ex.Message is added to _LastLogMessage, but the log gets the exception object alongside
        /// msg and techy.
        /// </summary>
        protected override void LogErrorMessage(Exception ex, string msg, string techy)
        {
            if (_IclSettings.Log == null)
            {
                throw new Exception(msg);
            }
            else
            {
                _IclSettings.Log.BenchmarkMs = _LogMs;
                _LastLogMessage = msg + ". " + techy + " " + ex.Message;
                _IclSettings.Log.LogErrorMessage(ex, msg + ". " + techy);
                _LogMs = 0;
            }
        }

        /// <summary>
        /// The stored and logged text is msg, benchmark and techy joined with ". ", written at
        /// information level.
        /// </summary>
        protected override void LogSuccessMessage(string msg, string techy, string benchmark)
        {
            if (_IclSettings.Log == null)
            {
                throw new Exception(msg);
            }
            else
            {
                _IclSettings.Log.BenchmarkMs = _LogMs;
                _LastLogMessage = msg + ". " + benchmark + ". " + techy;
                _IclSettings.Log.LogInformationMessage(msg + ". " + benchmark + ". " + techy);
                _LogMs = 0;
            }
        }
    }
}
