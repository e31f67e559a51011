/*
 * Takes queued pre-load tasks for incoming X9 ICL files and decides how each file is handled
 * before it is loaded. A PreLoadFile task is routed by file name: .elf files go to the ELF
 * exception loader, and Catalyst files go to the exception loader when deposit routing is off. Any
 * other file is waited on until it is readable and, for certain name codes, until it holds a 99
 * record. PreProcessFile then picks a channel, moves the file to a work folder, can build a
 * stripped outgoing copy, takes a file reference from a counter shared by all worker threads, and
 * writes the file's check list row. Last, it queues the file to the validation worker or the
 * file-load worker.
 */
using System;
using System.Net.Mail;
using System.Xml.Linq;
using System.ServiceModel;
using System.IO;
using System.Diagnostics;
using System.Threading;
using System.ServiceProcess;
using System.Reflection;


using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using Benchmark = MelsaRia.Internal.Benchmark;
using LoadOptions = MelsaRia.X9SQL.Import.LoadOptions;
using axFile = MelsaRia.Internal.axFile;
using MelsaRia.X9Lib;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Tasks;
using X9SQL.Service;
namespace MelsaRia.X9SQL
{
	/// <summary>
	/// Task worker for the FILELOAD queue; the base class turns each queued XElement into a
	/// PreFileLoadTask through OnGetTask and calls OnDoTaskWork for it.
	/// </summary>
	class PreFileLoadTaskWorker : BaseTaskWorker<PreFileLoadTask>
	{
		/// <summary>
		/// Fixes the queue, database connection and display names that the base worker uses to pick
		/// up and log tasks for this worker.
		/// </summary>
		public PreFileLoadTaskWorker()
		{
			DBConnection = ServiceSettings.m_strDBConnection;
			TaskQueueType = EQueueType.FILELOAD;
			WorkerName = "Pre File Load Worker";
			TaskDescription = "Pre Load Task";
		}

		/// <summary>
		/// Wraps the raw queue element without parsing it, so the task's properties are read from
		/// the element when they are used.
		/// </summary>
		protected override PreFileLoadTask OnGetTask(XElement x)
		{
			PreFileLoadTask task = new PreFileLoadTask();
			task.XmlTask = x;
			return task;
		}

		/// <summary>
		/// Returns the element held by the task, so converting a task to an element and back keeps
		/// the same XML.
		/// </summary>
		protected override XElement OnGetElement(PreFileLoadTask Task)
		{
			return Task.XmlTask;	
		}

		/// <summary>
		/// Has no idle work and always reports success.
		/// </summary>
		protected override bool DoIdleWork()
		{
			return true;
		}

		/// <summary>
		/// Returns true for every task, including unknown task types, which are only logged.
		/// Failures inside ProcessInboundFile are logged and notified there, not passed back
		/// through this return value.
		/// </summary>
		protected override bool OnDoTaskWork(PreFileLoadTask task)
		{
			DBLogger log = new DBLogger();
			log.AuditType = EAuditType.Server;
			log.FileRef = task.FileRef;

			if (task.TaskType == "PreLoadFile")
			{
                log.TechyInfo = Path.GetFileName(task.FileName);
                log.Subject = string.Format("{0}", X9Common.DisplayFileName(task.FileName));
				ProcessInboundFile(task);
			}
			else
			{
				log.LogErrorMessage("Ignoring task in FileLoadWorker. Task "  + task.TaskType + " is unknown");
			}

			return true;
		}

		/// <summary>
		/// File counter shared by every instance and thread of this worker; it is read and written
		/// only under m_LockFileCount in PreProcessFile.
		/// </summary>
		static private int m_FileCount = 0;
		/// <summary>
		/// Lock taken for the whole of CreateOutgoingBOFDICL, so only one thread at a time builds
		/// an outgoing file.
		/// </summary>
		static object m_LockX9Lib = new object();
		/// <summary>
		/// Guards the increment, wrap and read of m_FileCount as one step.
		/// </summary>
		static object m_LockFileCount = new object();

