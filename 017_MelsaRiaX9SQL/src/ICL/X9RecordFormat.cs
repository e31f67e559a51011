namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Layout variant of the type 61 and 68 records, stored per channel (_Channel.Source61Version,
	/// Source68Version, ...). 0 is the standard layout, which needs no adjustment.
	/// </summary>
	public enum X9RecordFormat
	{
		AmpVersion1 = 1,
		AmpVersion2 = 2,
		AmpVersion3 = 3,
		WellsFargo937 = 4,
		WellsFargo936 = 5,
		MINEVEL = 6
	}
}
