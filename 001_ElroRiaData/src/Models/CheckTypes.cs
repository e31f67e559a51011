/*
 * A plain data record for a check type: name, suspense and deposit accounts, description, profit
 * center, general ledger account, inactive and agent flags, company, export type, ICL format
 * number, desk code, and generic custom string, amount, boolean, integer and date-time fields. It
 * has no behavior of its own.
 */
namespace ElroRia.Data.Models
{
    public class CheckTypes
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string SuspenseAccount { get; set; }
        public string DepositAccount { get; set; }
        public string Description { get; set; }
        public string ProfitCenter { get; set; }
        public string GeneralLedgerAccount { get; set; }
        public bool Inactive { get; set; }
        public bool IsAgent { get; set; }
        public string Company { get; set; }
        public string ExportType { get; set; }
        /// <summary>
        /// Kept as a raw nullable int, as CashLetterFormat.IclFormatType is, rather than the
        /// IclFormatType enum.
        /// </summary>
        public int? IclFormatType { get; set; }
        public string DeskCode { get; set; }
        public string CustomString1 { get; set; }
        public string CustomString2 { get; set; }
        public string CustomString3 { get; set; }
        public string CustomString4 { get; set; }
        public decimal? CustomAmount1 { get; set; }
        public decimal? CustomAmount2 { get; set; }
        public bool? CustomBool1 { get; set; }
        public bool? CustomBool2 { get; set; }
        public long? CustomInteger1 { get; set; }
        public long? CustomInteger2 { get; set; }
        public System.DateTime? CustomDateTime1 { get; set; }
        public System.DateTime? CustomDateTime2 { get; set; }
    }
}
