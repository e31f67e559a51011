namespace MelsaRia.X9SQL.Query
{
	/// <summary>
	/// The field-tag type of queries that take no field criteria.
	/// </summary>
	public enum EmptyFieldTag
	{
	}
}
