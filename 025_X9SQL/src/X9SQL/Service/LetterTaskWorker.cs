/*
 * Takes one letter task from the database queue per DoWork call and carries it out. A
 * redeposit-file task drives an X9Export with fixed redeposit settings. A notification-letters
 * task prepares letters, prints them, or both, through X9Letters, and adds a report when letters
 * were prepared without a specific file. Database-busy errors make the whole task run again after
 * a pause; every other error is only logged by the outer catch.
 */
using System;
using System.Xml.Linq;

using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Tasks;

namespace X9SQL.Service
{
    public class LetterTaskWorker : BaseThreadWorker
    {
        public ExportOptions ExportOptions { get; set; }
        public int NumberOfRetries { get; set; }
        public int WaitBetweenRetriesMs { get; set; }

        public LetterTaskWorker()
        {
            // With these defaults a task that keeps hitting a busy database gets 10 attempts and 9
            // waits of 10000 ms, about 90 seconds of sleep, before the error is logged.
            // ExportOptions is left unset here; each attempt builds its options from whatever
            // value it holds.
            DBConnection = ServiceSettings.m_strDBConnection;
            NumberOfRetries = 10;
            WaitBetweenRetriesMs = 10000;
        }

        protected override bool DoIdleWork()
        {
            return true;
        }

        #region IThreadWorker Members

        protected override bool DoWork()
        {
            // retVal is never changed below, so DoWork returns false on every path, including
            // after a task was carried out.
            bool retVal = false;

            try
            {
                // Both checks run before TaskReceive, so no task is taken off the queue while
                // maintenance runs or the service is stopping.
                if (X9Maintain.IsDoingMaintenance())
                {
                    return false;
                }

                if (X9Settings.Stopping)
                {
                    return false;
                }

                // The task is received once, outside the loop. A retry reruns the whole switch on
                // this same XElement, including any preparation or printing it already began. If
                // NumberOfRetries is zero or less, the loop never runs and the received task is
                // not carried out.
                XElement xTask = X9TaskQueue.TaskReceive(DBConnection, EQueueType.LetterTask);

                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {
                        // Checked again on each attempt, so a stop request that arrives during a
                        // retry pause ends the work and leaves the received task unfinished.
                        if (X9Settings.Stopping)
                        {
                            return false;
                        }

                        // A new options object is made on every attempt, so values the switch set
                        // on the previous attempt's object do not carry over.
                        var options = new ExportOptions(ExportOptions);

                        if (xTask != null)
                        {
                            m_Log.FileID = BaseTask.GetFileID(xTask);

                            options.GeneratingReturn = false;
                            // The spaced text is used only in the log line. The switch below
                            // compares the raw task type, and a type matching neither case does
                            // nothing before the loop ends.
                            var taskType = X9TaskQueue.GetTaskType(xTask).InsertSpacesBeforeCaps().Replace("ICLFile", "ICL File");
                            m_Log.LogInformationMessage(string.Format("Received {0}", taskType));

                            switch (X9TaskQueue.GetTaskType(xTask))
                            {
                                case "GenerateRedepositFile":
                                    var redepositTask = new RedepositTask
                                    {
                                        XmlTask = xTask
                                    };
                                    var x9Export = new X9Export(DBConnection);
                                    options.InsertEndorsement = false;
                                    options.InsertBOFD = true;
                                    options.ExportDestinationFolder = ServiceSettings.RedepositDestinationFolder;
                                    options.ReturnICLDestinationFolder = ServiceSettings.RedepositDestinationFolder;
                                    options.FileEncodingType = FileEncodingType.ASCII;
                                    options.ByteOrderType = ByteOrderType.Motorola;
                                    options.MaxRedepositsPerFile = ServiceSettings.MaxRedepositsPerFile;
                                    options.MaxLinesPerPage = ServiceSettings.MaxLinesPerPage;
                                    options.DaysAgo = redepositTask.DaysAgo;
                                    x9Export.GenerateRedepositFile(options);
                                    break;

                                case "GenerateNotificationLetters":
                                    // Midnight is captured before preparation starts, so the
                                    // report step can tell whether the run crossed midnight.
                                    var beginDateTimeVerifying = DateTimeEx.TodayAtMidnight();
                                    var letterGenTask = new GramTask()
                                    {
                                        XmlTask = xTask,
                                    };
                                    var x9Letters = new X9Letters(DBConnection);
                                    var reportExport = new X9Export(DBConnection);
                                    options.DaysAgo = letterGenTask.DaysAgo;
                                    options.ConvertToCsv = false;
                                    options.ConvertToECP = false;

                                    // A FileID of -1 means the task names no file. In that case
                                    // queueId is null, and the letter-generation report is also
                                    // produced after preparation. returnId is always null here.
                                    var queueId = (letterGenTask.FileID != -1) ? letterGenTask.FileID : (long?)null;
                                    long? returnId = null;

                                    if (letterGenTask.PrepareLetters)
                                    {
                                        x9Letters.PrepareLetters(options, letterGenTask.Redo, letterGenTask.LettersToProcess, queueId, returnId);

                                        if (queueId == null)
                                        {
                                            options.ExportDestinationFolder = ServiceSettings.ReportDestinationFolder;
                                            options.MaxLinesPerPage = ServiceSettings.MaxLinesPerPage;
                                            if (options.DaysAgo == 0)
                                            {
                                                // This applies only when the task asked for today
                                                // (DaysAgo 0). If TodayAtMidnight now differs from
                                                // the captured value, DaysAgo becomes 1 so the
                                                // report still covers the day the run began. For
                                                // example, a run that starts at 23:50 and finishes
                                                // preparing at 00:10 gets DaysAgo 1.
                                                options.DaysAgo = (beginDateTimeVerifying == (DateTimeEx.TodayAtMidnight()) ? 0 : 1);
                                            }
                                            reportExport.GenerateLetterGenReport(options);
                                        }
                                    }

                                    // Printing does not depend on PrepareLetters. A task with both
                                    // flags prepares first and then prints with the same options.
                                    if (letterGenTask.PrintLetters)
                                    {
                                        x9Letters.PrintLetters(options, letterGenTask.Redo, letterGenTask.LettersToProcess, queueId, returnId);
                                    }
                                    break;
                            }
                        }

                        break;
                    }
                    catch (Exception ex21)
                    {
                        // Only database-busy errors are retried. On the last attempt, when i
                        // equals NumberOfRetries minus 1, the error is rethrown to the outer catch
                        // and logged there.
                        if (DBHelper.DatabaseIsBusy(ex21))
                        {
                            if (i >= (NumberOfRetries - 1))
                            {
                                throw;
                            }
                            else
                            {
                                m_Log.LogTechyMessage(string.Format("Database is busy for {0}.  Trying again in {1}ms...", X9TaskQueue.GetTaskType(xTask), WaitBetweenRetriesMs));
                                System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
                            }
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.LogErrorMessage(ex);
            }

            return retVal;
        }

        #endregion IThreadWorker Members
    }
}
