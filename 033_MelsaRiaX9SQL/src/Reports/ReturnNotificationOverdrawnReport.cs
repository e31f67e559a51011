/*
 * Builds the report parameters for a return notification letter when the account is overdrawn. It
 * matches the non-overdrawn letter except that it also passes OverdrawnAmount and formats the
 * federally insured text with its own code.
 */
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Reports
{
	public class ReturnNotificationOverdrawnReport : SsrsReportBase
	{
		private decimal FeeAmount { get; set; }

		public ReturnNotificationOverdrawnReport(ReturnNotificationData data)
		{
			DataText = data.ToString();
			// Validate runs before SanitizeReferenceNumber and SanitizeAccount, which would throw
			// on null. An already masked account such as "************3456" is 16 characters long,
			// so it comes out as XXXX-XXXX-XXXX-3456.
			data.Validate();
			FeeAmount = data.FeeAmount;

			SetReportParameters(
				new Dictionary<string, object>()
				{
					{ "ReferenceNumber", SanitizeReferenceNumber(data.ReferenceNumber) },
					{ "MemberName", data.MemberName},
					{ "MemberAddress", data.MemberAddress},
					{ "ReturnReason", data.ReturnReason},
					{ "AccountType", data.AccountType},
					{ "AccountNumber", SanitizeAccount(data.AccountNumber)},
					{ "Amount", data.Amount },
					{ "DeductedAmount", data.DeductedAmount },
					{ "FeeAmount", data.FeeAmount },
					{ "OverdrawnAmount", data.OverdrawnAmount },
					{ "ItemCategoryName", data.ItemCategoryName },
					{ "RRN", data.RRN },
					{ "DepositDateText", data.DepositDateText},
					{ "FederallyInsured", string.Format(X9Settings.LetterFederallyInsuredText, "DALSANO2") }
				});
		}

		protected override string GetReportTitle()
		{
			// A fee of zero or less selects the no-fee title.
			if (FeeAmount > 0)
			{
				return "Return Notification Overdrawn";
			}
			else
			{
				return "Return Notification Overdrawn With No Fee";
			}
		}

		protected override string GetReportId()
		{
			return "na";
		}
	}
}
