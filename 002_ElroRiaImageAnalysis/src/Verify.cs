/*
 * Sends a check's front image to a remote verification service and copies what it reads into the
 * item: amount, date, MICR line, payee, payor, serial and signature. It then sets the item's
 * review status from the amount confidence. VerifyItem checks several preconditions in turn, calls
 * the service, and on success passes the result through GetVerifierResult to
 * CopyVerifyResultsToItem and then DetermineItemAmountStatus. Problems are written to the item's
 * ErrorMessage and IsJobError and logged, not thrown; only the constructor's argument checks
 * throw. The service URL and the distributed license folders are static, so every instance and the
 * static IsVerifierRunning health check share them.
 */
using ElroRia.Data;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using MelsaRia.Tools.Forms;
using MelsaRia.WebServices;
using MelsaRia.WebServices.Verify;
using AmpVerifer.Interfaces;
using System;
using System.Drawing;
using System.IO;
using System.Text;

namespace ElroRia.ImageAnalysis
{
  public class Verify
  {
    /// <summary>
    /// Static, so each new instance overwrites the URL for all instances and for the static
    /// CreateVerify and IsVerifierRunning.
    /// </summary>
    private static string _verifyUrl;
    private IElroRiaLogger _logger;
    private AnalyzeOptions _analyzeOptions;
    /// <summary>
    /// The three working folders below are set only by the constructor and all sit under the shared
    /// CommonDocuments folder.
    /// </summary>
    private string caroutdatapath;
    private string carindatapath;
    private string carlogpath;
    /// <summary>
    /// Set once CreateVerify has read the distributed settings, so later calls reuse the cached
    /// folders without reading the settings again.
    /// </summary>
    private static bool _distributedFileLoaded;
    /// <summary>
    /// These two folders stay unset when distributed mode is off, and the verifier is then given
    /// those unset values.
    /// </summary>
    private static string _primaryFolder;
    private static string _secondaryFolder;

    /// <summary>
    /// Throws only for missing options or settings; a failure to create or clear the folders is
    /// logged, and the instance is still usable.
    /// </summary>
    public Verify(AnalyzeOptions analyzeOptions, string verifyUrl, IElroRiaLogger logger = null)
    {
      if (analyzeOptions == null)
        throw new ArgumentNullException("Analyze options cannot be null.");
      if (analyzeOptions.SystemSettings == null)
        throw new Exception("System Settings are not set in AnalyzeOptions for Verify");
      _verifyUrl = verifyUrl;
      _logger = Data.Logger.Create(logger, AuditType.General);
      _analyzeOptions = analyzeOptions;
      try
      {
        caroutdatapath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
        carindatapath = caroutdatapath;
        // Built before the Result suffix is appended, so the log path is
        // CommonDocuments\MelsaRia\Log rather than a folder under Result.
        carlogpath = carindatapath + "\\MelsaRia\\Log";
        caroutdatapath += "\\MelsaRia\\Job";
        carindatapath += "\\MelsaRia\\Result";
        if (!Directory.Exists(caroutdatapath))
          Directory.CreateDirectory(caroutdatapath);
        if (!Directory.Exists(carindatapath))
          Directory.CreateDirectory(carindatapath);
        // Leftover XML files from earlier runs are removed from both the Job and Result folders
        // each time an instance is created.
        foreach (string file in Directory.GetFiles(caroutdatapath, "*.xml"))
          axFile.SafeFileDelete(file, caroutdatapath);
        foreach (string file in Directory.GetFiles(carindatapath, "*.xml"))
          axFile.SafeFileDelete(file, caroutdatapath);
      }
      catch (Exception ex)
      {
        _logger.LogErrorMessage(ex, "ElroRia cannot create CAR working directories. Cannot perform verify.");
      }
    }

    public static string VerifyUrl
    {
      get
      {
        // A null or empty URL falls back to the "VerifyUrl" config value, and then to the built-in
        // default address.
        if (string.IsNullOrEmpty(_verifyUrl))
          return axConfig.GetConfigValue("VerifyUrl", "https://verify.melsaria.example");
        return _verifyUrl;
      }
      set
      {
        _verifyUrl = value;
        // Setting the URL also saves it to the app settings, so the value persists beyond this
        // process.
        axConfig.SaveOrAddAppSetting("VerifyUrl", value);
      }
    }

