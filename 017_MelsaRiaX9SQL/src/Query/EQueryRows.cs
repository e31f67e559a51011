namespace MelsaRia.X9SQL.Query
{
	/// <summary>
	/// Defines the way result data rows are fetched.
	/// </summary>
	public enum EQueryRows
	{
		/// <summary>
		/// all rows (the default)
		/// </summary>
		All,

		/// <summary>
		/// most recently top paged rows
		/// </summary>
		ByTop,

		/// <summary>
		/// start/end based rows
		/// </summary>
		ByStartEnd,
	}
}
