/*
 * Builds the report parameters for a return notification letter when the account is not overdrawn.
 * The constructor records the data text and validates it. It then keeps the fee for the title and
 * passes sanitized reference and account numbers, with the other fields, to SetReportParameters.
 */
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Reports
{
	public class ReturnNotificationNonOverdrawnReport : SsrsReportBase
	{
		private decimal FeeAmount { get; set; }

		public ReturnNotificationNonOverdrawnReport(ReturnNotificationData data)
		{
			// DataText is assigned before Validate, so it is already set if validation throws.
			DataText = data.ToString();
			data.Validate();
			this.FeeAmount = data.FeeAmount;

			// FederallyInsured formats X9Settings.LetterFederallyInsuredText with this letter's
			// own code.
			SetReportParameters(
				new Dictionary<string, object>()
				{
					{ "ReferenceNumber", SanitizeReferenceNumber(data.ReferenceNumber)},
					{ "MemberName", data.MemberName},
					{ "MemberAddress", data.MemberAddress},
					{ "ReturnReason", data.ReturnReason},
					{ "AccountType", data.AccountType},
					{ "AccountNumber", SanitizeAccount(data.AccountNumber)},
					{ "Amount", data.Amount },
					{ "DeductedAmount", data.DeductedAmount },
					{ "FeeAmount", data.FeeAmount },
					{ "ItemCategoryName", data.ItemCategoryName },
					{ "RRN", data.RRN },
					{ "DepositDateText", data.DepositDateText},
					{ "FederallyInsured", string.Format(X9Settings.LetterFederallyInsuredText, "DALSANO1") }
				});
		}

		protected override string GetReportTitle()
		{
			// A fee of zero or less selects the no-fee title.
			if (FeeAmount > 0)
			{
				return "Return Notification Non Overdrawn";
			}
			else
			{
				return "Return Notification Non Overdrawn With No Fee";
			}
		}

		protected override string GetReportId()
		{
			return "na";
		}
	}
}