    /// <summary>
    /// Does basic verification of a single item.
    /// </summary>
    /// <param name="imageAnalysisData"></param>
    public void VerifyItem(ImageAnalysisData imageAnalysisData)
    {
      string message = string.Empty;
      // The checks run in a fixed order and the first one that matches decides the outcome, so
      // only the final branch calls the service.
      if (!_analyzeOptions.CaptureAmounts)
      {
        message = string.Format("Amount verification will not be performed because capture amounts setting is turned off. Image: {0}.", imageAnalysisData.FrontImageOutPath);
        imageAnalysisData.IsJobError = true;
        imageAnalysisData.ErrorMessage = message;
        _logger.LogWarningMessage(message);
      }
      else
      {
        VerifyOptions options = SetOptions();
        // SetOptions builds the options from the analyze options; if that yields no options, the
        // item is flagged as a job error and the service is not called.
        if (options.Count < 1)
        {
          message = string.Format("Amount verification will not be performed because the verify options are not set.  Image: {0}.", imageAnalysisData.FrontImageOutPath);
          imageAnalysisData.IsJobError = true;
          imageAnalysisData.ErrorMessage = message;
          _logger.LogWarningMessage(message);
        }
        else if (imageAnalysisData.Item.Amount > Decimal.Zero)
        {
          message = string.Format("Amount verification will not be performed because the item micr contains the amount. Image: {0}.", imageAnalysisData.Item.FrontImagePath);
          _logger.LogInformationMessage(message);
          imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.CarComplete;
          imageAnalysisData.Item.CARConf = 100;
        }
        else if (!imageAnalysisData.IsCheckImageDetected)
        {
          message = string.Format("Amount verification will not be performed because the item is not detected to be a check. Image: {0}.", imageAnalysisData.Item.FrontImagePath);
          _logger.LogWarningMessage(message);
          imageAnalysisData.IsJobError = true;
          imageAnalysisData.ErrorMessage = message;
          imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;
        }
        else if (imageAnalysisData.Item.AmpLibImageFrontMissing ?? false)
        {
          message = string.Format("Amount verification will not be performed because there is no front image {0}.", imageAnalysisData.Item.FrontImagePath);
          _logger.LogWarningMessage(message);
          imageAnalysisData.IsJobError = true;
          imageAnalysisData.ErrorMessage = message;
          imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.Complete;
          imageAnalysisData.Item.CARConf = 0;
        }
        else
        {
          // The read happens before the try block, so an exception from reading the image is not
          // caught by this method's catch.
          byte[] image = axFile.SafeReadAllBytes(imageAnalysisData.Item.FrontImagePath, Path.GetPathRoot(imageAnalysisData.Item.FrontImagePath));
          try
          {
            IVerify verifier = CreateVerify(_logger);
            verifier.Logger = _logger;
            VerifyItemData verifyItemData = new VerifyItemData();
            verifyItemData.Image = image;
            verifyItemData.ItemIdentifier = imageAnalysisData.ID.ToString();
            verifyItemData.ItemBatch = verifier.NewItemBatch;
            // Overwrites the identifier set two lines above, so batch "B7" and ID 42 give "B7_42".
            verifyItemData.ItemIdentifier = verifyItemData.ItemBatch + "_" + imageAnalysisData.ID.ToString();
            _logger.TechyInfo = string.Format("options {0}", options.OptionsString);
            _logger.LogInformationMessage(string.Format("New item being verified (batch {0}, item id {1}).", verifyItemData.ItemBatch, verifyItemData.ItemIdentifier));
            // Only a Success return code leads on to copying results and setting the amount
            // status.
            VerifyResult verifyResult = verifier.VerifyItem(verifyItemData, options);
            if (verifyResult.ReturnCode == VerifyReturnCode.Success)
            {
              GetVerifierResult(verifyResult, imageAnalysisData);
            }
            else
            {
              _logger.LogErrorMessage(string.Format("Verifier return error code {0} for item {1}.", verifyResult.ReturnCode, imageAnalysisData.Item.FrontImagePath));
              // On any other return code, the item is sent to review with its focus reset to the
              // whole item before the job error is recorded.
              imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
              imageAnalysisData.Item.ResetFocus(AmountFocus.Item);
              message = string.Format("Warning: Item {0} encountered an error in the image verifier and will not be included in the results. (Technical Details:{1}).", imageAnalysisData.Item.FrontImagePath, verifyResult.Message);
              _logger.TechyInfo += " " + verifyResult.TechyMessage;
              _logger.LogErrorMessage(message);
              imageAnalysisData.IsJobError = true;
              imageAnalysisData.ErrorMessage = message;
            }
          }
          catch (Exception ex)
          {
            _logger.LogErrorMessage(ex, "Problem calling AMPVerifier on single item.");
            imageAnalysisData.ErrorMessage = "Problem calling AMPVerifier: " + ex.Message;
            imageAnalysisData.IsJobError = true;
          }
        }
      }
    }

