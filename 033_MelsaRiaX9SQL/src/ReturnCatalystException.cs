/*
 * Reads fixed-width, 94-character return records. A header line and a detail line are held as
 * strings, and each public property cuts one field out of one of them by zero-based offset and
 * length. A caller can pass a line as the detail and call IsHeaderRecord: when the line matches,
 * it is copied into Header, so the business-date property reads from it afterwards. IsDetailRecord
 * classifies the same held line as a detail record instead.
 */
using System;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Parse a Catalyst file into detail records.
    /// </summary>
    public class ReturnCatalystException
    {
        private string Detail { get; set; }
        private string Header { get; set; }

        public int LineNumber { get; set; }
        /// <summary>
        /// Returns characters 38 to 45 of the header record as raw text, with no date conversion,
        /// so any padding or bad digits pass straight through.
        /// </summary>
        public string CashLetterBusinessDateYYYYMMDD
        {
            get
            {
                return ParseHeaderField(38, 8, "CashLetterBusinessDate");
            }
        }

        /// <summary>
        /// Tracer Number -- This is the first reference number returned in detail record.
        /// </summary>
        public string TracerNum
        {
            get
            {
                return ParseDetailField(60, 8, "TracerNum");
            }
        }

        /// <summary>
        /// Auxiliary On Us -- This is the auxilary on us.
        /// </summary>
        public string AuxOnUs
        {
            get
            {
                return ParseDetailField(39, 15, "AuxOnUs");
            }
        }

        public string AccountNum
        {
            get
            {
                // Returns characters 12 to 28 of the detail record. Like every field here it is
                // not trimmed, so padding spaces stay in the value.
                return ParseDetailField(12, 17, "AccountNum");
            }
        }

        public string CheckNum
        {
            get
            {
                return ParseDetailField(54, 6, "CheckNum");
            }
        }

        /// <summary>
        /// Catalyst Return Code -- This is the institution's return reason.
        /// </summary>
        public string CatalystReturnCode
        {
            get
            {
                // Returns characters 89 to 91, the last field read from a 94-character detail
                // record; positions 92 and 93 are not read by any property.
                return ParseDetailField(89, 3, "CatalystReturnCode");
            }
        }
        public ReturnCatalystException(string header, string detail)
        {
            Header = header;
            Detail = detail;
            LineNumber = 0;
        }

        /// <summary>
        /// Any Substring failure is wrapped in an exception that names the field and shows the
        /// whole record and the offsets, and the original stays as InnerException. Failures include
        /// a null Detail, or a start plus length past its end, such as start 89 and length 3 on a
        /// 90-character line.
        /// </summary>
        private string ParseDetailField(int start, int len, string context)
        {
            try
            {
                return Detail.Substring(start, len);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Unable to parse {0} from detail {1}. Start:{2} Length:{3} ", context, Detail, start, len), ex);
            }
        }

        private string ParseHeaderField(int start, int len, string context)
        {
            try
            {
                return Header.Substring(start, len);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Unable to parse {0} from header {1}. Start:{2} Length:{3} ", context, Header, start, len), ex);
            }
        }

        public bool IsDetailRecord()
        {
            if (string.IsNullOrEmpty(Detail))
                return false;

            // A non-empty line of any other length throws rather than returning false, so a
            // wrong-length line stops processing instead of being skipped. A null or empty line
            // simply counts as not a record.
            if (Detail.Length != 94)
                throw new Exception(string.Format("Detail record length is {0} instead of 94", Detail.Length));

            return Detail.StartsWith("696");
        }

        public bool IsHeaderRecord()
        {
            if (string.IsNullOrEmpty(Detail))
                return false;

            if (Detail.Length != 94)
                throw new Exception(string.Format("Header record length is {0} instead of 94", Detail.Length));

            // The header test reads the candidate line from Detail. On a match it stores that line
            // as Header, so the header-based property can be read from it afterwards.
            bool foundHeader = Detail.StartsWith("5290");
            if (foundHeader)
                Header = Detail;

            return foundHeader;
        }
    }
}
