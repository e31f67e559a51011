/*
 * Holds one instance's processing settings: folders, image input, recognition, confidence
 * thresholds, verification flags and scanner connection. The constructor fills defaults and then
 * derives the per-user working paths. IsValid checks the settings and collects the messages in
 * ErrorMessage, with the scanner checks appending to it, and ConvertTo turns the settings into
 * AnalyzeOptions. System settings and sections are loaded lazily into static fields on first
 * access and then shared by every instance.
 */
using System;
using System.Collections.Generic;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;
using MelsaRia.WebServices.Verify;

namespace ElroRia.Data.Models
{
    public class InstanceConfig
    {
        /// <summary>
        /// Static, so the first instance to read SystemSettings or Sections loads them and every
        /// later instance reuses that copy; a change made through one instance is seen by all, and
        /// nothing here reloads them.
        /// </summary>
        private static SystemSettings _SystemSettings;
        private static List<Section> _Sections;
        public const string X9LibWorkingFolderName = "X9LibWorkDir";
        public const string MelsaRiaFolderName = "MelsaRia";
        public const string ElroRiaFolderName = "ElroRia";

        /// <summary>
        /// Created and loaded with Load(2) on first access only.
        /// </summary>
        public SystemSettings SystemSettings
        {
            get
            {
                if (_SystemSettings == null)
                {
                    _SystemSettings = new SystemSettings();
                    _SystemSettings.Load(2);
                }
                return _SystemSettings;
            }
        }

        /// <summary>
        /// Fetched once from SectionRepository.GetAll(true) on first access; later reads return the
        /// same list, so its contents stay as first loaded.
        /// </summary>
        public List<Section> Sections
        {
            get
            {
                if (_Sections == null)
                {
                    _Sections = new SectionRepository().GetAll(true);
                }
                return _Sections;
            }
        }

        public string AppDataPath { get; set; }

        public string X9LibWorkingPath { get; set; }

        public int Id { get; set; }

        public string Name { get; set; }

        public string ImageFolder { get; set; }
                 
        public string OutputFolder { get; set; }

        public bool UseExternProcess { get; set; }

        public string ViewerLocation { get; set; }

        public int ViewerOption { get; set; }

        public ImageInputTypes ImageInputType { get; set; }

        public string FrontTextString { get; set; }

        public string RearTextString { get; set; }

        public string RecoOptionString { get; set; }

        public string ImageExt { get; set; }

        public bool GenerateViews { get; set; }

        public bool GenerateGrayViews { get; set; }

        public RecognitionModes RecognitionMode { get; set; }

        public bool CaptureAmounts { get; set; }

        public string ScannerAddress { get; set; }

        public int ScannerTimeout { get; set; }

        public ImageSource ImageInputSource { get; set; }

        public const CurrencyType DefaultCurrency = CurrencyType.USD;

        public bool CouponsMode { get; set; }

        public bool MatchPays { get; set; }

        public bool GeneratePostingFile { get; set; }

        public int CarConfidenceThreshold { get; set; }

        public int MicrConfidenceThreshold { get; set; }

        public string MergeConvertOutputFolder { get; set; }

        public string CompanionDocument { get; set; }

        public string ExternalProcess { get; set; }

        public string ProcessArguments { get; set; }

        public bool IncludeCar { get; set; }

        public bool IncludeCheckDate { get; set; }

        public bool IncludeImageQuality { get; set; }

        public bool IncludeLar { get; set; }

        public bool IncludeMicr { get; set; }

        public bool IncludePayee { get; set; }

        public bool IncludePayor { get; set; }

        public bool IncludeSerial { get; set; }

        public bool IncludeSignatureExists { get; set; }

        public bool MicrCorrect { get; set; }

        public const TransactionDefinedByType DefaultTransactionDefinedByType = TransactionDefinedByType.ByFile;

        /// <summary>
        /// Null is allowed; ConvertTo treats null as different from ByFile, which turns envelope
        /// detection on.
        /// </summary>
        public TransactionDefinedByType? TransactionDefinedBy { get; set; }
            
        public bool? MarkAccountExceptions { get; set; }

        public string ErrorMessage { get; private set; }

        /// <summary>
        /// AppDataPath is built from the ApplicationData folder and the two folder-name constants,
        /// and the working path nests inside it: with ApplicationData at &lt;AppData&gt;,
        /// AppDataPath becomes &lt;AppData&gt;\MelsaRia\ElroRia and X9LibWorkingPath becomes
        /// &lt;AppData&gt;\MelsaRia\ElroRia\X9LibWorkDir.
        /// </summary>
        public InstanceConfig()
        {
            InitializeWithDefaultValues();
            AppDataPath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}\\{MelsaRiaFolderName}\\{ElroRiaFolderName}";
            X9LibWorkingPath = $"{AppDataPath}\\{X9LibWorkingFolderName}";
        }