    /// <summary>
    /// Based on the verify results, sets the item status to reviewed if quality is good.
    /// </summary>
    /// <param name="imageAnalysisData"></param>
    /// <param name="treatBadCarAsError"></param>
    public void DetermineItemAmountStatus(ImageAnalysisData imageAnalysisData, bool treatBadCarAsError = false)
    {
      try
      {
        string message;
        // Both conditions must hold. With a threshold of 80, confidence 85 and amount 12.50, this
        // branch is taken; with confidence 85 and a null amount, the else branch is taken.
        if ((imageAnalysisData.Item.CARConf >= _analyzeOptions.CarConfidenceThreshold) && (imageAnalysisData.Item.Amount.GetValueOrDefault() > Decimal.Zero))
        {
          // ReadyForExport is set only when no error, image or MICR focus is set; otherwise
          // ItemStatus is left unchanged, but the amount focus is still cleared.
          if ((imageAnalysisData.Item.ErrorFocus ?? 0) == 0 && (imageAnalysisData.Item.ImageFocus ?? 0) == 0 && (imageAnalysisData.Item.MicrFocus ?? 0) == 0)
            imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.ReadyForExport);
          imageAnalysisData.Item.ResetFocus(AmountFocus.None);
        }
        else
        {
          imageAnalysisData.Item.ItemStatus = Convert.ToInt32(ItemStatus.WaitingForReview);
          message = string.Empty;
          // A null or non-positive amount marks the amount itself for review; a positive amount
          // can only reach here through low confidence.
          if (imageAnalysisData.Item.Amount.GetValueOrDefault() <= Decimal.Zero)
          {
            imageAnalysisData.Item.AddFocus(AmountFocus.Amount);
            message = "No amount was read.";
          }
          else
          {
            imageAnalysisData.Item.AddFocus(AmountFocus.AmountConf);
            message = string.Format("Amount {0:C} was read but with confidence {1}, which is below the threshold confidence level {2}.", imageAnalysisData.Item.Amount.GetValueOrDefault(), imageAnalysisData.Item.CARConf, _analyzeOptions.CarConfidenceThreshold);
          }
          _logger.LogInformationMessage(imageAnalysisData.Item, AuditType.General, message);
          // GetVerifierResult passes true here, so a weak amount read also becomes a job error
          // with the same message.
          if (treatBadCarAsError)
          {
            imageAnalysisData.ErrorMessage = message;
            imageAnalysisData.IsJobError = true;
          }
        }
      }
      catch (Exception ex)
      {
        _logger.LogErrorMessage(ex, "Cannot set item status using verifier results.");
      }
    }

