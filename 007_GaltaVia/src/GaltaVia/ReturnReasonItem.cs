/*
 * Holds one return reason as display text plus two codes, and derives a combined key from those
 * codes.
 */
namespace GaltaVia
{
    public class ReturnReasonItem
    {
        public string ReturnText { get; set; }
        public string ReturnCode { get; set; }
        public string CatalystReturnCode { get; set; }

        public ReturnReasonItem(string returnText, string returnCode, string catalystReturnCode)
        {
            ReturnText = returnText;
            ReturnCode = returnCode;
            CatalystReturnCode = catalystReturnCode;
        }

        public string Key
        {
            get
            {
                // Joins the two codes with no separator, so "R1" and "C5" give "R1C5"; a null code
                // is formatted as an empty string.
                return string.Format("{0}{1}", ReturnCode, CatalystReturnCode);
            }
        }
    }
}