        /// <summary>
        /// Clears ErrorMessage first, then runs every check without stopping at the first failure,
        /// so the message lists all problems. The scanner address and timeout are checked only when
        /// the input source is Scanner, and those helpers append their own messages.
        /// </summary>
        public bool IsValid()
        {
            var isValid = true;
            ErrorMessage = string.Empty;

            if (string.IsNullOrWhiteSpace(Name))
            {
                isValid = false;
                ErrorMessage += "Name is required. ";
            }
            if (string.IsNullOrWhiteSpace(ImageFolder))
            {
                isValid = false;
                ErrorMessage += "Image Folder is required. ";
            }

            if (string.IsNullOrWhiteSpace(OutputFolder))
            {
                isValid = false;
                ErrorMessage += "Output Folder is required. ";
            }

            // Both thresholds are inclusive percentages: 0 and 100 pass, while 101 or -1 fail.
            if (CarConfidenceThreshold > 100 || CarConfidenceThreshold < 0)
            {
                isValid = false;
                ErrorMessage += "Car Confidence threshold must be 0 to 100 percent. ";
            }

            if (MicrConfidenceThreshold > 100 || MicrConfidenceThreshold < 0)
            {
                isValid = false;
                ErrorMessage += "Micr Confidence threshold must be 0 to 100 percent. ";
            }

            if (ImageInputSource == ImageSource.Scanner)
            {
                if (!IsValidScannerAddress(ScannerAddress))
                    isValid = false;
                if (!IsValidScannerTimeout(ScannerTimeout))
                    isValid = false;
            }

            return isValid;
        }

        /// <summary>
        /// Appends to ErrorMessage without clearing it, so when called on its own any earlier
        /// message is kept. Blank input gets its own message; otherwise the text must pass either
        /// the IP address check or the URL check.
        /// </summary>
        public bool IsValidScannerAddress(string address)
        {
            var isValid = true;
            if (String.IsNullOrWhiteSpace(address))
            {
                isValid = false;
                ErrorMessage += "The scanner address must be specified (cannot be empty).";
            }
            else if (!address.IsValidIPAddress() && !address.IsValidUrl())
            {
                isValid = false;
                ErrorMessage += "The scanner address is invalid.  Must be a valid IP (e.g.. 123.1.2.3) or Url (e.g. https://192.168.101.2)";
            }
            
            return isValid;
        }

        /// <summary>
        /// Also appends to ErrorMessage; zero or negative timeouts fail.
        /// </summary>
        public bool IsValidScannerTimeout(int timeout)
        {
            var isValid = true;
            if (timeout <= 0)
            {
                isValid = false;
                ErrorMessage += "The scanner timeout must be greater than 0";
            }
            return isValid;
        }

        /// <summary>
        /// Copies the instance settings into a new AnalyzeOptions, including the shared
        /// SystemSettings and the caller's useSobel choice. A few flags are derived rather than
        /// copied, and MicrTranslationCharacters is set only for scanner input.
        /// </summary>
        public AnalyzeOptions ConvertTo(bool useSobel)
        {
            var analyzeOptions = new AnalyzeOptions();
            analyzeOptions.SystemSettings = SystemSettings;
            analyzeOptions.CaptureAmounts = CaptureAmounts;
            analyzeOptions.CarConfidenceThreshold = CarConfidenceThreshold;
            analyzeOptions.CouponsMode = CouponsMode;
            analyzeOptions.GenerateBlackWhiteImages = GenerateViews;
            analyzeOptions.GenerateGrayImages = GenerateGrayViews;
            analyzeOptions.MicrConfidenceThreshold = MicrConfidenceThreshold;
            analyzeOptions.RecognitionOptionString = RecoOptionString;
            analyzeOptions.RecognitionMode = RecognitionMode;
            analyzeOptions.UseSobel = useSobel;
            analyzeOptions.X9LibWorkingPath = X9LibWorkingPath;
            // MICR correction needs both the MicrCorrect flag and a CSV-list or scanner source:
            // MicrCorrect true with DirectoryInput yields false.
            analyzeOptions.PerformMicrCorrection = MicrCorrect && (ImageInputSource == ImageSource.CsvListInput || ImageInputSource == ImageSource.Scanner);
            if (ImageInputSource == ImageSource.Scanner)
            {
                analyzeOptions.MicrTranslationCharacters = "0123456789:;<= *n";
            }

            analyzeOptions.VerifyOptions = new VerifyOptions();
            analyzeOptions.VerifyOptions.IncludeCAR = IncludeCar;
            analyzeOptions.VerifyOptions.IncludeLAR = IncludeLar;
            analyzeOptions.VerifyOptions.IncludeMICR = IncludeMicr;
            analyzeOptions.VerifyOptions.IncludeCheckDate = IncludeCheckDate;
            analyzeOptions.VerifyOptions.IncludeImageQuality = IncludeImageQuality;
            analyzeOptions.VerifyOptions.IncludePayee = IncludePayee;
            analyzeOptions.VerifyOptions.IncludeSerial = IncludeSerial;
            analyzeOptions.VerifyOptions.IncludePayor = IncludePayor;
            analyzeOptions.VerifyOptions.IncludeSignatureExists = IncludeSignatureExists;
            // Envelopes are detected when UsesTransaction reports true for the input type and
            // transactions are not defined by file; a null TransactionDefinedBy compares unequal
            // to ByFile, so it also turns detection on.
            analyzeOptions.DetectEnvelopes = ImageInputType.UsesTransaction() && TransactionDefinedBy != TransactionDefinedByType.ByFile;
            // Simplex-page detection is on only for the MultipageFrontBackWithDocuments input
            // type.
            analyzeOptions.DetectSimplexPages = ImageInputType == ImageInputTypes.MultipageFrontBackWithDocuments;

            return analyzeOptions;
        }

