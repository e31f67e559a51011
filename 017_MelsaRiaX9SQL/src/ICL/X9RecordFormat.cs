namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Layout variant of the type 61 and 68 records, stored per channel (_Channel.Source61Version,
	/// Source68Version, ...). 0, the column's default, is AmpVersion1, the layout Format68 takes outside
	/// the MINEVEL system mode.
	/// </summary>
	public enum X9RecordFormat
	{
		AmpVersion1 = 0,
		AmpVersion2 = 1,
		AmpVersion3 = 2,
		WellsFargo937 = 3,
		WellsFargo936 = 4,
		MINEVEL = 5
	}
}
