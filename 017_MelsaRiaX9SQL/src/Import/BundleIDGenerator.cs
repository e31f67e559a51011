using System.Data.Linq;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.Systems;

namespace MelsaRia.X9SQL.Import
{
	internal class BundleIDGenerator : BaseIDGenerator
	{
		public BundleIDGenerator() { CounterType = ECounterType.ResetDaily; }

		public override void ValidateFormat(string Format)
		{
			// Whether or not Format Bundle ID is valid is no longer important, we are ignoring the Format when/if used during an upload.
		}

		public override int LastIdFromYesterday()
		{
			using (var dc = new X9RetryDataContext(DBConnection))
			{
				long? yesterdayLastBundleID = dc._fnLastBundleIDFromYesterday();
				// Throws if the function returns null, and values above int.MaxValue do not fit
				// the int result.
				return (int)yesterdayLastBundleID.Value;
			}
		}

		public override string GenerateID()
		{
			// Pads to seven digits, so counter 42 becomes "RET0000042"; Format is not used.
			return string.Format("RET{0:0000000}", GetCounter());
		}
	}
}
