-- ElroRia database: the rows a fresh install starts from. The template Instance row is the one
-- InstanceConfigRepository copies for a new user (SELECT TOP 1 * FROM [dbo].[Instance]); its folders sit under the
-- program's run folder. SystemSettings rows: Type is SettingDataType (0 String, 1 Boolean, 2 Integer, 6 Enum by name).
SET search_path = dbo, public;

INSERT INTO Instance (Name, ImageFolder, OutputFolder, UseExternProcess, ViewerLocation, ViewerOption, ImageInputType, FrontTextString, RearTextString,
  RecoOptionString, RecognitionMode, ImageExt, GenerateViews, GenerateGrayViews, CaptureAmounts, ScannerAddress, ScannerTimeout, ImageInputSource,
  CouponsMode, MatchPays, GeneratePostingFile, CarConfidenceThreshold, MicrConfidenceThreshold, MergeConvertOutputFolder, CompanionDocument,
  ExternalProcess, ProcessArguments, IncludeCar, IncludeCheckDate, IncludeImageQuality, IncludeLar, IncludeMicr, IncludePayee, IncludePayor,
  IncludeSerial, IncludeSignatureExists, MicrCorrect, TransactionDefinedBy, MarkAccountExceptions)
VALUES ('Template configuration', 'Images', 'Output', false, '', 0, 1, 'f', 'r', '', 5, 'tif', false, false, true, '127.0.0.1', 30, 0,
  false, false, false, 80, 80, 'Output', '', '', '', true, false, true, false, true, false, false, false, false, false, 0, false);

INSERT INTO SystemSettings (Name, Type, Value) VALUES
  ('EnableServiceBroker', 1, 'false'),
  ('EnableOrbographDirect', 1, 'false'),
  ('EnableLogMonitor', 1, 'false'),
  ('EnableTransactions', 1, 'true'),
  ('EnableDuplicates', 1, 'true'),
  ('Currency1', 6, 'USD');
