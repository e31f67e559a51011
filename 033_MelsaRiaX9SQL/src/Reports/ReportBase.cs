/*
 * Base for every report: subclasses supply the title and generation, and inherit filename building
 * and the masking of account and reference numbers. SanitizeField sends only DepositAccount,
 * Account and ReferenceNumber string values to the masking helpers and passes everything else
 * through unchanged.
 */
using System;
using System.Configuration;
using System.Linq;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Reports
{
	public abstract class ReportBase
	{
		protected abstract string GetReportTitle();

		public abstract void GenerateReport(ExportOptions exportOptions, string filename = null);

		public virtual string GetReportFilename(ExportOptions exportOptions, string extension)
		{
			// Spaces are stripped from the title and the local time is appended; for example,
			// title "A B" with extension csv gives AB_yyyyMMdd.HH.mm.ss.csv filled with the
			// current time.
			return $"{GetReportTitle().Replace(" ", "")}_{DateTime.Now:yyyyMMdd.HH.mm.ss}.{extension}";
		}

		protected virtual object SanitizeField(string fieldName, object fieldValue)
		{
			if (fieldName != "DepositAccount" && fieldName != "Account" && fieldName != "ReferenceNumber")
			{
				return fieldValue;
			}

			if ((fieldValue == null) || (fieldValue == DBNull.Value) || (!(fieldValue is string)))
			{
				return fieldValue;
			}

			return fieldName.Equals("ReferenceNumber") ? SanitizeReferenceNumber((string)fieldValue) : SanitizeAccount((string)fieldValue);
		}

		protected string SanitizeAccount(string account)
		{
			string origAccount = account;
			// Dashes and spaces are removed before the length test, so "1234-5678-9012-3456"
			// counts as 16 characters. Any other length returns the input untouched.
			account = account.Trim().Replace("-", "").Replace(" ", "");
			if (account.Length != 16)
			{
				return origAccount;
			}

			// When the setting is absent, a built-in comma list is used; a blank setting exempts
			// nothing.
			string exemptPrefixes = ConfigurationManager.AppSettings["ExemptCreditCardNumberPrefixes"] ?? "406315,460847";
			if (!string.IsNullOrWhiteSpace(exemptPrefixes) && exemptPrefixes.Split(',').Any(prefix => account.StartsWith(prefix)))
			{
				return origAccount;
			}

			// Keeps only the last four digits, so 1234567890123456 becomes XXXX-XXXX-XXXX-3456.
			return $"XXXX-XXXX-XXXX-{account.Substring(account.Length - 4)}";
		}

		protected string SanitizeReferenceNumber(string referenceNumber)
		{
			if (referenceNumber.Length <= 4)
			{
				return referenceNumber;
			}

			// For example, "123456789" becomes XXXXX6789. A null input throws, so callers must
			// check for null first.
			return new string('X', referenceNumber.Length - 4) + referenceNumber.Substring(referenceNumber.Length - 4);
		}
	}
}