		/// <summary>
		/// Sends one inbound file down exactly one path, checked in this order: .elf exception
		/// file, Catalyst exception file, then the normal ICL path through WaitForFile and
		/// PreProcessFile. The outer catch turns any exception into a log entry and a notification,
		/// so nothing reaches the queue worker.
		/// </summary>
		private void ProcessInboundFile(PreFileLoadTask task)
		{
			DBLogger log = new DBLogger();
			log.AuditType = EAuditType.Server;

			try
			{
				log.TechyInfo = string.Format("ThisThread:{0} ThreadCount:{1}", Thread.CurrentThread.Name, this.ThreadCount);
				log.ForceTechyInfo = true;
				string sFilename = task.FileName;

                log.Subject = string.Format("{0}", X9Common.DisplayFileName(sFilename));

                if (task.ForRecovery)
                {
                    log.LogInformationMessage("Received new Inbound X9 file (for Recovery).");
                }
                else
                {
                    log.LogInformationMessage("Received new Inbound X9 file.");
                }

                // The .elf test runs before any waiting because ProcessInboundElfFile does its own
                // wait for the file. If this test throws, the file is treated as an ICL file.
                try
				{
                    // The extension test is case-insensitive because the name is lowered first;
                    // for example, A.ELF and a.elf both match.
                    if (sFilename.ToLower().EndsWith(".elf"))
                    {
                        ProcessInboundElfFile(task.FileName);
                        return;
                    }
                }
				catch (Exception ex)
				{
					log.LogErrorMessage(ex, "Error looking for .elf.  Continuing as .icl.");
				}

				Benchmark bench = new Benchmark();

				log.Subject = System.IO.Path.GetFileName(sFilename);
				log.ForceTechyInfo = true;
				log.TechyInfo = string.Format("Thread:{0}", Thread.CurrentThread.Name);

				// WaitForFile logs the reason and sends its own notification, so a failed wait
				// just ends processing here.
				if (!WaitForFile(task))
				{
					return;
				}

				X9Query query = new X9Query(X9Settings.ConnectionString);

				// if this is a deposit file, then there is no reason to check for Catalyst exception detail. Just go ahead and load it
				if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
                    try
                    {
                        // An exception from the Catalyst check is logged, and the file continues
                        // as a normal ICL file rather than being dropped.
                        if (ReturnExceptions.IsCatalystFile(sFilename) == true)
                        {
                            ProcessInboundExceptionFile(task, EExceptionFileType.Catalyst);
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        log.LogErrorMessage(ex, "Error looking for catalyst file.  Continuing as .icl.");
                    }
                }

				// PreProcessFile reports failure only through its return value, so the
				// notification is raised here.
				if (!PreProcessFile(task))
				{
					Notification.Error("Process ICL File", string.Format(
						"Error pre-processing ICL file {0}. {1}",
						log.Subject,
						log.LastMessage),
						null,
						false);
				}
			}
			catch (Exception ex)
			{
				// Reached for errors outside the two inner try blocks, for example in WaitForFile
				// setup or in PreProcessFile before its own try.
				log.LogErrorMessage(ex);
				Notification.Error(ex, "Process ICL File", "Error processing ICL file " + log.Subject, false);
			}
		}

