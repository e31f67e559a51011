/*
 * Holds the values for one return notification letter and checks that the required ones are
 * present. Setting AccountNumber masks all but its last four characters at once, so the field only
 * ever holds the masked form; ReferenceNumber is stored as given. The letter reports call ToString
 * first to record the data, then Validate, which throws on the first missing required field. They
 * also read HoldNumberOfDaysText, an ordinal derived from HoldNumberOfDays.
 */
using System;
using System.Text;

namespace MelsaRia.X9SQL.Reports
{
	public class ReturnNotificationData
	{
		private string _referenceNumber;
		private string _accountNumber;

		public string MemberName { get; set; }

		public string MemberAddress { get; set; }

		public string ReturnReason { get; set; }

		public string CheckNumber { get; set; }

		public DateTime DepositDate { get; set; }

		public string DepositDateText { get; set; }

		public decimal HoldAmount { get; set; }

		public DateTime HoldDate { get; set; }

		public int HoldNumberOfDays { get; set; }

		/// <summary>
		/// Computed from HoldNumberOfDays on each read; it has no setter.
		/// </summary>
		public string HoldNumberOfDaysText
		{
			get
			{
				return GetHoldNumberOfDaysText(HoldNumberOfDays);
			}
		}

		public decimal Amount { get; set; }

		public decimal DeductedAmount { get; set; }

		public decimal FeeAmount { get; set; }

		public decimal OverdrawnAmount { get; set; }

		public string ItemCategoryName { get; set; }

		public string RRN { get; set; }

		public string ReferenceNumber
		{
			get
			{
				return _referenceNumber;
			}
			set
			{
				_referenceNumber = value;
			}
		}

		public string AccountType { get; set; }

		public string AccountNumber
		{
			get
			{
				return _accountNumber;
			}
			set
			{
				// Masking happens on assignment, so "1234567890" is stored as "******7890". Null,
				// blank and values of four characters or fewer are stored unchanged.
				_accountNumber = MaskProperty(value);
			}
		}

		/// <summary>
		/// Checks run in a fixed order and the first blank field throws, so only one missing field
		/// is reported at a time. CheckNumber, DepositDateText, the dates and the amounts are not
		/// checked.
		/// </summary>
		public void Validate()
		{
			if (string.IsNullOrWhiteSpace(ReferenceNumber))
			{
				throw new Exception("Reference/Access number is not set");
			}

			if (string.IsNullOrWhiteSpace(MemberName))
			{
				throw new Exception("Member name is not set");
			}

			if (string.IsNullOrWhiteSpace(MemberAddress))
			{
				throw new Exception("Member address is not set");
			}

			if (string.IsNullOrWhiteSpace(ReturnReason))
			{
				throw new Exception("Return reason is not set");
			}

			if (string.IsNullOrWhiteSpace(AccountType))
			{
				throw new Exception("Account type is not set");
			}

			if (string.IsNullOrWhiteSpace(AccountNumber))
			{
				throw new Exception("Account number is not set");
			}

			if (string.IsNullOrWhiteSpace(ItemCategoryName))
			{
				throw new Exception("Item category name is not set");
			}

			if (string.IsNullOrWhiteSpace(RRN))
			{
				throw new Exception("RRN is not set");
			}
		}

		private string MaskProperty(string str)
		{
			if (string.IsNullOrWhiteSpace(str) || str.Length <= 4)
			{
				return str;
			}

			return new string('*', str.Length - 4) + str.Substring(str.Length - 4);
		}

		private string GetHoldNumberOfDaysText(int holdNumberOfDays)
		{
			string result = string.Empty;
			// Days 1 to 6 map to ordinal words and 0 to an empty string. Every other value,
			// negatives included, becomes the number plus "th", so 7 gives "7th".
			switch (holdNumberOfDays)
			{
				case 0:
					result = string.Empty;
					break;

				case 1:
					result = "first";
					break;

				case 2:
					result = "second";
					break;

				case 3:
					result = "third";
					break;

				case 4:
					result = "fourth";
					break;

				case 5:
					result = "fifth";
					break;

				case 6:
					result = "sixth";
					break;

				default:
					result = $"{holdNumberOfDays}th";
					break;
			}

			return result;
		}

		public override string ToString()
		{
			var sbForStringOfObjectData = new StringBuilder();

			try
			{
				// Null text fields print as NA, and unset value-type fields print their defaults,
				// such as DateTime.MinValue for a date. ReferenceNumber, AccountNumber,
				// AccountType and HoldAmount are left out.
				sbForStringOfObjectData.AppendFormat("RRN:{0} ", RRN == null ? "NA" : RRN);
				sbForStringOfObjectData.AppendFormat("ReturnReason:{0} ", ReturnReason == null ? "NA" : ReturnReason);
				sbForStringOfObjectData.AppendFormat("CheckNumber:{0} ", CheckNumber == null ? "NA" : CheckNumber);
				sbForStringOfObjectData.AppendFormat("DepositDate:{0} ", DepositDate);
				sbForStringOfObjectData.AppendFormat("HoldDate:{0} ", HoldDate);
				sbForStringOfObjectData.AppendFormat("HoldNumberOfDays:{0} ", HoldNumberOfDays);
				sbForStringOfObjectData.AppendFormat("Amount:{0} ", Amount);
				sbForStringOfObjectData.AppendFormat("DeductedAmount:{0} ", DeductedAmount);
				sbForStringOfObjectData.AppendFormat("FeeAmount:{0} ", FeeAmount);
				sbForStringOfObjectData.AppendFormat("OverdrawnAmount:{0} ", OverdrawnAmount);
				sbForStringOfObjectData.AppendFormat("ItemCategoryName:{0} ", ItemCategoryName == null ? "NA" : ItemCategoryName);
				sbForStringOfObjectData.AppendFormat("MemberName:{0} ", MemberName == null ? "NA" : MemberName);
				sbForStringOfObjectData.AppendFormat("MemberAddress:{0} ", MemberAddress == null ? "NA" : MemberAddress);
			}
			catch (Exception ex)
			{
				// An exception while formatting is appended to the text instead of propagating, so
				// callers always get a string.
				sbForStringOfObjectData.AppendFormat("Error:{0}", ex.Message);
			}

			return sbForStringOfObjectData.ToString();
		}
	}
}
