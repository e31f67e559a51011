namespace MelsaRia.Scanner.PaniniScanner
{
	/// <summary>
	/// The check scanner a user captures paper items with (_User.ScannerType); 0 is none.
	/// </summary>
	public enum ScannerType
	{
		None = 0,
		MIdeal = 1
	}
}