        /// <summary>
        /// Turns every verification check off except CAR, which follows useCar.
        /// </summary>
        public void InitializeVerifierDefaultOptions(bool useCar)
        {
            IncludeCar = useCar;
            IncludeCheckDate = false;
            IncludeImageQuality = false;
            IncludeLar = false;
            IncludeMicr = false;
            IncludePayee = false;
            IncludePayor = false;
            IncludeSerial = false;
            IncludeSignatureExists = false;
        }

        /// <summary>
        /// Switches recognition to CheckScanner mode with an option string built for that mode and
        /// sets sequential image input. ImageInputSource is left unchanged, so the scanner branches
        /// in IsValid and ConvertTo still depend on it being set to Scanner separately.
        /// </summary>
        public void SetForScanner()
        {
            RecognitionMode = RecognitionModes.CheckScanner;
            RecoOptionString = (new RecognitionOptionBuilder()).BuildRecognitionOption(RecognitionModes.CheckScanner, true);
            ImageInputType = ImageInputTypes.SequentialImages;
        }

        /// <summary>
        /// Called from the constructor, when every property still holds its type default, so each
        /// empty or non-positive setting receives its default here. ImageInputType, GenerateViews,
        /// ImageInputSource, MatchPays, MicrCorrect, CouponsMode, TransactionDefinedBy and
        /// MarkAccountExceptions are set unconditionally, overriding whatever they held. The folder
        /// defaults sit directly under the ApplicationData folder, unlike AppDataPath.
        /// </summary>
        private void InitializeWithDefaultValues()
        {
            var appDataPath = (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
            if (String.IsNullOrWhiteSpace(ImageFolder))
            {
                ImageFolder = appDataPath + "\\ElroRiaImages";
            }
            if (String.IsNullOrWhiteSpace(OutputFolder))
            {
                OutputFolder = appDataPath + "\\ElroRiaOutput";
            }
            UseExternProcess = false;
            if (String.IsNullOrWhiteSpace(ViewerLocation))
            {
                ViewerLocation = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\MelsaRia\\x9Viewer\\x9Viewer.exe";
            }
            if(ViewerOption <= 0)
            {
                ViewerOption = 5;
            }
            ImageInputType = ImageInputTypes.SequentialImages;
            if (String.IsNullOrWhiteSpace(FrontTextString))
            {
                FrontTextString = "front";
            }
            if (String.IsNullOrWhiteSpace(RearTextString))
            {
                RearTextString = "rear";
            }
            if (RecognitionMode < 0)
            {
                RecognitionMode = RecognitionModes.Custom;
            }
            if (String.IsNullOrWhiteSpace(RecoOptionString))
            {
                RecoOptionString = "C=nQ=0R";
            }
            if (String.IsNullOrWhiteSpace(ImageExt))
            {
                ImageExt = "TIF";
            }
            GenerateViews = true;
            ImageInputSource = ImageSource.DirectoryInput;
            MatchPays = true;
            // Non-positive thresholds fall back to 80 for CAR and 25 for MICR, so a threshold of 0
            // is replaced here although IsValid would accept it.
            if (CarConfidenceThreshold <= 0)
            {
                CarConfidenceThreshold = 80;
            }
            if (MicrConfidenceThreshold <= 0)
            {
                MicrConfidenceThreshold = 25;
            }

            if (String.IsNullOrWhiteSpace(MergeConvertOutputFolder))
            {
                MergeConvertOutputFolder = appDataPath + "\\MergeOutput";
            }

            if (String.IsNullOrWhiteSpace(CompanionDocument))
            {
                CompanionDocument = "none";
            }

            // ScannerTimeout defaults to 60 when zero or negative, which satisfies
            // IsValidScannerTimeout.
            if (ScannerTimeout <= 0)
            {
                ScannerTimeout = 60;
            }

            MicrCorrect = false;
            CouponsMode = false;
            TransactionDefinedBy = TransactionDefinedByType.ByFile;
            MarkAccountExceptions = false;
        }
    }
}
