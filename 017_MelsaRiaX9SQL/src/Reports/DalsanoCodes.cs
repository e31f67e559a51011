namespace MelsaRia.X9SQL.Reports
{
	/// <summary>
	/// Codes of the customer's own database that the Dalsano reports pass as query parameters.
	/// </summary>
	public enum StatusCodes
	{
		Completed,
		LateReturns
	}

	public enum UpdateSubQueueID
	{
		Federal
	}

	/// <summary>
	/// Picked is the 4 that DalsanoReturnsReport passes for the same parameter.
	/// </summary>
	public enum ItemInformationLogTypeID
	{
		Picked = 4
	}
}
