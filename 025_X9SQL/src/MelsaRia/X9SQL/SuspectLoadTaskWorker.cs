/*
 * Runs suspect-load tasks taken from the SuspectLoad queue, each naming a file reference, a
 * validation mode and one or two pick lists. OnDoTaskWork checks the pick lists, reads the file's
 * stored checklist, and imports suspects only after that checklist shows a successful database
 * load; before that it marks the mode's status as waiting for the load. After an import it writes
 * Success or Error into the checklist field that SetStatusForMode picks for the mode, then saves
 * the checklist. OnGetTask and OnGetElement wrap and unwrap the task's XML element unchanged.
 */
using MelsaRia.Tools;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
    public class SuspectLoadTaskWorker : BaseTaskWorker<SuspectLoadTask>
    {
        public SuspectLoadTaskWorker()
            : base()
        {
            // The connection string is read once, at construction, from service settings; every
            // checklist query and suspect import in this worker uses it.
            DBConnection = global::X9SQL.Service.ServiceSettings.m_strDBConnection;
            TaskQueueType = EQueueType.SuspectLoad;
            WorkerName = "Suspect Load Task Worker";
            TaskDescription = "Suspect Load Task";
        }

        protected override SuspectLoadTask OnGetTask(XElement x)
        {
            var t = new SuspectLoadTask();
            t.XmlTask = x;
            return t;
        }

        protected override XElement OnGetElement(SuspectLoadTask Task)
        {
            return Task.XmlTask;
        }

        /// <summary>
        /// Maps a validation mode to the single checklist status field it owns. Any mode without
        /// its own case, such as CleanUp or MicrAndIqa's neighbours not listed, falls to the
        /// default and writes TiffPass.
        /// </summary>
        private void SetStatusForMode(EValidationMode mode, ECheckListStatus status, ref FileCheckList fcl)
        {
            switch (mode)
            {
                case EValidationMode.ConvertTo187:
                    fcl.ConvertTo187 = status;
                    break;
                case EValidationMode.Endorse:
                    fcl.EndorsePass = status;
                    break;
                case EValidationMode.MicrAndIqa:
                    fcl.MicrIqaPass = status;
                    break;
                case EValidationMode.Tiff:
                default:
                    fcl.TiffPass = status;
                    break;
            }
        }


        /// <summary>
        /// There is no idle work; the method just returns true.
        /// </summary>
        protected override bool DoIdleWork()
        {
            return true;
        }

        /// <summary>
        /// Returns false when a pick list is missing, the checklist cannot be read, the file is not
        /// yet loaded, the import fails, or the task type is unknown.
        /// </summary>
        protected override bool OnDoTaskWork(SuspectLoadTask Task)
        {
            bool success = true;

            m_Log.Subject = Task.Mode + " " + X9Common.DisplayFileName(Task.FileName);
            if (Task.TaskType == "SuspectLoad")
            {
                m_Log.FileID = Task.FileRef;
                m_Log.TechyInfo = string.Format("{0} {1}", System.IO.Path.GetFileName(Task.FileName), System.IO.Path.GetFileName(Task.PickList));
                // Replaces the subject set just above, so SuspectLoad tasks log without the mode
                // prefix.
                m_Log.Subject = string.Format("{0}", X9Common.DisplayFileName(Task.FileName));

                string strDetail = string.Format("Cannot load {0} suspects for FileID:{1}.", Task.Mode, Task.FileRef);
                if (string.IsNullOrEmpty(Task.PickList))
                {
                    success = false;
                    m_Log.LogErrorMessage(string.Format("Picklist not defined. {0}", strDetail));
                }

                // Only Tiff mode needs a first-pass pick list; MicrAndIqa tasks arrive with an
                // empty one.
                if (success && string.IsNullOrEmpty(Task.PickListFirstPass) && Task.Mode == EValidationMode.Tiff)
                {
                    success = false;
                    m_Log.LogErrorMessage(string.Format("First Pass Picklist not defined. {0}", strDetail));
                }

                X9Query query = new X9Query(DBConnection);
                // This empty checklist is replaced by the stored one below; every later step
                // requires success, so the empty instance is never saved.
                FileCheckList fcl = new FileCheckList();
                if (success)
                {
                    fcl = query.GetFileCheckList(Task.FileRef);
                    if (fcl == null)
                    {
                        success = false;
                        m_Log.LogErrorMessage("Unable to read checklist for next steps.  File processing will stop.");
                    }
                }

                if (success)
                {
                    // Suspects can only be imported after the file is loaded. Marking the mode
                    // WaitingFor187Load records the hold; this worker does not requeue the task
                    // itself, the service's monitor does once the file is loaded.
                    if (fcl.DatabaseLoad != ECheckListStatus.Success)
                    {
                        // Both outcomes below return false, so the task is reported as not done
                        // whether or not the waiting status was saved.
                        SetStatusForMode(Task.Mode, ECheckListStatus.WaitingFor187Load, ref fcl);
                        if (query.UpdateFileCheckList(fcl) == ResultCode.Success)
                        {
                            success = false;
                            m_Log.LogInformationMessage("187 file not loaded yet.  Suspect load will wait for database load to complete.");
                        }
                        else
                        {
                            success = false;
                            m_Log.LogErrorMessage("187 file not loaded yet, and cannot update file check list.");
                        }

                    }
                }

                if (success)
                {
                    X9Suspect x9Suspect = new X9Suspect(DBConnection);
                    // Both pick lists go to the import; for MicrAndIqa the first-pass list is
                    // empty.
                    ResultCode nResult = x9Suspect.ImportSuspects(Task.PickList, Task.PickListFirstPass, Task.FileRef, Task.Mode);
                    if (nResult == ResultCode.Success)
                    {
                        SetStatusForMode(Task.Mode, ECheckListStatus.Success, ref fcl);
                    }
                    else
                    {
                        SetStatusForMode(Task.Mode, ECheckListStatus.Error, ref fcl);
                    }
                    // A failed checklist save is only logged; the task result still follows the
                    // import result.
                    if (query.UpdateFileCheckList(fcl) != ResultCode.Success)
                    {
                        m_Log.LogErrorMessage(string.Format("Error updating status for {0}", Task.Mode));
                    }

                    success = (nResult == ResultCode.Success);
                }

            }
            else
            {
                // Any task type other than "SuspectLoad" is rejected and logged.
                success = false;
                m_Log.LogErrorMessage(string.Format("Ignoring task in SuspectLoadTaskdWorker. Task {0} is unknown", Task.TaskType));
            }


            return success;
        }
    }
}
