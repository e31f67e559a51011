/*
 * One numbered text line within an endorsement zone, with optional font size and bold settings.
 * IsValid resets ErrorMessage and accepts only line numbers of 1 or more, so 0 or a negative
 * number fails.
 */
namespace ElroRia.Data.Models
{
    public class EndorsementZoneLine
    {
        public int EndorsementZoneId { get; set; }

        public short LineNumber { get; set; }

        public string LineText { get; set; }

        public short? FontSize { get; set; }

        public bool? IsBold { get; set; }

        public string ErrorMessage { get; private set; }

        public bool IsValid()
        {
            ErrorMessage = string.Empty;
            var isValid = true;
            if (LineNumber < 1)
            {
                ErrorMessage += " The line number must be 1 or greater.";
                isValid = false;
            }
            return isValid;
        }
    }
}
