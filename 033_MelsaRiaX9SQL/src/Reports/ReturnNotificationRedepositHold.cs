/*
 * Builds the report parameters for a return notification letter about a redeposit hold. Beyond the
 * common fields, it passes the check number, the deposit date, the hold amount, date and day
 * count, and the ordinal HoldNumberOfDaysText. It keeps no fee, so its title is fixed.
 */
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Reports
{
	public class ReturnNotificationRedepositHold : SsrsReportBase
	{
		public ReturnNotificationRedepositHold(ReturnNotificationData data)
		{
			DataText = data.ToString();
			data.Validate();
			// A null or blank check number is sent as "NA", since Validate does not require
			// CheckNumber.
			SetReportParameters(
				new Dictionary<string, object>()
				{
					{ "ReferenceNumber", SanitizeReferenceNumber(data.ReferenceNumber)},
					{ "MemberName", data.MemberName},
					{ "MemberAddress", data.MemberAddress},
					{ "ReturnReason", data.ReturnReason},
					{ "CheckNumber", !string.IsNullOrWhiteSpace(data.CheckNumber) ? data.CheckNumber : "NA"},
					{ "DepositDate", data.DepositDate},
					{ "DepositDateText", data.DepositDateText},
					{ "AccountType", data.AccountType},
					{ "AccountNumber", SanitizeAccount(data.AccountNumber)},
					{ "Amount", data.Amount },
					{ "HoldAmount", data.HoldAmount },
					{ "HoldDate", data.HoldDate },
					{ "HoldNumberOfDays", data.HoldNumberOfDays },
					{ "ItemCategoryName", data.ItemCategoryName },
					{ "RRN", data.RRN },
					{ "FederallyInsured", string.Format(X9Settings.LetterFederallyInsuredText, "DALSANO3") },
					{ "HoldNumberOfDaysText", data.HoldNumberOfDaysText }
				});
		}

		protected override string GetReportTitle()
		{
			return "Return Notification Redeposit Hold";
		}

		protected override string GetReportId()
		{
			return "na";
		}
	}
}