    /// <summary>
    /// Takes the verifier item, and copies the data into the item.
    /// </summary>
    /// <param name="verifyResult"></param>
    /// <param name="imageAnalysisData"></param>
    public void CopyVerifyResultsToItem(VerifyResult verifyResult, ImageAnalysisData imageAnalysisData)
    {
      try
      {
        if (verifyResult.Micr != null)
        {
          imageAnalysisData.Item.VerifyMicrLine = verifyResult.Micr.MicrLine.ValueOrNull;
          imageAnalysisData.Item.VerifyMicrLineConf = verifyResult.Micr.MicrLine.Confidence;
        }
        // CAR is set before the amount check below, so a null or zero amount is filled from the
        // value just read.
        imageAnalysisData.Item.CAR = Convert.ToDecimal(verifyResult.CAR.ValueOrNull);
        // Only a null or zero amount is replaced by the read CAR value; any existing positive
        // amount is kept.
        if (imageAnalysisData.Item.Amount.GetValueOrDefault() == Decimal.Zero)
          imageAnalysisData.Item.Amount = imageAnalysisData.Item.CAR;
        // Apart from Micr and Payor, the result parts are read without null checks. An exception
        // stops the copy partway, and the catch only logs it, so the item may hold a mix of old
        // and new values.
        imageAnalysisData.Item.ItemDate = verifyResult.CheckDate.ValueOrNull;
        imageAnalysisData.Item.ItemDateConf = verifyResult.CheckDate.Confidence;
        imageAnalysisData.Item.CARConf = verifyResult.CAR.Confidence;
        imageAnalysisData.Item.LAR = Convert.ToDecimal(verifyResult.LAR.ValueOrNull);
        imageAnalysisData.Item.LARConf = verifyResult.LAR.Confidence;
        imageAnalysisData.Item.Serial = verifyResult.Serial.ValueOrNull;
        imageAnalysisData.Item.SerialConf = verifyResult.Serial.Confidence;
        imageAnalysisData.Item.SignatureExists = verifyResult.SignatureExists.ValueOrNull;
        imageAnalysisData.Item.SignatureExistsConf = verifyResult.SignatureExists.Confidence;
        imageAnalysisData.Item.PayeeName = verifyResult.PayeeName.ValueOrNull;
        imageAnalysisData.Item.PayeeNameConf = verifyResult.PayeeName.Confidence;
        if (verifyResult.Payor != null)
        {
          imageAnalysisData.Item.PayorName = verifyResult.Payor.Name.ValueOrNull;
          imageAnalysisData.Item.PayorNameConf = verifyResult.Payor.Name.Confidence;
        }
        // Stamped with local time on every successful copy.
        imageAnalysisData.Item.DateAdded = DateTime.Now;
      }
      catch (Exception ex)
      {
        _logger.LogErrorMessage(ex, "Cannot copy verifier results.");
      }
    }

    /// <summary>
    /// Set the options for the car image verification based on the analyze options.
    /// </summary>
    public VerifyOptions SetOptions()
    {
      // If the analyze options carry no verify options, the new VerifyOptions is returned with its
      // defaults.
      VerifyOptions options = new VerifyOptions();
      if (_analyzeOptions.VerifyOptions != null)
      {
        options.IncludeCAR = _analyzeOptions.VerifyOptions.IncludeCAR;
        options.IncludeCheckDate = _analyzeOptions.VerifyOptions.IncludeCheckDate;
        options.IncludeImageQuality = _analyzeOptions.VerifyOptions.IncludeImageQuality;
        options.IncludeLAR = _analyzeOptions.VerifyOptions.IncludeLAR;
        // MICR reading is requested whenever signature detection is requested, even if MICR itself
        // is turned off.
        options.IncludeMICR = _analyzeOptions.VerifyOptions.IncludeMICR || _analyzeOptions.VerifyOptions.IncludeSignatureExists;
        options.IncludePayee = _analyzeOptions.VerifyOptions.IncludePayee;
        options.IncludePayor = _analyzeOptions.VerifyOptions.IncludePayor;
        options.IncludeSerial = _analyzeOptions.VerifyOptions.IncludeSerial;
        options.IncludeSignatureExists = _analyzeOptions.VerifyOptions.IncludeSignatureExists;
      }
      return options;
    }

