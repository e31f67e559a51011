/*
 * Deletes files and moves items between categories and statuses, logging each action through
 * DBLogger. DeleteFile either flags a file for background deletion or deletes it at once, and
 * throws after logging any failure. MoveItemsInFile instead logs failures and returns 0.
 */
using System;
using MelsaRia.Internal;

namespace MelsaRia.X9SQL.Maintain
{
	public class X9MaintainClient
	{
		private static void SetupLog(ref DBLogger log, long _FileID, string _FileName)
		{
			log.FileID = _FileID;
			log.AuditType = EAuditType.Purge;
			if (string.IsNullOrEmpty(_FileName))
			{
				log.Subject = "Delete File";
			}
			else
			{
				log.Subject = $"Delete {_FileName}";
			}
		}

		public static void DeleteFile(ConnectionInfo conn, long _FileID, bool force)
		{
			DBLogger dbLogger = new DBLogger("Delete File");
			dbLogger.AuditType = EAuditType.Purge;
			try
			{
				// The first call tags the log before GetFileInfo, which takes the logger by
				// reference. The second call adds the file name that GetFileInfo returned.
				SetupLog(ref dbLogger, _FileID, null);
				FileHelper.GetFileInfo(_FileID, conn, ref dbLogger, out var fileName, out var _);
				SetupLog(ref dbLogger, _FileID, fileName);
				Benchmark benchmark = new Benchmark();
				SqlOptions sqlOptions = new SqlOptions(conn);
				sqlOptions.CommandTimeout = 5000;
				sqlOptions.LogOn = false;
				sqlOptions.NumberOfTries = 1;
				// With background deletion on, only a forced call deletes immediately; otherwise
				// the file is just flagged.
				if (X9Settings.BackgroundDelete && !force)
				{
					DbFile.FlagForDeletion(sqlOptions, _FileID);
					dbLogger.Benchmark = benchmark.Duration;
					dbLogger.LogInformationMessage("Starting to delete file.");
				}
				else
				{
					DbFile.DeleteFile(sqlOptions, _FileID);
					dbLogger.Benchmark = benchmark.Duration;
					if (X9Settings.BackgroundDelete)
					{
						dbLogger.LogInformationMessage("Completed deleting file.");
					}
					else
					{
						dbLogger.LogInformationMessage("Successfully deleted file.");
					}
				}
			}
			catch (Exception ex)
			{
				// A delete conflict is reported as the file being linked to another file and
				// thrown as a new exception carrying the logged text. Other errors are logged and
				// rethrown unchanged.
				if (ex.Message.Contains("DELETE statement conflicted"))
				{
					dbLogger.TechyInfo = ex.Message;
					dbLogger.LogErrorMessage("File cannot be deleted because it is linked to another file.");
					throw new Exception(dbLogger.LastMessage);
				}
				dbLogger.LogErrorMessage(ex.Message);
				throw;
			}
		}

		public static int MoveItemsInFile(long? fileID, int fromCategoryID, int toCategoryID, EItemStatus fromStatus, EItemStatus toStatus, ERoutingRule routingRule)
		{
			int? num = 0;
			DBLogger dbLogger = new DBLogger();
			try
			{
				// A missing ID throws inside the try, so it is logged and the method returns 0.
				if (!fileID.HasValue)
				{
					throw new Exception("FileID not set");
				}
				SqlOptions options = DbCommon.GetOptions();
				num = DbItem.MoveItemsInFile(options, fileID.Value, fromCategoryID, toCategoryID, fromStatus, toStatus, routingRule);
				dbLogger.LogInformationMessage($"Moved {num} items from {fromStatus} to {toStatus}.");
			}
			catch (Exception ex)
			{
				dbLogger.LogErrorMessage(ex, "Unable to move items to the exception subqueue.");
			}
			// A null count from DbItem or any failure yields 0.
			return num.GetValueOrDefault();
		}
	}
}
