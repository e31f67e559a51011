/*
 * Pairs a batch with the cash letter format used for image capture.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;

namespace ElroRia.Data.Types
{
    public class CaptureImagesEventArgs
    {
        public Batch Batch { get; set; }

        public CashLetterFormat CashLetterFormat { get; set; }

    }
}
