/*
 * Carries one item account's editable values between a stored ItemAccountInfo record and an
 * editing surface. The parameterless constructor seeds a blank new row with zero amounts, while
 * the second copies an existing record, formats its amounts as two-decimal strings for editing,
 * and maps missing close or charged-off statuses to NotClosed and NotChargedOff.
 */
namespace MelsaRia.X9SQL.DTOs
{
	public class AccountDto
	{
		public bool IsNew { get; set; }

		public long? ItemAccountID { get; set; }
		public bool IsPrimary { get; set; }

		public string AccountNumber { get; set; }
		/// <summary>
		/// The copy constructor loads this from the same AccountNum as AccountNumber, so the two
		/// differ only if one of them is changed after construction.
		/// </summary>
		public string OriginalAccountNumber { get; set; }
		public string AccountType { get; set; }
		public string AccountSubType { get; set; }
		public bool HasAccountSubType { get { return !string.IsNullOrEmpty(AccountSubType); } }

		public decimal? DebitAmount { get; set; }
		/// <summary>
		/// Text form of DebitAmount, set only by the constructors: an amount of 12.5 becomes
		/// "12.50". Nothing here parses it back into DebitAmount.
		/// </summary>
		public string DebitAmountEdit { get; set; }

		public decimal? FeeAmount { get; set; }
		public string FeeAmountEdit { get; set; }

		public decimal? AvailableBalance { get; set; }

		public ECloseStatus SplitCloseStatus { get; set; }
		public string StatusText { get; set; }
		public string LetterText { get; set; }
		public ECloseStatus? TargetCloseStatus { get; set; }
		public EChargedOffStatus? ChargedOffStatus { get; set; }

		public AccountDto()
		{
			IsNew = true;
			DebitAmountEdit = "0.00";
			DebitAmount = 0.0m;
			FeeAmount = 0.0m;
			FeeAmountEdit = "0.00";
		}

		/// <summary>
		/// IsNew is left false here, which marks the account as loaded from a record. A null Amount
		/// or FeeAmount leaves the matching Edit string null rather than "0.00".
		/// </summary>
		public AccountDto(ItemAccountInfo accountInfo)
		{
			ItemAccountID = accountInfo.ItemAccountID;
			IsPrimary = accountInfo.IsPrimary.GetValueOrDefault();
			AccountType = accountInfo.GetAccountTypeWithFallback();
			AccountSubType = accountInfo.AccountSubType;

			AccountNumber = accountInfo.AccountNum;
			OriginalAccountNumber = accountInfo.AccountNum;
			DebitAmount = accountInfo.Amount;
			FeeAmount = accountInfo.FeeAmount;

			if (DebitAmount.HasValue)
				DebitAmountEdit = DebitAmount.Value.ToString("F2");

			if (FeeAmount.HasValue)
				FeeAmountEdit = FeeAmount.Value.ToString("F2");

			SplitCloseStatus = accountInfo.SplitCloseStatus == null ? ECloseStatus.NotClosed :
				accountInfo.SplitCloseStatus.Value;

			StatusText = accountInfo.StatusText;
			LetterText = accountInfo.LetterText;
			TargetCloseStatus = accountInfo.TargetCloseStatus;
			ChargedOffStatus = accountInfo.ChargedOffStatus == null ? EChargedOffStatus.NotChargedOff :
				accountInfo.ChargedOffStatus.Value;

			AvailableBalance = accountInfo.AvailableBalance;
		}
	}
}
