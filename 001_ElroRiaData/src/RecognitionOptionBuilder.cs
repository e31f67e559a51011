/*
 * Turns a recognition mode into a recognition option string and reports which mode lets the option
 * string be set directly. Custom is the only mode that check reports as enabled, and for Custom
 * the builder returns an empty string.
 */
namespace ElroRia.Data
{
    public class RecognitionOptionBuilder
    {
        public const string DefaultRecognitionOption = "C=nQ=0R";
        public const Types.RecognitionModes DefaultRecognitionMode = Types.RecognitionModes.Custom;

        /// <summary>
        /// The result starts empty and stays empty for MixedMode, Custom and any enum value without
        /// a case. CheckScanner and Remittance get the same string, and only Camera reads useSobel,
        /// which chooses between two camera strings.
        /// </summary>
        public string BuildRecognitionOption(Types.RecognitionModes recognitionMode, bool useSobel)
        {
            string recognitionOption = string.Empty;

            switch (recognitionMode)
            {
                case Types.RecognitionModes.MixedMode:
                    recognitionOption = string.Empty;
                    break;
                case Types.RecognitionModes.CheckScanner:
                    recognitionOption = "RQ=-1M=80";
                    break;
                case Types.RecognitionModes.Remittance:
                    recognitionOption = "RQ=-1M=80";
                    break;
                case Types.RecognitionModes.PageScanner:
            
                    recognitionOption = "CRQ=-1M=85";
                    break;
                case Types.RecognitionModes.Camera:
                    
                    if(useSobel ==true)
                    {
                        recognitionOption = "CARQ=0M=85";
                    }
                    else
                    {
                        recognitionOption = "CTRQ=0M=85";
                    }
                    break;
                case Types.RecognitionModes.Custom:
                    break;
            }

            return recognitionOption;
        }

        /// <summary>
        /// Gives true only for Custom, and false for every other mode, MixedMode included.
        /// </summary>
        public bool IsRecognitionOptionStringEnabled(Types.RecognitionModes recognitionMode)
        {
            bool recognitionOptionStringEnabled = false;

            if (recognitionMode == Types.RecognitionModes.Custom)
            {
                recognitionOptionStringEnabled = true;
            }

            return recognitionOptionStringEnabled;
        }
    }
}
