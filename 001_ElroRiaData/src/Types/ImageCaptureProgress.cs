/*
 * Holds the string constants used for capture progress reporting: step and count keys, a "="
 * delimiter, and names for the scanner source and the save, analyze, error and cancel steps. It
 * has no behavior, so consumers must match the exact text.
 */
namespace ElroRia.Data.Types
{
    public class ImageCaptureProgress
    {
        public const string Delimiter = "=";
        public const string Start = "Start";
        public const string Stop = "Stop";
        public const string Count = "Count";
        public const string Batch = "Batch";
        public const string TotalItems = "TotalItems"; // for reporting out the number of checks and non-checks processed
        public const string ChecksFound = "ChecksFound";
        public const string NonchecksFound = "NonchecksFound";
        /// <summary>
        /// MicrComplete "MICR" and CarComplete "CAR" are prefixes of MicrOk and CarOk, so matching
        /// these keys with StartsWith would confuse them; compare whole keys instead.
        /// </summary>
        public const string MicrComplete = "MICR";
        public const string MicrOk = "MICROK";
        public const string CarComplete = "CAR";
        public const string CarOk = "CAROK";
        public const string Exceptions = "Exceptions";
        public const string Cancel = "Cancel";
        public const string ImageSource = "ImageSource";

        public const string Scanner = "Scanner";

        public const string SaveToDatabase = "Save";
        public const string ImageAnalysis = "Analyze";

        public const string CaptureError = "Error";
        public const string CouponsFound = "CouponsFound";
        public const string MicrCorrections = "MicrCorrections";
    }
}
