/*
 * Holds the fields of one record 28 and writes them as a single comma-separated line. Each text
 * field is cut or space-padded to its fixed width by Fit, so the text columns keep their widths
 * whatever length the properties have.
 */
using System;

namespace MelsaRia.CsvFile.Model
{
    /// <summary>
    /// Check Detail Addendum C (record 28) as one line of an X9 CSV file: one column per field,
    /// field 1 (the record type) first, each field at its X9.37 width.
    /// </summary>
    public class Record28
    {
        public int CheckDetailAddendumCRecordNumber { get; set; }
        public string EndorsingBankRoutingNumber { get; set; } = "";
        public DateTime EndorsingBankEndorsementDate { get; set; }
        public string EndorsingBankItemSequenceNumber { get; set; } = "";
        public string TruncationIndicator { get; set; } = "";
        public string EndorsingBankConversionIndicator { get; set; } = "";
        public string EndorsingBankCorrectionIndicator { get; set; } = "";
        public string ReturnReason { get; set; } = "";
        public string UserField { get; set; } = "";
        public string EndorsingBankIdentifier { get; set; } = "";

        public string ToCsvLine()
        {
            // There are twelve columns: a record number of 3 gives "03", though values above 99
            // keep all their digits; the date is written as yyyyMMdd, and the last column is 20
            // spaces.
            return string.Join(",", new[]
            {
                "28",
                CheckDetailAddendumCRecordNumber.ToString("00"),
                Fit(EndorsingBankRoutingNumber, 9),
                EndorsingBankEndorsementDate.ToString("yyyyMMdd"),
                Fit(EndorsingBankItemSequenceNumber, 15),
                Fit(TruncationIndicator, 1),
                Fit(EndorsingBankConversionIndicator, 1),
                Fit(EndorsingBankCorrectionIndicator, 1),
                Fit(ReturnReason, 1),
                Fit(UserField, 19),
                Fit(EndorsingBankIdentifier, 1),
                new string(' ', 20),
            });
        }

        static string Fit(string s, int width)
        {
            s = s ?? "";
            // Null counts as empty; at width 4, "AB" gives "AB  " and "ABCDE" gives "ABCD".
            return s.Length > width ? s.Substring(0, width) : s.PadRight(width);
        }
    }
}
