using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// The X9 qualifier object: everything X9Lib does, plus the exchange-readiness (qualification)
    /// test with its image quality thresholds and the TIFF corrections.
    /// </summary>
    [ComVisible(true)]
    public interface IX9qLib : IX9Lib
    {
        bool EnableTestAllItems { get; set; }
        bool EnableTestMicrUpsideDown { get; set; }
        bool EnableIRDMicrMatch { get; set; }
        bool DepositSlipAsPCSize { get; set; }
        int MinMicrConfidence { get; set; }
        int NotOriginallyPaperThreshold { get; set; }
        int ConvertOptions { get; set; }

        X9Result TestExchangeReadyEx(string fileName, int correctMask, int testMask, int iqaMask, out int nonConforming, out string report, out int itemCount);
        X9Result TIFFCorrect(string fileName, string destinationFile, int repair);
        X9Result TIFFImageCorrect(string imageFile, string destinationFile, int repair);

        void SetQACompressionSizeParams(int frontMin, int frontMax, int backMin, int backMax);
        void SetQAConfidenceParams(double auxOnUs, double route, double onUs, double amount);
        void SetQADarknessParams(double frontMin, double frontMax, double backMin, double backMax);
        void SetQADimensionParams(double minWidth, double minHeight, double maxWidth, double maxHeight, double maxHeightDelta, double maxWidthDelta);
        void SetQAPCDimensionParams(double minWidth, double minHeight, double maxWidth, double maxHeight);
        void SetQACornerParams(double frontUpperLeft, double frontLowerLeft, double frontUpperRight, double frontLowerRight, double backUpperLeft, double backLowerLeft, double backUpperRight, double backLowerRight);
        void SetQASkewParams(double front, double back);
        void SetQASpotParams(int frontWidth, int frontHeight, int frontDensity, int backWidth, int backHeight, int backDensity);
        void SetQATypeParams(int byteOrder, int encoding);
    }
}
