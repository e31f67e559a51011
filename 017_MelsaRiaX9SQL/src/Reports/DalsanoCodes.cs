namespace MelsaRia.X9SQL.Reports
{
	/// <summary>
	/// Codes the Dalsano reports pass as query parameters (ReportQueries), stored in the X9ImageClearing
	/// tables: item statuses (EItemStatus), audit types (EAuditType) and log types (ELogType).
	/// </summary>
	public enum StatusCodes
	{
		/// <summary>EItemStatus.Completed, the 10 that SecurityCacsReport passes for the same parameter.</summary>
		Completed = 10,
		/// <summary>EItemStatus.LateReturns.</summary>
		LateReturns = 16
	}

	/// <summary>
	/// Federal is EAuditType.UpdateSubQueue: the log entry of an item's move to the late returns sub queue.
	/// </summary>
	public enum UpdateSubQueueID
	{
		Federal = 129
	}

	/// <summary>
	/// Picked is ELogType.ItemInformation, the 4 that DalsanoReturnsReport passes for the same parameter.
	/// </summary>
	public enum ItemInformationLogTypeID
	{
		Picked = 4
	}
}
