/*
 * Runs validation tasks from the local file queue and moves each received file through cleanup,
 * 187 conversion, validation and loading by queuing follow-up tasks for other workers. CleanUp
 * runs a chain of qualifier passes over a copy of the file and queues a database load;
 * ConvertTo187 converts the file with TIFF correction, queues its load, then queues a second TIFF
 * pass and a MICR/IQA pass as the stored checklist asks. Tiff and MicrAndIqa run the
 * DataValidation module set up by DefaultValidationSettings, store statuses and pick list names in
 * the checklist, and queue a suspect load. Each stage records its outcome in the file's checklist
 * row through X9Query.
 */
using MelsaRia.Tools;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.RunApp;
using MelsaRia.X9SQL.Tasks;
using System;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
    public class ValidationTaskWorker : BaseTaskWorker<ValidationTask>
    {
        public ValidationTaskWorker()
            : base()
        {
            // Tasks are read from the local file queue, while the follow-up workers created below
            // send to their own queues.
            DBConnection = global::X9SQL.Service.ServiceSettings.m_strDBConnection;
            TaskQueueType = EQueueType.localFileQueue;
            WorkerName = "Validation Task Worker";
            TaskDescription = "Validation Task";
        }

        protected override ValidationTask OnGetTask(XElement x)
        {
            var t = new ValidationTask();
            t.XmlTask = x;
            return t;
        }

        protected override XElement OnGetElement(ValidationTask Task)
        {
            return Task.XmlTask;
        }

        protected override bool DoIdleWork()
        {
            return true;
        }

        /// <summary>
        /// CleanUp and ConvertTo187 return their own results; the Tiff/MicrAndIqa path, Endorse,
        /// unknown task types and caught exceptions all return true, so those failures show only in
        /// the log and checklist.
        /// </summary>
        protected override bool OnDoTaskWork(ValidationTask Task)
        {
            try
            {
                if (Task.TaskType == "Validation")
                {
                    m_Log.AuditType = EAuditType.General;
                    m_Log.FileID = Task.FileRef;
                    m_Log.TechyInfo = System.IO.Path.GetFileName(Task.FileName);
                    m_Log.Subject = string.Format("{0} {1}", Task.Mode, X9Common.DisplayFileName(Task.FileName));

                    if (Task.Mode == EValidationMode.CleanUp)
                    {
                        // CleanUp is handled whole in CleanUpFile, including queuing the load or
                        // moving the file to the error folder.
                        return CleanUpFile(Task);
                    }
                    else if (Task.Mode == EValidationMode.ConvertTo187)
                    {
                        return ConvertTo187(Task);
                    }
                    else if (Task.Mode == EValidationMode.Endorse)
                    {
                        // Endorse needs no validation work here and is reported as done.
                        return true;
                    }
                    else
                    {
                        // Every mode other than CleanUp, ConvertTo187 and Endorse reaches this
                        // branch; Tiff uses TiffCorrect and all the rest use IQAValidation. The
                        // SuspectLoadTaskWorker instance is used only to send the follow-up task.
                        SuspectLoadTaskWorker slWorker = new SuspectLoadTaskWorker();
                        SuspectLoadTask slTask = new SuspectLoadTask();
                        slTask.FileRef = Task.FileRef;
                        slTask.Mode = Task.Mode;

                        bool bValidationSuccess = false;

                        m_Log.LogInformationMessage(string.Format("Received file for {0} Validation.", Task.Mode));

                        // The benchmark starts before validation so the logged duration covers
                        // validation and the checklist save.
                        Benchmark benchmark = new Benchmark();
                        string strNewPickList;
                        // Only FileRef and this mode's fields are set on the checklist sent to
                        // UpdateFileCheckList.
                        FileCheckList fcl = new FileCheckList();
                        fcl.FileRef = Task.FileRef;
                        if (Task.Mode == EValidationMode.Tiff)
                        {
                            bValidationSuccess = TiffCorrect(Task.ChannelID, Task.FileName, Task.FileRef, out strNewPickList);
                            // WaitingToLoad marks validation as done with suspects still to
                            // import; SuspectLoadTaskWorker later sets the same field to Success
                            // or Error.
                            fcl.TiffPass = bValidationSuccess ? ECheckListStatus.WaitingToLoad : ECheckListStatus.Error;
                            // TiffPickList holds the pick list from the 187 conversion pass,
                            // stored as the first file; the pick list from this second TIFF pass
                            // is stored as the second.
                            fcl.TiffPassFileName1 = Task.TiffPickList;
                            fcl.TiffPassFileName2 = strNewPickList;
                            slTask.PickListFirstPass = Task.TiffPickList;
                        }
                        else
                        {
                            bValidationSuccess = IQAValidation(Task.ChannelID, Task.FileName, Task.FileRef, out strNewPickList);
                            fcl.MicrIqaPass = bValidationSuccess ? ECheckListStatus.WaitingToLoad : ECheckListStatus.Error;
                            fcl.MicrIqaPassFileName = strNewPickList;
                            // MicrAndIqa has one pass only, so the suspect load gets an empty
                            // first-pass list and does not reject it.
                            slTask.PickListFirstPass = "";
                        }
                        slTask.PickList = strNewPickList;

                        X9Query query = new X9Query(DBConnection);
                        ResultCode nResult = query.UpdateFileCheckList(fcl);
                        // The suspect load is queued only when validation succeeded and the
                        // checklist was saved; otherwise a single message notes the failure.
                        if (bValidationSuccess && nResult == ResultCode.Success)
                        {
                            m_Log.TechyInfo = System.IO.Path.GetFileName(strNewPickList);
                            m_Log.Benchmark = benchmark.Duration;
                            m_Log.Subject = string.Format("{0} {1} {2}", Task.Mode, X9Common.DisplayFileName(Task.FileName), System.Threading.Thread.CurrentThread.Name);
                            if (slWorker.TaskSend(slTask))
                            {
                                m_Log.LogInformationMessage(string.Format("{1} validation completed {0}. Queued for suspect load for {1}.", benchmark.Duration, Task.Mode));
                            }
                            else
                            {
                                // A failed send is logged as information, and the task is still
                                // reported as done.
                                m_Log.LogInformationMessage(string.Format("Cannot queue for suspect {1} load.  ({1} validation completed {0}).", benchmark.Duration, Task.Mode));
                            }
                        }
                        else
                        {
                            m_Log.LogInformationMessage(string.Format("Error with {1} validation {0}).", benchmark.Duration, Task.Mode));

                        }
                    }
                }
                else
                {
                    m_Log.LogErrorMessage(string.Format("Ignoring task in ValidationWorker. Task {0} is unknown", Task.TaskType));
                }
            }
            catch (Exception exc)
            {
                m_Log.LogErrorMessage(exc);
            }
            return true;
        }

        /// <summary>
        /// Builds a DataValidation module for one run. Each call gets a new working directory under
        /// ValidationWorkDir named by a fresh GUID, so separate runs never share report or results
        /// folders. Returns null when the channel is not found or has no qualifier ini file; each
        /// caller then logs and returns false. The channel is passed out so IQAValidation can read
        /// its qualifier ini.
        /// </summary>
        private DataValidation.DataValidationModuleClass DefaultValidationSettings(int? nChannelID, string fromFilename, long nFileRef, out Channel ch)
        {
            ch = X9Settings.GetChannel(nChannelID);

            DataValidation.DataValidationModuleClass objDataValidation = new DataValidation.DataValidationModuleClass();

            if (ch == null)
            {
                m_Log.LogErrorMessage("Cannot process file. Channel not defined.");
                return null;
            }

            if (ch.QualiferIniFile == null)
            {
                m_Log.LogErrorMessage("Qualifier ini file not defined for channel.");
                return null;
            }

            Guid guidWorking = Guid.NewGuid();
            string strWorkingDirectory = System.IO.Path.Combine(global::X9SQL.Service.ServiceSettings.ValidationWorkDir, guidWorking.ToString());
            string strReportDirectory = System.IO.Path.Combine(strWorkingDirectory, "Reports");
            string strResultsDirectory = System.IO.Path.Combine(strWorkingDirectory, "Results");

            // The working directory is created first because the Reports and Results folders are
            // created inside it.
            if (!System.IO.Directory.Exists(strWorkingDirectory)) System.IO.Directory.CreateDirectory(strWorkingDirectory);
            if (!System.IO.Directory.Exists(strReportDirectory)) System.IO.Directory.CreateDirectory(strReportDirectory);
            if (!System.IO.Directory.Exists(strResultsDirectory)) System.IO.Directory.CreateDirectory(strResultsDirectory);

            // Credit record generation and credit conversion are turned off for every run these
            // settings build.
            objDataValidation.GenerateCreditRecords = false;
            objDataValidation.ConvertCredit25to61 = false;
            objDataValidation.CreditAccountNumberONUS = "";
            objDataValidation.CreditRoutingNumber = "";
            objDataValidation.CreditRoutingNumbers = null;

            objDataValidation.inputfile = fromFilename;
            objDataValidation.WorkingDirectory = strWorkingDirectory;
            objDataValidation.reportdirectory = strReportDirectory;
            objDataValidation.FileID = nFileRef.ToString();

            return objDataValidation;
        }

        /// <summary>
        /// Runs TIFF test-and-correct plus 187 conversion with the fixed TIFFONLY.QPR qualifier,
        /// writing output to the inbound X937 work directory. Returns true unless the settings fail
        /// or processing throws; ConvertTo187 also treats an empty str187 as failure.
        /// </summary>
        public bool TiffCorrectAndConvertTo187(int? nChannelID, string fromFilename, long nFileRef, out string str187, out string strPickList)
        {
            // Outputs start empty so callers get empty strings when setup fails or processing
            // throws.
            str187 = "";
            strPickList = "";
            bool success = true;


            try
            {
                Channel ch;
                DataValidation.DataValidationModuleClass objDataValidation = DefaultValidationSettings(nChannelID, fromFilename, nFileRef, out ch);
                if (objDataValidation == null)
                {
                    m_Log.LogErrorMessage("Invalid data validation object.");
                    return false;
                }

                objDataValidation.outputdirectory = global::X9SQL.Service.ServiceSettings.m_strInboundX937WorkDir;
                objDataValidation.convert187 = true;
                objDataValidation.TIFFTestandCorrect = true;
                objDataValidation.IQAandMICRTest = false;
                objDataValidation.X9QualifierINI = System.IO.Path.Combine(global::X9SQL.Service.ServiceSettings.m_strIniDir, "TIFFONLY.QPR");

                /* Start the Call */
                objDataValidation.processICLFile();

                str187 = objDataValidation.Final187File;
                strPickList = objDataValidation.FinalPickListFile; ;
            }
            catch (Exception ex)
            {
                success = false;
                m_Log.LogErrorMessage(ex);
            }

            return success;
        }

        /// <summary>
        /// Same TIFF-only run as TiffCorrectAndConvertTo187 but without 187 conversion, writing to
        /// ValidationWorkDir and returning only the new pick list.
        /// </summary>
        public bool TiffCorrect(int? nChannelID, string fromFilename, long nFileRef, out string strNewPickList)
        {
            strNewPickList = "";
            bool success = true;

            try
            {
                Channel ch;
                DataValidation.DataValidationModuleClass objDataValidation = DefaultValidationSettings(nChannelID, fromFilename, nFileRef, out ch);
                if (objDataValidation == null)
                {
                    m_Log.LogErrorMessage("Invalid data validation object.");
                    return false;
                }

                objDataValidation.outputdirectory = global::X9SQL.Service.ServiceSettings.ValidationWorkDir;
                objDataValidation.convert187 = false;
                objDataValidation.TIFFTestandCorrect = true;
                objDataValidation.IQAandMICRTest = false;
                objDataValidation.X9QualifierINI = System.IO.Path.Combine(global::X9SQL.Service.ServiceSettings.m_strIniDir, "TIFFONLY.QPR");

                /* Start the Call */
                objDataValidation.processICLFile();

                strNewPickList = objDataValidation.FinalPickListFile; ;
            }
            catch (Exception ex)
            {
                success = false;
                m_Log.LogErrorMessage(ex);
            }

            return success;
        }


        /// <summary>
        /// Runs the TIFF and IQA/MICR tests together with the channel's own qualifier ini rather
        /// than the fixed TIFFONLY.QPR.
        /// </summary>
        public bool IQAValidation(int? nChannelID, string fromFilename, long nFileRef, out string strPickList)
        {
            strPickList = "";
            bool success = true;

            try
            {
                Channel ch;
                DataValidation.DataValidationModuleClass objDataValidation = DefaultValidationSettings(nChannelID, fromFilename, nFileRef, out ch);
                if (objDataValidation == null)
                {
                    m_Log.LogErrorMessage("Invalid data validation object.");
                    return false;
                }

                // ch cannot be null here, because DefaultValidationSettings returns null whenever
                // the channel lookup returns null.
                objDataValidation.X9QualifierINI = System.IO.Path.Combine(global::X9SQL.Service.ServiceSettings.m_strIniDir, ch.QualiferIniFile); ;
                objDataValidation.convert187 = false;
                objDataValidation.TIFFTestandCorrect = true;
                objDataValidation.IQAandMICRTest = true;

                objDataValidation.outputdirectory = global::X9SQL.Service.ServiceSettings.ValidationWorkDir;

                objDataValidation.processICLFile();

                strPickList = objDataValidation.FinalPickListFile;
            }
            catch (Exception ex)
            {
                success = false;
                m_Log.LogErrorMessage(ex);
            }

            return success;
        }


        /// <summary>
        /// Converts the received file to 187, records the result, then either moves the file to the
        /// error folder or archives it and queues the database load followed by the validation
        /// passes the stored checklist is waiting to run.
        /// </summary>
        private bool ConvertTo187(ValidationTask Task)
        {
            bool success = true;
            Benchmark benchmark = new Benchmark();

            ValidationTaskWorker validationWorker = new ValidationTaskWorker();

            string str187;
            string strPickList;
            success = validationWorker.TiffCorrectAndConvertTo187(Task.ChannelID, Task.FileName, Task.FileRef, out str187, out strPickList);
            FileCheckList fcl = new FileCheckList();
            fcl.FileRef = Task.FileRef;
            // The conversion result is saved to the checklist before the checks below, along with
            // the received file name.
            fcl.ConvertTo187 = success ? ECheckListStatus.Success : ECheckListStatus.Error;
            fcl.ReceivedFileName = Task.FileName;
            X9Query query = new X9Query(DBConnection);
            ResultCode nResult = query.UpdateFileCheckList(fcl);

            // Any of the three failures moves the received file to the inbound error directory,
            // using the retry and confirm settings from X9Settings.
            if (string.IsNullOrEmpty(str187) || !success || nResult != ResultCode.Success)
            {
                m_Log.LogErrorMessage("Unable to create 187 file, and cannot process the file.");
                axFile.MoveFile(Task.FileName, global::X9SQL.Service.ServiceSettings.m_strInboundX937ErrorDir, X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                return false;
            }

            // On success the received file goes to the short-term archive; the load below uses
            // str187 from the inbound work directory, while the validation passes use a copy in
            // ValidationWorkDir.
            axFile.MoveFile(Task.FileName, global::X9SQL.Service.ServiceSettings.m_strShortTermArchiveDir, X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

            string strNew187 = axFile.CopyFile(str187, global::X9SQL.Service.ServiceSettings.ValidationWorkDir);

            // The checklist is read back so the stored TiffPass and MicrIqaPass statuses decide
            // which passes to queue; the local one held only this stage's fields.
            fcl = query.GetFileCheckList(Task.FileRef);
            if (fcl == null)
            {
                m_Log.LogErrorMessage("Unable to read checklist for next steps.  File processing will stop.");
                return false;
            }

            FileLoadTaskWorker fl = new FileLoadTaskWorker();
            FileLoadTask flTask = new FileLoadTask();

            flTask.FileName = str187;
            flTask.PickList = strPickList;
            flTask.ChannelID = Task.ChannelID;
            flTask.FileRef = Task.FileRef;
            // The load is queued before any validation pass; if sending fails, neither validation
            // pass is queued.
            if (!fl.TaskSend(flTask))
            {
                m_Log.LogInformationMessage("Cannot queue file for loading into the database.");
                return false;
            }

            ValidationTaskWorker vt = new ValidationTaskWorker();
            ValidationTask vTask = new ValidationTask();
            vTask.FileRef = Task.FileRef;
            vTask.FileName = strNew187;
            // A pending second TIFF pass gets the conversion pick list, which later becomes
            // TiffPassFileName1 and the first-pass list for the suspect load.
            if (fcl.TiffPass == ECheckListStatus.WaitingToRun)
            {
                vTask.TiffPickList = strPickList;
                vTask.Mode = EValidationMode.Tiff;
                if (!vt.TaskSend(vTask))
                {
                    m_Log.LogInformationMessage("Cannot queue file for 2nd Tiff Validation.");
                    return false;
                }
            }

            // The same task object is reused: both passes get the FileRef and FileName set above.
            if (fcl.MicrIqaPass == ECheckListStatus.WaitingToRun)
            {
                // Cleared because the Tiff branch above may have set it on this shared task
                // object.
                vTask.TiffPickList = "";
                vTask.Mode = EValidationMode.MicrAndIqa;
                if (!vt.TaskSend(vTask))
                {
                    m_Log.LogInformationMessage("Cannot queue file for IQA/Micr Validation.");
                    return false;
                }

            }

            // Reached only when the load and every pending validation pass were queued.
            m_Log.Benchmark = benchmark.Duration;
            m_Log.LogInformationMessage(string.Format("Converted file to 187. Queued file for database load and validation. {0}", benchmark.Duration));

            return success;
        }


        /// <summary>
        /// Cleans a received file by running CorrectBadCharacters, CorrectFile and CorrectMICR, and
        /// optionally the ICL updater, each stage reading the previous stage's output. It stores
        /// the result in the checklist's TiffPass field, then queues the cleaned file for loading
        /// or moves the file to the error folder. An exception logs and moves the file to the error
        /// folder, and the method returns whatever success held at that moment.
        /// </summary>
        private bool CleanUpFile(ValidationTask Task)
        {
            bool success = true;
            try
            {
                Benchmark benchmark = new Benchmark();

                string strFileName = System.IO.Path.GetFileName(Task.FileName);

                m_Log.TechyInfo = string.Format("ValidationWorkDir:{0} ShortTermArchiveDir:{1} InboundErrorDir:{2}", global::X9SQL.Service.ServiceSettings.ValidationWorkDir, global::X9SQL.Service.ServiceSettings.m_strShortTermArchiveDir, global::X9SQL.Service.ServiceSettings.m_strInboundX937ErrorDir);
                m_Log.ForceTechyInfo = true;
                m_Log.LogInformationMessage("Cleaning file...");

                //First save the original file into the short term file folder.
                axFile.CopyFile(Task.FileName, global::X9SQL.Service.ServiceSettings.m_strShortTermArchiveDir);
                // The cleanup chain starts from this renamed copy, leaving the file at
                // Task.FileName available to be overwritten by the cleaned result below.
                string strNewFile = axFile.CopyFileAndRename(Task.FileName, Task.FileName + "_Original", 1000);

                X9QualifierOptions x9q = new X9QualifierOptions();
                x9q.OriginalFileName = Task.FileName;
                x9q.IniFileName = System.IO.Path.Combine(X9Settings.ConfigDir, "CLEANUP.QPR");
                x9q.InputFileName = strNewFile;
                x9q.OutputFileName = Task.FileName + "_CorrectBadCharacters";
                x9q.WorkFolder = X9Settings.WorkFolder;
                x9q.ResultsFolder = X9Settings.WorkFolder;

                // The first stage always runs. Each Run that returns true moves InputFileName to
                // its output so the next stage reads it; success is overwritten by each Run's out
                // value, and later stages run only while it is true.
                if (X9Qualifier.Run("CorrectBadCharacters", x9q, out success))
                {
                    x9q.InputFileName = x9q.OutputFileName;
                }

                x9q.OutputFileName = Task.FileName + "_CorrectFile";
                if (success && X9Qualifier.Run("CorrectFile", x9q, out success))
                {
                    x9q.InputFileName = x9q.OutputFileName;
                }

                x9q.OutputFileName = Task.FileName + "_CorrectMICR";
                if (success && X9Qualifier.Run("CorrectMICR", x9q, out success))
                {
                    x9q.InputFileName = x9q.OutputFileName;
                }

                // When the updater is enabled, an earlier failure also lands in the else branch,
                // so that path sends a notification and throws instead of reaching the
                // invalid-file branch below.
                if (X9Settings.EnableOutgoingICLUpdater)
                {
                    x9q.OutputFileName = Task.FileName + "_ICLUpdater";
                    ICLUpdaterOptions iclUpdater = new ICLUpdaterOptions(x9q);
                    iclUpdater.AccountTranslationFile = X9Settings.AccountTranslationFile;

                    if (success && ICLUpdater.Run(iclUpdater, out success))
                    {
                        x9q.InputFileName = x9q.OutputFileName;
                    }
                    else
                    {
                        string strError = string.Format("Error running {0}. File will not be loaded", X9Settings.ICLUpdaterDisplayName);
                        Notification.Error(X9Settings.ICLUpdaterDisplayName, strError);
                        // The throw is caught at the end of this method, which logs the error and
                        // moves the file to the error folder.
                        throw new Exception(strError);
                    }
                }

                FileCheckList fcl = new FileCheckList();
                fcl.FileRef = Task.FileRef;
                // The cleanup result is written to TiffPass; the save's result code is not
                // checked.
                fcl.TiffPass = success ? ECheckListStatus.Success : ECheckListStatus.Error;
                fcl.ReceivedFileName = Task.FileName;
                X9Query query = new X9Query(DBConnection);
                query.UpdateFileCheckList(fcl);

                if (success)
                {
                    // The last stage's output is copied back under the received file name and
                    // queued for load without a pick list.
                    string strNew187 = axFile.CopyFileAndRename(x9q.InputFileName, Task.FileName, 1000);
                    FileLoadTaskWorker fl = new FileLoadTaskWorker();
                    FileLoadTask flTask = new FileLoadTask();

                    flTask.FileName = strNew187;
                    flTask.ChannelID = Task.ChannelID;
                    flTask.FileRef = Task.FileRef;
                    if (!fl.TaskSend(flTask))
                    {
                        m_Log.LogInformationMessage("Cannot queue file for loading into the database.");
                        return false;
                    }

                    m_Log.Benchmark = benchmark.Duration;
                    m_Log.LogInformationMessage(string.Format("Cleaned file. Queued file for database load and validation. {0}", benchmark.Duration));
                }
                else
                {
                    m_Log.Benchmark = benchmark.Duration;
                    m_Log.LogInformationMessage("File is invalid and cannot be loaded.  Moving file to error folder.");
                    // The retry arguments here are literal values, not the X9Settings values that
                    // ConvertTo187 uses.
                    axFile.MoveFile(Task.FileName, global::X9SQL.Service.ServiceSettings.m_strInboundX937ErrorDir, 1000, 1000 * 72, 0, 0);
                }

            }
            catch (Exception ex)
            {
                m_Log.LogErrorMessage(ex, "Error cleaning file");
                axFile.MoveFile(Task.FileName, global::X9SQL.Service.ServiceSettings.m_strInboundX937ErrorDir, 1000, 1000 * 72, 0, 0);
            }

            return success;
        }

    }

}