		/// <summary>
		/// Waits for the file to be complete, moves it to the inbound work folder, loads it with
		/// the loader for fileType, then moves it to the system archive. On any exception the file
		/// is moved to the error folder from wherever it last arrived.
		/// </summary>
		public void ProcessInboundExceptionFile(PreFileLoadTask task, EExceptionFileType fileType)
		{
			string sFilename = task.FileName;
			DBLogger auditInfo = new DBLogger();

			try
			{
				auditInfo.AuditType = EAuditType.Server;
				auditInfo.Subject = Path.GetFileName(task.FileName);

				// The file is not moved if it never becomes complete within the configured tries;
				// it is left where it is and only an error is logged.
				if (!axFile.PauseUntilFileComplete(sFilename, X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
					false, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries))
				{
					auditInfo.LogErrorMessage("Failed to open new exception X9 file. Abort processing of this file.");
					return;
				}

				Benchmark timer = new Benchmark();

				auditInfo.Subject = sFilename;

				auditInfo.LogInformationMessage("Received new exception file");

				// MoveFile returns the new path; sFilename is reassigned after each move so that
				// later steps and the error move in the catch work on the file's current location.
				sFilename = axFile.MoveFile(sFilename, ServiceSettings.m_strInboundX937WorkDir, X9Settings.CompleteFileSleepMs,
					X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

				ReturnExceptions exceptionsService = new ReturnExceptions();
				exceptionsService.DBConnection = ServiceSettings.m_strDBConnection;
				exceptionsService.Log = auditInfo;

				// The Catalyst branch only loads the list. The other branch also calls
				// UpdateDatabase, but unlike ProcessInboundElfFile it never calls AutoPay.
				if (fileType == EExceptionFileType.Catalyst)
				{
					exceptionsService.LoadCatalystExceptionList(sFilename);
				}
				else
				{
					exceptionsService.LoadElfExceptionList(sFilename);
                    exceptionsService.UpdateDatabase();                    
                }

				sFilename = axFile.MoveFile(sFilename, X9Archive.SystemArchiveDir, X9Settings.CompleteFileSleepMs,
					X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

				auditInfo.Benchmark = timer.Duration;
				auditInfo.LogInformationMessage("Successfully processed exception file");
			}
			catch (Exception ex)
			{
				auditInfo.LogErrorMessage(ex);

				try
				{
					// If this move fails too, the second notification names the error folder so
					// the file can be found by hand.
					axFile.MoveFile(sFilename, ServiceSettings.m_strInboundX937ErrorDir, X9Settings.CompleteFileSleepMs,
						X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

					Notification.Error(ex, ReturnExceptions.NotificationTitle, string.Format("Error loading {0}", task.FileName), false);
				}
				catch (Exception ex2)
				{
					auditInfo.LogErrorMessage(ex2);
					Notification.Error(ex2, ReturnExceptions.NotificationTitle, string.Format("Error moving {0} to {1}", task.FileName, ServiceSettings.m_strInboundX937ErrorDir), false);
				}
			}
		}

		/// <summary>
		/// Returns false when no channel can be found, when building the outgoing file fails, when
		/// the check list cannot be written, or when the file cannot be queued. Returns true once
		/// the file is queued, or when the outgoing step says the file is not to be loaded.
		/// Exceptions are caught here, and the message is kept in m_strErrorMessage.
		/// </summary>
		private bool PreProcessFile(PreFileLoadTask task)
		{
			bool bResult = true;
			// Fixed category key used to look up the channel in routing mode, and as the fallback
			// when the lookup by file name finds nothing.
			int? nCategory = 1;

			DBLogger auditInfo = new DBLogger();
			auditInfo.AuditType = EAuditType.Server;
			auditInfo.TechyInfo = Thread.CurrentThread.Name;
			auditInfo.ForceTechyInfo = true;

			string outboundFilename = task.FileName;

            auditInfo.Subject = Path.GetFileName(task.FileName);

			try
			{
				Channel channel = null;

				// In routing mode every file uses the category-1 channel. Otherwise the channel is
				// matched from the file name and falls back to category 1; if both lookups return
				// null, the file is not processed.
				if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
					channel = X9Settings.GetChannel(nCategory);
				}
				else
				{
					channel = X9Settings.GetChannel(outboundFilename);
				}

				if (channel == null)
				{
					channel = X9Settings.GetChannel(nCategory);

					if (channel == null)
					{
						auditInfo.LogErrorMessage("Cannot determine load channel information.");
                        return false;
                    }
				}

				long channelID = channel.ChannelID;
				string channelName = channel.ShortName != null ? channel.ShortName : "NA";

				Benchmark timer = new Benchmark();

                // Files for channels that convert to 187 go to the validation work folder; all
                // others go to the inbound work folder. The path returned here is the one queued
                // and recorded below.
                if (channel.ConvertTo187 == true)
				{
					outboundFilename = axFile.MoveFile(outboundFilename, ServiceSettings.ValidationWorkDir, X9Settings.CompleteFileSleepMs,
						X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                }
                else
                {
					outboundFilename = axFile.MoveFile(outboundFilename, ServiceSettings.m_strInboundX937WorkDir, X9Settings.CompleteFileSleepMs,
						X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                }

				timer.Stop();
				// The placeholders are numbered out of order so each label matches its value:
				// Tries is argument 1 (CompleteFileTries), SleepMs is 0, ConfirmTries is 3 and
				// ConfirmMs is 2.
				auditInfo.TechyInfo = string.Format(
					"Tries:{1} SleepMs:{0} ConfirmTries:{3} ConfirmMs:{2}", X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
					X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

				auditInfo.Benchmark = string.Format("MoveToWorkFolder:{0}",
					timer.DurationNoSpace);

				auditInfo.LogTechyMessage("Finished waiting for file");

				bool ingest;
				// The outgoing file is built only in routing mode and never for recovery tasks.
				// When the file's code is PMOS or TCHK, ingest comes back false, and the method
				// returns true without giving the file a reference or queueing it.
				if (!task.ForRecovery && X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
					if (!CreateOutgoingBOFDICL(outboundFilename, out ingest))
					{
						return false;
					}

					if (ingest == false)
					{
						return true;
					}
				}

				// The counter is shared across worker threads; the increment, wrap check and reset
				// run together under one lock. Values run 1 to 9999 and reset to
				// 1 on reaching 10000, and each value is turned into the file reference.
				int nFileCount;
				lock (m_LockFileCount)
				{
					Interlocked.Increment(ref m_FileCount);

					if (m_FileCount >= 10000)
					{
						m_FileCount = 1;
					}

					nFileCount = m_FileCount;
				}

				// Every later record for this file (the logger, the check list, the queued task)
				// uses the reference taken from this counter value.
				long fileRef = X9File.CalcFileRef(nFileCount);

				auditInfo.FileRef = fileRef;

				X9Query qry = new X9Query(ServiceSettings.m_strDBConnection);

				FileCheckList checkList = new FileCheckList();
				checkList.FileRef = fileRef;
				checkList.ReceivedFileName = Path.GetFileName(outboundFilename);
				// The received file's row starts here: checks this path does not run are marked
				// DoNotRun, the steps it does run, or that run after it for this channel, are marked
				// WaitingToRun; each step then records its own outcome.
				checkList.ConvertTo187 = channel.ConvertTo187 ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;
				checkList.DatabaseLoad = ECheckListStatus.WaitingToRun;
				checkList.RoutingPass = X9Settings.BusinessQueuesAndRouting ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;
				// The endorse check is always DoNotRun on this path, whatever the channel
				// settings.
				checkList.EndorsePass = ECheckListStatus.DoNotRun;
				checkList.MicrIqaPass = channel.ConvertTo187 ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;
				checkList.TiffPass = channel.ConvertTo187 ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;
				checkList.CarPass = channel.AmountVerification ? ECheckListStatus.WaitingToRun : ECheckListStatus.DoNotRun;
				// Anything other than Success stops the file before it is queued, so the next
				// workers never see a file that has no check list row.
				ResultCode resultList = qry.UpdateFileCheckList(checkList);

				if (resultList != ResultCode.Success)
				{
					auditInfo.LogInformationMessage(string.Format(
						"Cannot update files checklist. {0}", resultList));
					return false;
				}

                // Exactly one hand-off happens. A 187-conversion channel goes to validation in
                // ConvertTo187 mode; otherwise, if cleanup is on, it goes to validation in CleanUp
                // mode; otherwise it goes straight to the file-load worker. The worker objects
                // created here are used only to send the task.
                if (channel.ConvertTo187)
				{
					ValidationTaskWorker validationWorker = new ValidationTaskWorker();
					ValidationTask vtask = new ValidationTask();
					vtask.FileRef = fileRef;
					vtask.FileName = outboundFilename;
					vtask.Mode = EValidationMode.ConvertTo187;

					if (!validationWorker.TaskSend(vtask))
					{
						auditInfo.LogInformationMessage("Cannot queue file for 187 conversion.");
						return false;
					}
				}
				else if (X9Settings.CleanupIncomingFiles)
				{
					ValidationTaskWorker validationWorker = new ValidationTaskWorker();
					ValidationTask vtask = new ValidationTask();
					vtask.FileRef = fileRef;
					vtask.FileName = outboundFilename;
					vtask.Mode = EValidationMode.CleanUp;

					if (!validationWorker.TaskSend(vtask))
					{
						auditInfo.LogInformationMessage("Cannot queue file for cleanup");
						return false;
					}
				}
                else
				{
					FileLoadTaskWorker fileLoadWorker = new FileLoadTaskWorker();
					FileLoadTask ftask = new FileLoadTask();
					ftask.FileName = outboundFilename;
					// The load task is queued with an empty pick list and this file's channel and
					// reference.
					ftask.PickList = "";
					ftask.ChannelID = channel.ChannelID;
					ftask.FileRef = fileRef;

					if (!fileLoadWorker.TaskSend(ftask))
					{
						auditInfo.LogInformationMessage("Cannot queue file for loading into the database.");
						return false;
					}
				}
			}
			catch (Exception ex)
			{
				m_strErrorMessage = ex.Message;
				auditInfo.LogErrorMessage(ex);
				bResult = false;
			}

			return bResult;
		}
		
		/// <summary>
		/// Checks the file and the configured folders, stopping at the first failure. The error
		/// folder check returns false without writing a log entry. A missing validation work folder
		/// is created rather than treated as a failure.
		/// </summary>
		private bool Validate(PreFileLoadTask task)
		{
			DBLogger auditInfo = new DBLogger();
			auditInfo.AuditType = EAuditType.Server;

			if (task == null)
			{
				auditInfo.LogErrorMessage("PreFileLoadTask is null");
				return false;
			}

			string sFilename = task.FileName;
			auditInfo.Subject = string.Format("{0}", X9Common.DisplayFileName(sFilename));

			// Check File exists.
			if (!(File.Exists(task.FileName)))
			{
                auditInfo.LogErrorMessage("File does not exist so processing is cancelled.");
                return false;
			}

			if (ServiceSettings.m_strDBConnection == string.Empty)
			{
				auditInfo.LogErrorMessage("Empty database connection string.");
				return false;
			}

			if (!Directory.Exists(X9Archive.SystemArchiveDir))
			{
				auditInfo.LogErrorMessage("Invalid Inbound X9 Archive directory (" + X9Archive.SystemArchiveDir + ").");
				return false;
			}

			if (!Directory.Exists(ServiceSettings.m_strInboundX937WorkDir))
			{
				auditInfo.LogErrorMessage("Invalid Inbound X9 Work directory (" + ServiceSettings.m_strInboundX937WorkDir + ").");
				return false;
			}

			if (!Directory.Exists(ServiceSettings.ValidationWorkDir))
			{
				Directory.CreateDirectory(ServiceSettings.ValidationWorkDir);
			}

			if (!Directory.Exists(ServiceSettings.m_strInboundX937ErrorDir))
			{
				return false;
			}

			if (!Directory.Exists(ServiceSettings.m_strShortTermArchiveDir))
			{
				auditInfo.LogErrorMessage("Invalid Short Term Archive directory (" + ServiceSettings.m_strShortTermArchiveDir + ").");
				return false;
			}

			if (!Directory.Exists(ServiceSettings.ValidationWorkDir))
			{
				auditInfo.LogInformationMessage("Creating validation work directory. " + ServiceSettings.ValidationWorkDir);
				Directory.CreateDirectory(ServiceSettings.ValidationWorkDir);
			}

			return true;
		}

		/// <summary>
		/// Takes its file name as an object and casts it to string; a non-string argument throws
		/// inside the try and is handled by the error path. Follows the same wait, work-folder,
		/// load and archive sequence as ProcessInboundExceptionFile. It sends no notification on
		/// failure.
		/// </summary>
		public void ProcessInboundElfFile(object o)
		{
			string sFilename = "";
			DBLogger auditInfo = new DBLogger();

			try
			{
				sFilename = (string)o;
				auditInfo.AuditType = EAuditType.Server;
				auditInfo.Subject = Path.GetFileName(sFilename);

				if (!axFile.PauseUntilFileComplete(sFilename, X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
					false, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries))
				{
					auditInfo.LogErrorMessage("Failed to open new exception X9 file. Abort processing of this file.");
					return;
				}

				Benchmark timer = new Benchmark();

				auditInfo.Subject = sFilename;

				auditInfo.LogInformationMessage("Received new exception file");

				sFilename = axFile.MoveFile(sFilename, ServiceSettings.m_strInboundX937WorkDir, X9Settings.CompleteFileSleepMs,
					X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

				ReturnExceptions exceptionsService = new ReturnExceptions();
				exceptionsService.DBConnection = ServiceSettings.m_strDBConnection;
				exceptionsService.Log = auditInfo;

				exceptionsService.LoadElfExceptionList(sFilename);
				// AutoPay runs only when UpdateDatabase returns a count above zero.
				if (exceptionsService.UpdateDatabase() > 0)
				{
					exceptionsService.AutoPay();
				}

				sFilename = axFile.MoveFile(sFilename, X9Archive.SystemArchiveDir, X9Settings.CompleteFileSleepMs,
					X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);

				auditInfo.Benchmark = timer.Duration;
				auditInfo.LogInformationMessage("Successfully processed exception file");
			}
			catch (Exception ex)
			{
				auditInfo.LogErrorMessage(ex);

				try
				{
					axFile.MoveFile(sFilename, ServiceSettings.m_strInboundX937ErrorDir, X9Settings.CompleteFileSleepMs,
						X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
				}
				catch (Exception ex2)
				{
					auditInfo.LogErrorMessage(ex2);
				}
			}
		}


		/// <summary>
		/// Returns true only when the file becomes readable and WaitFor99Record succeeds or decides
		/// no wait is needed. Three timers record the read-access wait, the 99-record wait and the
		/// error-folder move for the benchmark line. Every failure is logged and, if the file still
		/// exists, notified here, so callers only check the result.
		/// </summary>
		private bool WaitForFile(PreFileLoadTask task)
		{
			bool result = false;

			Benchmark totalTimer = new Benchmark();
			Benchmark timer = new Benchmark(false);
			Benchmark timer2 = new Benchmark(false);
			Benchmark timer3 = new Benchmark(false);
			string techInfo = "";
			string techInfo2 = "";
			bool bWasAbleToMoveToError = false;
			bool bFileExists = true;
			bool hasReadAccess = false;

			DBLogger auditInfo = new DBLogger();

			try
			{
				auditInfo.AuditType = EAuditType.Server;
				auditInfo.Subject = Path.GetFileName(task.FileName);

				// Need to use a different function when waiting to look for the 99 record, because if
				// a network drive is being used on unstable network, the test failed, looks for read access
				timer.Start();

				result = axFile.PauseUntilFileComplete(task.FileName,
					X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries, false,
					X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries, out techInfo);

				timer.Stop();
				auditInfo.TechyInfo = string.Format("{0} ErrorFolder:{1}", techInfo, ServiceSettings.m_strInboundX937ErrorDir);
				auditInfo.ForceTechyInfo = true;

				if (!result)
				{
					hasReadAccess = false;
				}

				// The file can disappear during the wait. Existence is checked again here, and
				// again after the 99-record wait, so the final message can say the file is gone
				// rather than unreadable.
				bFileExists = File.Exists(task.FileName);
				if (result && bFileExists)
				{
					hasReadAccess = true;

					// test returned true.  need to confirm file still exists and wait for ICL type 99 record for certain ICL file type records
					timer2.Start(); 
					result = WaitFor99Record(task.FileName, out techInfo2);
					timer2.Stop();

					bFileExists = File.Exists(task.FileName);

                    // Timed out waiting for a 99 record. Move the file to the error folder
                    if (!result && bFileExists)
                    {
                        timer3.Start();
                        try
                        {
                            // The file is moved only after a failed 99-record wait. A file that
                            // never became readable stays in the drop folder.
                            axFile.MoveFile(task.FileName, ServiceSettings.m_strInboundX937ErrorDir, X9Settings.CompleteFileSleepMs,
                                X9Settings.CompleteFileTries, X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                            bWasAbleToMoveToError = true;
                        }
                        catch (Exception ex)
                        {
                            auditInfo.LogErrorMessage(ex, "Unable to move file to error folder.  Please manually delete file in the drop folder");
                        }
                        timer3.Stop();
                    }

					auditInfo.TechyInfo = auditInfo.TechyInfo + " " + techInfo2;
				}
			}
			catch (Exception ex)
			{
				result = false;
				auditInfo.LogErrorMessage(ex, "Unable to wait for file.");
			}

			// Logging and notification are in their own try so that a failure there cannot change
			// the result already decided.
			try
			{
                string processingAborted = "Processing aborted. ";
                string deletedManually = "The file is still in drop folder and should be manually deleted as soon as possible.";

                auditInfo.Benchmark = string.Format("TotalWait:{0} ReadAccessWait:{1} Record99Wait:{2} MovedToErrorWait:{3}",
					totalTimer.DurationNoSpace, timer.DurationNoSpace, timer2.DurationNoSpace, timer3.DurationNoSpace);

				if (result)
				{
					auditInfo.LogTechyMessage("File is ready. File has read access and a 99 record");
				}

				// A file that vanished is logged as an error but sends no notification, since the
				// notification is raised only in the branch below.
				if (!result && !bFileExists)
				{
					auditInfo.LogErrorMessage(processingAborted + "File no longer exists in the drop folder");
				}

				// Chooses the message from the flags. For example, a readable file with no 99
				// record that moved to the error folder gets the partial-or-truncated message
				// saying it was moved. If the move failed, the message asks for the file to be
				// deleted by hand.
				if (!result && bFileExists)
				{
					if (!hasReadAccess)
					{
						auditInfo.LogErrorMessage(processingAborted + "File does not have read access. This might be caused by a network latency issue for a large file. " +
							deletedManually);
					}

					if (hasReadAccess)
					{
						if (bWasAbleToMoveToError)
						{
							auditInfo.LogErrorMessage(processingAborted + "File is a partial or truncated file, and does not contain a 99 record. The file has read access and was moved to the error folder.");
						}
						else
						{
							auditInfo.LogErrorMessage(processingAborted + "File may be a partial or truncated file. " +
								deletedManually);
						}
					}

					Notification.Error("ICL File Aborted", string.Format(
						"Error processing ICL file {0}. {1}",
						auditInfo.Subject,
						auditInfo.LastMessage),
						null,
						false);
				}
			}
			catch (Exception ex)
			{
                auditInfo.LogErrorMessage(ex, "Unable to log and send notification properly for the file wait.");
			}

			return result;
		}
		
		/// <summary>
		/// Polls X9Lib for a value from the file's 99 record until it reads a positive integer, up
		/// to CompleteFileRecord99Tries times. Returns true without polling when tries are zero or
		/// fewer, when neither name code matches, or when the path contains shortcut. Returns false
		/// when the file disappears, when X9Lib throws, or when the tries run out.
		/// </summary>
		private bool WaitFor99Record(string iclFilename, out string techyInfo)
		{
			bool result = false;
			string sCode = "NA";
			string sCode2 = "NA";
			techyInfo = "";

			DBLogger auditInfo = new DBLogger();
			auditInfo.AuditType = EAuditType.Server;
			auditInfo.Subject = Path.GetFileName(iclFilename);

			try
			{
				if (X9Settings.CompleteFileRecord99Tries <= 0)
				{
					return true;
				}

				string shortName = Path.GetFileName(iclFilename);
				// The code is characters 4 to 7 of the file name (index 3, length 4); for a name
				// such as ABCBOFD1.DAT this gives BOFD. Names shorter than 7 characters get NA.
				// sCode2 is the first four characters, checked against the configured forward and
				// return prefixes.
				sCode = shortName.Length >= 7 ? shortName.Substring(3, 4) : "NA";
				sCode2 = shortName.Left(4);

				if ((sCode != "BOFD") && (sCode != "PMOS") && (sCode != "TCHK") && (sCode2 != X9Settings.PrefixForwardICL) &&
					(sCode2 != X9Settings.PrefixReturnICL))
				{
					return true;
				}

				if (iclFilename.ToLower().Contains("shortcut"))
				{
					return true;
				}

				// no timeout, we need to sleep for 99 records
				long nWait99Minutes = X9Settings.CompleteFileRecord99Tries * X9Settings.CompleteFileRecord99SleepMs / 1000 / 60;
				techyInfo = string.Format("Wait99Mins:{0} CompleteFileRecord99Tries:{1} CompleteFileRecord99SleepMs:{2}", nWait99Minutes, 
					X9Settings.CompleteFileRecord99Tries, X9Settings.CompleteFileRecord99SleepMs);
				auditInfo.TechyInfo = techyInfo;
				auditInfo.ForceTechyInfo = true;

				// Starts far above any real timing so the first GetField duration replaces it; min
				// and max only feed the benchmark line.
				Double min = 99999999999.9;
				Double max = 0.0;

				long getFieldCount = 0;
				Benchmark total = new Benchmark();

				X9Lib.X9Lib lib = new X9Lib.X9Lib();
				lib.WorkingDirectory = X9Settings.WorkFolder;

				for (int nLoop = 0; nLoop < X9Settings.CompleteFileRecord99Tries; nLoop++)
				{
					try
					{
						getFieldCount++;
						Benchmark timer = new Benchmark();
						string sTotal = "";
						lib.GetField(iclFilename, 0, 0, 0, 99, 4, 1, out sTotal);
						timer.Stop();
						min = timer.DurationMilliseconds < min ? timer.DurationMilliseconds : min;
						max = timer.DurationMilliseconds > max ? timer.DurationMilliseconds : max;

						// A missing or non-positive value counts as no 99 record yet, and the loop
						// keeps trying.
						if (sTotal.ToInteger() > 0)
						{
							result = true;
							break;
						}

						// every 5 retries kcheck if file exists
						if (nLoop > 0 && nLoop % 5 == 0)
						{
							if (File.Exists(iclFilename) == false)
							{
								result = false;
								auditInfo.LogWarningMessage("Stopped waiting for because file no longer exists");
								break;
							}
						}

						// every 50 retries, show a message, in case the file is a large file, will give a better explanation
						if (nLoop > 0 && nLoop % 50 == 0)
						{
							auditInfo.LogInformationMessage("Still waiting for file.  Most likely the file is large and there is no reason for concern. But, an unreasonable wait time could be caused by an invalid ICL file.");
						}

						// The sleep also follows the last failed try. A file that never shows a 99
						// record therefore holds this thread for at least
						// CompleteFileRecord99Tries times CompleteFileRecord99SleepMs.
						Thread.Sleep(X9Settings.CompleteFileRecord99SleepMs);
					}
					catch (Exception ex)
					{
						result = false;
						auditInfo.LogErrorMessage(ex, "Error with GetField for WaitForICLFile ");
						break;
					}
				}

				auditInfo.Benchmark = string.Format("TotalWaitFor99:{0} MinGetFieldMs:{1:0} MaxGetFieldMs:{2:0} GetFieldTries:{3}",
					total.Duration, min, max, getFieldCount);
				techyInfo = techyInfo + " " + auditInfo.Benchmark;

				if (!result)
				{
					auditInfo.LogErrorMessage("ICL file does not have a 99 record.");
				}
			}
			catch (Exception ex)
			{
				result = false;
				auditInfo.LogErrorMessage(ex, string.Format(
					"Error waiting for {0} ICL file for {1}", sCode, iclFilename));
			}

			return result;
		}

		/// <summary>
		/// Runs entirely under m_LockX9Lib. For names whose code is BOFD, PMOS or TCHK, it writes a
		/// copy without 68 records into a work subfolder named by date and time, removes account
		/// numbers from that copy, and moves it to the outbound BOFD folder. Other names, and names
		/// shorter than 7 characters, return true with ingest true, so they load normally.
		/// </summary>
		private bool CreateOutgoingBOFDICL(string iclFilename, out bool ingest)
		{
			bool result = true;

			lock (m_LockX9Lib)
			{
				string destFile = "NA";
				ingest = true;

				DBLogger auditInfo = new DBLogger();
				auditInfo.AuditType = EAuditType.Server;
				auditInfo.Subject = Path.GetFileName(iclFilename);

				string sCode = "NA";
				try
				{
					if (Path.GetFileName(iclFilename).Length < 7)
					{
						return true;
					}

					sCode = Path.GetFileName(iclFilename).Substring(3, 4);
					if ((sCode != "BOFD") && (sCode != "PMOS") && (sCode != "TCHK"))
					{
						return true;
					}

					// Only BOFD files continue to be loaded after the outgoing copy is made; PMOS
					// and TCHK files stop after it.
					ingest = (sCode == "BOFD");

					Benchmark total = new Benchmark();
					Benchmark timer1 = new Benchmark(false);
					Benchmark timer2 = new Benchmark(false);
					Benchmark timer3 = new Benchmark(false);

					DateTime now = DateTime.Now;
					string tempDir = Path.Combine(ServiceSettings.m_strInboundX937WorkDir, String.Format("{0}.{1}",
						now.ToYYYYMMDD(), now.ToString("HH.mm.ss")));
					auditInfo.TechyInfo = string.Format("WorkDir:{0} X9LibTries:{1} X9LibSleepMs:{2}", tempDir, X9Settings.X9LibTries, X9Settings.X9LibSleepMs);
					auditInfo.ForceTechyInfo = true;

					auditInfo.LogInformationMessage("Starting to remove account numbers and 68 records...");

					if (result)
					{
						try
						{
							// The output name carries the code and the same date and time as the
							// work subfolder, so both can be matched in the logs.
							string sFilename = string.Format("DALSANO{0}_{1}.{2}.DAT",
								sCode, now.ToYYYYMMDD(), now.ToString("HH.mm.ss"));

							destFile = Path.Combine(tempDir, sFilename);

							X9Lib.X9Lib lib = new X9Lib.X9Lib();
							// Up to X9LibTries attempts, each with a new X9Lib. A result of
							// success, records found or file records not found counts as done. Any
							// other result sleeps X9LibSleepMs and retries, while an exception
							// retries at once without sleeping.
							for (int nLoop = 0; nLoop < X9Settings.X9LibTries; nLoop++)
							{
								try
								{

									lib = new X9Lib.X9Lib();
									lib.WorkingDirectory = tempDir;
									lib.DestinationFile = destFile;
									timer1.Start();
									string sReference;
									int nReference;
									X9Result res = lib.ConvertFrom937Ex(iclFilename, X9CharType.EBCDIC, X9ByteOrder.BigEndian,
										X9ByteOrder.BigEndian, false, false, "68", out sReference, out nReference);
									timer1.Stop();

									switch (res)
									{
										case X9Result.eX9Success:
										case X9Result.eX9FileRecordsNotFound:
										case X9Result.eX9RecordsFound:
										result = true;
											break;
										default:
											result = false;
											break;
									}

									if (result)
									{
										break;
									}
									else
									{
										auditInfo.LogWarningMessage(string.Format("Error with removing 68 records. {0}. Retrying...", res));
										Thread.Sleep(X9Settings.X9LibSleepMs);
									}
								}
								catch (Exception ex)
								{
									result = false;
									auditInfo.LogWarningMessage(string.Format("Error with removing 68 records. {0}. Retrying...", ex.Message));
								}
							}

							// After the last failed attempt, the message includes the last X9Lib's
							// LastMessage.
							if (!result)
							{
								auditInfo.LogErrorMessage("Unable to remove record 68s from " +
									iclFilename + ". " + lib.LastMessage);
							}

							if (!result)
							{
								Notification.Error("File", auditInfo.LastMessage);
							}
						}
						catch (Exception ex)
						{
							timer1.Stop();
							auditInfo.LogErrorMessage(ex, string.Format(
								"Unable to remove record 68s from {0} into {1}.", iclFilename,
								destFile));

							Notification.Error("File", auditInfo.LastMessage);
							result = false;
						}
					}

					if (result)
					{
						timer2.Start();
						// Runs only if the 68-record step succeeded, on the file it produced, with
						// the same retry rules: a false result sleeps before the next try, and an
						// exception does not.
						for (int nLoop = 0; nLoop < X9Settings.X9LibTries; nLoop++)
						{
							try
							{
								result = X9Loader.RemoveAccountNums(new LoadOptions { WorkFolder = tempDir }, destFile);
								if (result)
								{
									break;
								}
								else
								{
									auditInfo.LogWarningMessage("Error with removing account numbers. Retrying...");
									Thread.Sleep(X9Settings.X9LibSleepMs);
								}
							}
							catch (Exception ex)
							{
								result = false;
								auditInfo.LogWarningMessage(string.Format("Error with removing account numbers. {0}. Retrying...", ex.Message));
							}
						}

						timer2.Stop();
					}

					string newFileName = "";
					if (result)
					{
						timer3.Start();
						// The outgoing file is moved only if both stripping steps succeeded; the
						// returned name is reported in the success message.
						newFileName = axFile.MoveFileUsingTemp(destFile, X9Settings.OutboundBOFDFolder, true);
						timer3.Stop();
					}

					auditInfo.Benchmark = string.Format("TotalOutgoingBOFD:{0} Remove68:{1} RemoveAccounts:{2} MoveFile:{3}",
						total.DurationNoSpace, timer1.DurationNoSpace, timer2.DurationNoSpace, timer3.DurationNoSpace);

					if (result)
					{
						auditInfo.LogInformationMessage(
							string.Format("Successfully removed account numbers and 68 records. Created {0}.",
							newFileName));

						Notification.Success(sCode + " File Created", auditInfo.LastMessage);
					}
					else
					{
						auditInfo.LogErrorMessage(string.Format(
							"Processing aborted. Unable to create outgoing BOFD ICL file {0}.", newFileName));
						Notification.Error(sCode + " File", auditInfo.LastMessage);
					}
				}
				catch (Exception ex)
				{
					auditInfo.LogErrorMessage(ex, string.Format(
						"Processing aborted. Error creating outgoing {0} ICL file for {1}", sCode,
						iclFilename));

					Notification.Error(sCode + " File", auditInfo.LastMessage);
					result = false;
				}
			}

			return result;
		}

    } // End of PreFileLoadTaskWorker class : BaseTaskWorker<PreFileLoadTask>
}  // End of namespace X9SQL
