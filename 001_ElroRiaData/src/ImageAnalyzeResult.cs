/*
 * Combines a MICR read result and a verifier result: it is an error if either one is, and its
 * messages join both, MICR first, separated by a space.
 */
namespace ElroRia.Data
{
    public class ImageAnalyzeResult
    {
        public Result MicrReadResult { get; set; } = new Result();
        public Result VerifierResult { get; set; } = new Result();
        public bool IsError => MicrReadResult.IsError || VerifierResult.IsError;
        public string InfoMessage => string.Format("{0} {1}", MicrReadResult.InfoMessage, VerifierResult.InfoMessage);
        public string ErrorMessage => string.Format("{0} {1}", MicrReadResult.ErrorMessage, VerifierResult.ErrorMessage);
    }
}
