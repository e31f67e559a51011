/*
 * Names endorsing-bank identifier codes 2 and 3; zero, the enum default, has no name.
 */
namespace MelsaRia.X9SQL.Import
{
	public enum EEndorsingBankIdentifier
	{
		OtherReturningBank = 2,
		PayorBank = 3,
	}
}
