using System;

namespace MelsaRia.X9SQL.Maintain
{
	/// <summary>
	/// How long X9Maintain's purge keeps files, items and logs; the host fills it from its
	/// settings. Log purging is off until EnableLogPurge is set.
	/// </summary>
	public class PurgeOptions
	{
		public DateTime PurgeTime { get; set; } = DateTime.Today;
		public int DaysToKeepFilesInDatabase { get; set; } = 500;
		public int DaysToKeepReturnFilesInDatabase { get; set; } = 1000;
		public int DaysToKeepFilesOnDisk { get; set; } = 500;
		public int DaysToKeepWorkFilesOnDisk { get; set; } = 1;
		public int DaysToKeepReturnFilesOnDisk { get; set; } = 1000;
		public int DaysToKeepExportFilesOnDisk { get; set; } = 10;
		public int MinutesToKeepIncompleteFiles { get; set; } = 60;

		public bool EnableLogPurge { get; set; }
		public int DaysToKeepItemLogs { get; set; } = 10;
		public int DaysToKeepInfoLogs { get; set; } = 10;
		public int DaysToKeepWarningLogs { get; set; } = 10;
		public int DaysToKeepErrorLogs { get; set; } = 10;
		public int DaysToKeepTechyLogs { get; set; } = 10;
		public int DeleteLogBlockSize { get; set; } = 1000;
		public int NumberOfLogDeletes { get; set; } = 100;
		public int WaitBetweenLogsDeletesMs { get; set; } = 100;

		/// <summary>
		/// The log settings as one line, for the purge's log entry.
		/// </summary>
		public string LogOptionText
		{
			get
			{
				return string.Format("EnableLogPurge:{0} Item:{1} Info:{2} Warning:{3} Error:{4} Techy:{5} BlockSize:{6} Deletes:{7} WaitMs:{8}",
					EnableLogPurge, DaysToKeepItemLogs, DaysToKeepInfoLogs, DaysToKeepWarningLogs, DaysToKeepErrorLogs,
					DaysToKeepTechyLogs, DeleteLogBlockSize, NumberOfLogDeletes, WaitBetweenLogsDeletesMs);
			}
		}
	}
}