    /// <summary>
    /// Performs a test ping to the Verifier Server site
    /// </summary>
    public static Result IsVerifierRunning()
    {
      // Runs ping, test string and health checks in that order; each runs only if all before it
      // passed, and the first failure sets IsError.
      Result result = new Result();
      StringBuilder sb = new StringBuilder();
      result.IsError = false;
      try
      {
        sb.Append("Verifier status check results: ");
        IVerify verifier = CreateVerify();
        if (verifier.Ping().Pinged)
        {
          sb.Append("Successfully pinged. ");
        }
        else
        {
          result.IsError = true;
          sb.Append("Ping failed. ");
        }
        if (!result.IsError)
        {
          TestParms parms = new TestParms() { Stringvalue = "Test value" };
          TestResult res = verifier.Test(parms);
          // The reply must be non-empty and must not contain the lowercase text "error";
          // String.Contains is case-sensitive, so "Error" would pass.
          if (!string.IsNullOrEmpty(res.Stringvalue) && !res.Stringvalue.Contains("error"))
          {
            sb.Append("\nSuccessfully sent test string. ");
          }
          else
          {
            result.IsError = true;
            sb.Append("\nTest string failed. ");
          }
        }
        if (!result.IsError)
        {
          if (verifier.IsHealthy())
          {
            sb.Append("\nServer is running and healthy. ");
          }
          else
          {
            result.IsError = true;
            sb.Append("\nServer not running and not healthy. ");
          }
        }
        // Queried whatever the earlier checks returned, and its value is always appended to the
        // message.
        var health = verifier.Health();
        sb.AppendFormat("\nHealth:{0}. ", health);
        // The same accumulated text goes to InfoMessage on success or ErrorMessage on failure,
        // never to both.
        if (!result.IsError)
        {
          result.InfoMessage = sb.ToString();
        }
        else
        {
          result.ErrorMessage = sb.ToString();
        }
      }
      catch (Exception ex)
      {
        // Any status text built before the exception is kept ahead of the exception message.
        sb.Append("Error occurred attempting to check status of Verifier Server. \n");
        sb.Append(ex.Message);
        result.ErrorMessage = sb.ToString();
        result.IsError = true;
      }
      return result;
    }

    /// <summary>
    /// When no results are found, nothing changes. When the CAR value is 0 or less, the job is
    /// marked CAR-complete but the item's fields and status are left untouched.
    /// </summary>
    private void GetVerifierResult(VerifyResult verifyResult, ImageAnalysisData imageAnalysisData)
    {
      if (verifyResult.ResultsFound)
      {
        imageAnalysisData.JobStatus = ImageAnalyzerJobStatus.CarComplete;
        if (verifyResult.CAR.Value > 0.0)
        {
          CopyVerifyResultsToItem(verifyResult, imageAnalysisData);
          DetermineItemAmountStatus(imageAnalysisData, true);
        }
      }
    }

    /// <summary>
    /// Builds a new service client on every call, using the current VerifyUrl and the cached
    /// distributed license folders.
    /// </summary>
    public static IVerify CreateVerify(IElroRiaLogger logger = null)
    {
      IVerify verifier = new MelsaRia.WebServices.Verify.Verify();
      verifier.Logger = Data.Logger.Create(logger, AuditType.General);
      verifier.ServerUrl = VerifyUrl;
      if (!_distributedFileLoaded)
      {
        DistributedSettings ds = new DistributedSettings();
        ds.Load();
        if (ds.DistributedEnabled)
        {
          _primaryFolder = ds.PrimaryFolder;
          _secondaryFolder = ds.SecondaryFolder;
        }
        // Set even when distributed mode is off, so the settings are read only once per process.
        _distributedFileLoaded = true;
      }
      verifier.PrimaryDistributedLicenseFolder = _primaryFolder;
      verifier.SecondaryDistributedLicenseFolder = _secondaryFolder;
      return verifier;
    }

  }

  /// <summary>
  /// VerifyItem sets CarComplete when an amount is available and Complete when the item is rejected
  /// without calling the service.
  /// </summary>
  public enum ImageAnalyzerJobStatus
  {
    NotStarted = 0,
    CarComplete = 1,
    Complete = 2,
    Active = 3,
    Terminated = 4
  }
}
