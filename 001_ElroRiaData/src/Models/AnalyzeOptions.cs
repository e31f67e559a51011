/*
 * Gathers the options for image generation and MICR and amount recognition. The parameterless
 * constructor sets the legacy defaults: recognition string, confidence thresholds of 80, CAR
 * included, working folders under the user's application-data folder, and the MICR timeout read
 * from app settings. It also creates the image work folder. The second constructor runs the first,
 * then overrides the mode, option string, CAR inclusion, CaptureAmounts and the Sobel flag.
 */
using System.Configuration;
using System.IO;
using ElroRia.Data.Types;
using MelsaRia.WebServices.Verify;

namespace ElroRia.Data.Models {
  public class AnalyzeOptions {
    /// <summary>
    /// Used when the TimeoutSecondsForMicrRead app setting is missing or not an integer.
    /// </summary>
    public const int DefaultTimeoutSecondsForMicrRead = 60;
    //
    // Summary:
    //     Used for settings like the scanner model, when no their values cannot be resolved.
    public SystemSettings SystemSettings { get; set; }

    public bool GenerateBlackWhiteImages { get; set; } = true;

    public bool GenerateGrayImages { get; set; } = false;

    /// <summary>
    /// Legacy recognition option string for the MelsaRia.WebServices.Verify (AMPV.NET)
    /// </summary>
    public string RecognitionOptionString { get; set; }

    public RecognitionModes RecognitionMode { get; set; } = RecognitionModes.Custom;

    public int MicrConfidenceThreshold { get; set; }

    public int CarConfidenceThreshold { get; set; }

    public bool UseSobel { get; set; } = false;
    public bool CaptureAmounts { get; set; } = true;

    public bool PerformMicrCorrection { get; set; } = false;

    public VerifyOptions VerifyOptions { get; set; }

    public string X9LibWorkingPath { get; set; }
    public string ImageWorkPath { get; set; }
    public string MicrTranslationCharacters { get; set; }
    /// <summary>
    /// Copied once in the constructor, so later changes to the config setting do not affect an
    /// existing instance.
    /// </summary>
    public int TimeoutSecondsForMicrRead { get; private set; }

    /// <summary>
    /// Reads the app setting on each access: "90" gives 90, while a missing or non-numeric value
    /// such as "abc" gives 60.
    /// </summary>
    private int _timeoutSecondsForMicrRead {
      get {
        if (int.TryParse(ConfigurationManager.AppSettings["TimeoutSecondsForMicrRead"], out int result)) {
          return result;
        }

        return DefaultTimeoutSecondsForMicrRead;
      }
    }

    public bool CouponsMode { get; set; } = false;
    public bool DetectEnvelopes { get; set; } = false;
    public bool DetectSimplexPages { get; set; } = false;

    public AnalyzeOptions() {
      RecognitionMode = RecognitionModes.Custom;
      RecognitionOptionString = "C=nQ=0R";      // default to legacy to be consistent with legacy client results
      // In this constructor both thresholds are still 0 here, so each one becomes 80.
      if (CarConfidenceThreshold <= 0) {
        CarConfidenceThreshold = 80;            // default to legacy client results
      }
      if (MicrConfidenceThreshold <= 0) {
        MicrConfidenceThreshold = 80;           // default to legacy client results
      }

      VerifyOptions = new VerifyOptions { IncludeCAR = true };
      // The paths are built with backslash separators under ApplicationData\MelsaRia\ElroRia.
      if (string.IsNullOrWhiteSpace(X9LibWorkingPath)) {
        string baseDirectory = System.Environment.GetFolderPath(
          System.Environment.SpecialFolder.ApplicationData);
        string amcDirectory = $@"{baseDirectory}\MelsaRia\ElroRia";
        X9LibWorkingPath = $@"{amcDirectory}\X9LibWorkDir";
      }
      if (string.IsNullOrWhiteSpace(ImageWorkPath)) {
        string baseDirectory = System.Environment.GetFolderPath(
          System.Environment.SpecialFolder.ApplicationData);
        string amcDirectory = $@"{baseDirectory}\MelsaRia\ElroRia";
        ImageWorkPath = $@"{amcDirectory}\AmpImage";
        if (!File.Exists(ImageWorkPath)) {
          // CreateDirectory also creates any missing parent folders and does nothing if the folder
          // already exists.
          Directory.CreateDirectory(ImageWorkPath);
        }
      }

      MicrTranslationCharacters = "0123456789ABCD* n";

      TimeoutSecondsForMicrRead = _timeoutSecondsForMicrRead;
    }

    public AnalyzeOptions(
        SystemSettings systemSettings,
        bool useSobel = true,
        RecognitionModes recognitionMode = RecognitionModes.Custom,
        string recoOptions = "C=nQ=0R",
        bool includeCar = true) : this() {
      this.SystemSettings = systemSettings;
      RecognitionMode = recognitionMode;
      // A non-blank recoOptions is used as given. A null or blank value builds the string from the
      // mode and the Sobel flag, so the builder runs only when the caller passes null or blank
      // text in place of the default.
      switch (recoOptions) {
        case var value when !string.IsNullOrWhiteSpace(value):
          RecognitionOptionString = recoOptions;
          break;

        default:
          RecognitionOptionString = new RecognitionOptionBuilder().BuildRecognitionOption(recognitionMode, useSobel);
          break;
      }

      // VerifyOptions was created by this(), so it is not null here; CaptureAmounts always follows
      // the same includeCar value.
      VerifyOptions.IncludeCAR = includeCar;
      CaptureAmounts = includeCar;
      UseSobel = useSobel;
    }
  }
}
