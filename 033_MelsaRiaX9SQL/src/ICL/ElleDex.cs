/*
 * Captures a scanned paper check: it runs image analysis to read the MICR line and amount, then
 * stores the check in the database as an X9.37 item with its addendum and image view records.
 * ProcessPaperTask builds a PaperItemInfo from a scanner task and passes that same object first to
 * PrepareCheck, which fills in the routing, amount, confidence and routing rule, and then to
 * AddPaperItem. AddPaperItem copies the images, saves a type 31 return record or a type 25 forward
 * record, adds the 26, 28, 50 and 52 records, and recalculates the file. Errors are logged, and
 * AddPaperItem deletes a partial item when it does not finish.
 */
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using System;
using System.Linq;
using System.IO;

using MelsaRia.WebServices.Verify;
using ElroRia.ImageAnalysis;
using ElroRia.Data;
using ElroRia.Data.Types;
using ElroRia.Data.Models;
using System.Data.SqlClient;
using MelsaRia.X9SQL.Tasks;
using MelsaRia.X9SQL.Maintain;

namespace MelsaRia.X9SQL.ICL
{
	public class ElleDex
	{
		public ConnectionInfo Conn { get; set; }

		//Default constructor just use the defaults
		public ElleDex()
		{
			// The connection is built from the configured connection string, while the methods
			// below read X9Settings directly.
			Conn = new ConnectionInfo(X9Settings.ConnectionString);
		}

		/// <summary>
		/// Options come from DbCommon and are tagged as manual paper capture before the exception
		/// is handed to the shared handler, so every error from this class is audited under that
		/// type.
		/// </summary>
		public void HandleException(Exception ex, string msg = "")
		{
			SqlOptions so = DbCommon.GetOptions();
			so.AuditType = EAuditType.ManualPaperCapture;
			DbCommon.HandleException(ex, so, msg);
		}

		/// <summary>
		/// A null image throws inside the try, so every failure reaches the caller as one exception
		/// carrying the archive key name, with the real cause as the inner exception.
		/// </summary>
		private void SaveImage(Byte[] image, bool isFront, X9Archive archive)
		{
			try
			{
				if (image == null)
				{
					throw new Exception("Image not set");
				}
				archive.CurrentImage.IsFront = isFront;
				File.WriteAllBytes(archive.CurrentImage.ImagePath, image);
			}
			catch (Exception ex)
			{
				throw new Exception("Error saving image for " + archive.KeyName, ex);
			}
		}

		/// <summary>
		/// The result is concatenated as yyMMdd, a literal 1, HHmm and the last four digits of the
		/// counter, giving 15 digits that fit in a long. For example, counter 7 gives "0007", and
		/// counter 123456 gives "3456". Two calls in the same minute with the same counter value
		/// give the same number.
		/// </summary>
		public static long GetReturnRef()
		{
			string strCounterStr = X9Settings.PaperCaptureCounter.ToString("0000").Right(4);
			
			return (DateTime.Now.ToString("yyMMdd1HHmm") + strCounterStr).ToLong();
		}

        /// <summary>
        /// Given a file name routed from AMP Scanner. Run verify on it and save all the necessary data to prepare the scanned item import.
        /// </summary>
        /// <param name="t">Will be an ItemLoadTask that was sent from scanner that is using the V1 Item model.</param>
		public void ProcessPaperTask(ItemLoadTask t, string rawFolder, MelsaRia.X9SQL.Import.LoadOptions o)
		{
			// Every exception below is logged here and not rethrown, so the caller gets no signal
			// that loading failed.
			DBLogger MasterLog = new DBLogger("Paper");

			try
			{
			    MasterLog.Subject = "Load Item " + t.SequenceNum;
			    MasterLog.AuditType = EAuditType.ManualPaperCapture;
			    // The out parameter of AddPaperItem later overwrites this identifier.
			    var itemID = new ItemIdentifier(EItemType.ForwardItem, t.ItemID);
			    X9User X9User = new X9User(X9Settings.ConnectionString);
			    var User = X9User.GetUser(t.UserID);
			    MasterLog.TechyInfo = t.SequenceNum;
			    MasterLog.Subject = string.Format("Load Item {0}", t.SequenceNum);
			    MasterLog.AuditType = EAuditType.ManualPaperCapture;
			    MasterLog.LogItemInformationMessage(itemID, EAuditType.ManualPaperCapture, X9Settings.DefaultItemCategoryID, "Processing scanned item...");

				PaperItemInfo inf = new PaperItemInfo();
				inf.User = User;
				inf.ItemIdentifier = new ItemIdentifier(EItemType.ForwardItem, t.ItemID);
				inf.EndoringSeqNum = t.SequenceNum;
				// A return needs ReturnRef, because AddPaperItem rejects a return item that has no
				// reference.
				inf.IsReturn = true;
				inf.ReturnRef = GetReturnRef();
				// With ImagesOnDisk set, AddPaperItem takes the image lengths from the processed
				// file names and copies those files instead of using the byte arrays.
				inf.ImagesOnDisk = true;
				inf.RawFrontImageFileName = ElleDexClient.RawFrontFileName(rawFolder, t);
				inf.RawRearImageFileName = ElleDexClient.RawRearFileName(rawFolder, t);
				inf.RawMicrFileName = ElleDexClient.RawMicrFileName(rawFolder, t);
				inf.FrontImageFileName = ElleDexClient.FrontFileName(rawFolder, t);
				inf.RearImageFileName = ElleDexClient.RearFileName(rawFolder, t);
				inf.BusinessDate = DateTime.Now.AtMidnight();
				// These two flags make AddPaperItem write the type 26 and type 28 addendum
				// records.
				inf.Add26 = true;
				inf.Add28 = true;
				
				// The object is passed by ref and filled with MICR fields, amount and routing
				// rule. The boolean result is not read here, so whatever fields were set are
				// passed on to AddPaperItem.
				PrepareCheck(ref inf, o);

				AddPaperItem(inf, o, out itemID);  //This will insert the ICL we just built from the scanned info
			}
			catch (Exception ex)
			{
				MasterLog.LogErrorMessage(ex, "Load item error");
			}
		}

		// Will save a return item, a forward item, or a gl adjust file, including the secondary records (26) tertiaru records (50,52)
		public bool AddPaperItem(PaperItemInfo info, MelsaRia.X9SQL.Import.LoadOptions lo, out ItemIdentifier iid)
		{
			// success becomes true only after every save has finished, and the cleanup after the
			// catch depends on it.
			bool success = false;
			// iid is non-null from the start, so after any failure the cleanup deletes whatever
			// identifier was reached.
			iid = new ItemIdentifier();
			var so = DbCommon.GetOptions();

			DBLogger log = new DBLogger();
			DateTime busDate;
			X9Archive archive;
			int frontLen, rearLen;
			long? chkID, archiveID, endorseID;
			String forwardDt, finalFile;
			long iCLValue;
			string cashFL;
			string cashRL;
			string cashRef;

			try
			{
				log.AuditType = EAuditType.ManualPaperCapture;
				log.Item = info.ItemIdentifier;
				log.ForceTechyInfo = true;

				// The checks in this block run before anything is saved, so failing one leaves no
				// records to delete.
				if (lo == null)
				{
					throw new Exception("LoadOptions not set");
				}
				if (string.IsNullOrEmpty(lo.FinalFileRestingDirectory))
				{
					throw new Exception("FinalFileRestingDirectory is not set");
				}

				if (info.IsReturn)
				{
					if (!info.ReturnRef.HasValue)
					{
						throw new Exception("ReturnRef is not set");
					}
				}

				if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				{
					// With this setting on, the routing number must be exactly nine characters,
					// which later splits into eight digits and one check digit.
					if (info.RoutingNum == null || info.RoutingNum.Length != 9)
					{
						throw new Exception("Routing number requires a length of 9.");
					}
				}

				log.Subject = info.EndoringSeqNum;

				// For a return, iid stays empty until the type 31 record is saved and gives it an
				// ID.
				iid = info.IsReturn ? new ItemIdentifier() : info.ItemIdentifier;
				busDate = DateTime.Now;

				archive = new X9Archive();
				archive.BusinessDate = busDate;

				// The length is the file size when the images are on disk, otherwise the byte
				// array length, or 0 when the array is null.
				frontLen = info.ImagesOnDisk ? (int)(new FileInfo(info.FrontImageFileName)).Length : info.FrontImage == null ? 0 : info.FrontImage.Length;
				rearLen = info.ImagesOnDisk ? (int)(new FileInfo(info.RearImageFileName)).Length : info.RearImage == null ? 0 : info.RearImage.Length;

				// Images on disk are copied into the archive folders. Otherwise RRN is set first,
				// then the byte arrays are written through SaveImage.
				if (info.ImagesOnDisk)
				{
					archive.SequenceNum = info.EndoringSeqNum;

					axFile.CopyFile(info.FrontImageFileName, archive.FrontImage.Storage.ImageFolder);

					axFile.CopyFile(info.RearImageFileName, archive.RearImage.Storage.ImageFolder);
				}
				else
				{
					archive.RRN = info.ReturnRef;
					SaveImage(info.FrontImage, true, archive);
					SaveImage(info.RearImage, false, archive);
				}

				// This call supplies the file ID used for recalculation, the endorsement ID that
				// becomes the parent key, the final file name for the audit, and the forward date
				// string stamped on the records.
				ElleDexClient.GetPaperIDs(info, out chkID, out archiveID, out endorseID, out finalFile, out forwardDt);

				//need to verify that this is not a duplicate ref
				long? existingItemId = DbItem.GetReturnItemID(so, info.ReturnRef ?? -1);
				// A return item that already has this reference is deleted, so capturing the same
				// reference again replaces the earlier partial item. Without a reference, -1 is
				// looked up.
				if (existingItemId != null)
				{
					ItemIdentifier idelete = new ItemIdentifier(EItemType.ReturnItem, existingItemId);
					DbItem.Delete(so, idelete);

					log.LogItemInformationMessage(iid, EAuditType.ManualICLCreate , null, "Deleting an existing parital paper item because return reference number already exists. This is not an error and processing will continue normally.");
				}

				// These values are set by whichever branch runs and are read by the addendum and
				// image records: the parent ID, the front and rear lengths as strings, and the
				// sequence reference.
				iCLValue = -1;

				cashFL = "";
				cashRL = "";
				cashRef = "";

				#region Returns

				if (info.IsReturn)
				{
					archive.RRN = info.ReturnRef;

					X937Record31 X31 = new X937Record31();
					X31.DBConnectionString = X9Settings.ConnectionString;
					X31.LoadOptions = lo;
					X31.ForeignKeyID = endorseID ?? -1;
					X31.ReturnRef = info.ReturnRef.Value;
					X31.OnUs = info.OnUs;

					X31.AuxilliaryOnUs = info.AuxOnUs.DefaultIfEmpty("");
					X31.ECEInstitutionItemSequenceNumber = info.EndoringSeqNum.DefaultIfEmpty("");
					// For example, "123456789" gives "12345678" and the check digit "9".
					X31.PayorBankRoutingNumber = info.RoutingNum.Left(8);
					X31.PayorBankRoutingNumberCheckDigit = info.RoutingNum.Right(1);
					// The amount is converted to whole cents and truncated. For example, 12.345
					// becomes 1234.5, which becomes "1234". A null amount becomes "0".
					X31.ItemAmount = decimal.Truncate((info.ItemAmount ?? 0M) * 100M).ToString();
					X31.ReturnReason = info.ReturnReason == null ? "" : info.ReturnReason.ToString();
					X31.ReturnRef = info.ReturnRef ?? -1;
					X31.CashLetterBusinessDate = forwardDt;
					X31.ForwardBundleDate = forwardDt;

					X31.ChannelID = 1;

					X31.ExternalProcessingCode = info.EPC;
					X31.FrontImageDataIndex = "0";
					X31.FrontImageDataLength = frontLen.ToString();
					X31.RearImageDataIndex = "0";
					X31.RearImageDataLength = rearLen.ToString();

					X31.ItemStatus = EItemStatus.Unmatched;

					X31.IsPaper = true;
					X31.MatchWithItems = false;

					X31.Save();

					iid = new ItemIdentifier(EItemType.ReturnItem, X31.ID);

					ItemUpdateExInfo exinfo = new ItemUpdateExInfo();
					exinfo.Reservation = EReservation.NoRequirement;
					exinfo.ItemIdentifier = iid;
					exinfo.IsPaperCapture = true;
					exinfo.PaperCaptureFileName = info.PaperCaptureFileName;
					// The source general ledger is recorded only when DoGLAdjustment is true and a
					// ledger is given.
					exinfo.PaperCaptureSourceGL = info.DoGLAdjustment == true && !string.IsNullOrEmpty(info.SourceGeneralLedger) ? info.SourceGeneralLedger : null;
					exinfo.PaperCaptureGenLetter = info.GenerateLetter;

					exinfo.CarConf = info.CarConf;
					exinfo.MicrConf = info.MicrConf;

					DbItem.UpdateItemEx(so, exinfo);

					X937Record33 X33 = new X937Record33();
					// The type 33 record links to the type 31 record, so it must be saved after
					// X31.Save has assigned the ID.
					X33.ForeignKeyID = X31.ID;
					X33.PayorBankBusinessDate = forwardDt;
					X33.PayorBankItemSequenceNumber = "";
					X33.PayorBankName = "";
					X33.AuxilliaryOnUs = info.AuxOnUs;
					X33.Save();

					iCLValue = X31.ID;
					cashFL = X31.FrontImageDataLength;
					cashRL = X31.RearImageDataLength;
					cashRef = X31.ReturnRef.ToString();
				}
				#endregion

				#region forwards
				else
				{
					archive.CurrentImage.Item.SequenceNum = info.EndoringSeqNum;
					// A new type 25 record is created only when the identifier has no forward ID,
					// shown as -1. Otherwise the existing forward item is updated.
					if (info.ItemIdentifier.ForwardItemIDAsNeg1 == -1)
					{
						X937Record25 X25 = new X937Record25();
						X25.DBConnectionString = X9Settings.ConnectionString;
						X25.LoadOptions = lo;
						X25.ForeignKeyID = endorseID ?? -1;
						X25.ChannelID = 1;

						X25.FrontImageDataIndex = "0";
						X25.RearImageDataIndex = "0";

						X25.ItemCategoryID = 3;
						X25.DocumentationTypeIndicator = "G";

						X25.Save();

						iid = new ItemIdentifier(EItemType.ForwardItem, X25.ID);
					}


					ItemUpdateExInfo exinfo = new ItemUpdateExInfo();
					exinfo.Reservation = EReservation.NoRequirement;
					exinfo.ItemIdentifier = iid;
					exinfo.IsPaperCapture = true;
					exinfo.PaperCaptureFileName = info.PaperCaptureFileName;
					exinfo.CarConf = info.CarConf;
					exinfo.MicrConf = info.MicrConf;

					exinfo.FrontImageFileName = archive.FrontImage.ImageRelativePath;
					exinfo.RearImageFileName = archive.RearImage.ImageRelativePath;
					DbItem.UpdateItemEx(so, exinfo);


					ItemUpdateInfo info2 = new ItemUpdateInfo();
					info2.Reservation = EReservation.NoRequirement;
					info2.ItemIdentifier = iid;
					info2.RoutingRule = info.RoutingRule;
					info2.FrontImageDataLength = frontLen;
					info2.RearImageDataLength = rearLen;
					info2.OnUs = info.OnUs;
					info2.AuxOnUs = info.AuxOnUs.DefaultIfEmpty("");
					info2.EPC = info.EPC;
					// The routing split is skipped when no routing number is present, which leaves
					// the routing fields unset.
					if (info.RoutingNum != null)
					{
						info2.RoutingNum = info.RoutingNum.Left(8);
						info2.CheckDigit = info.RoutingNum.Right(1);
					}
					info2.ItemAmount = info.ItemAmount ?? 0;
					// With the setting on, forwards stay Unmatched. Otherwise AutoAccepted becomes
					// MarkedForDeposit, and every other rule becomes WaitingReview.
					if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
					{
						info2.ItemStatus = EItemStatus.Unmatched;
					}
					else
					{
						switch (info.RoutingRule)
						{
							//This paper item was accepted to deposit.
							case ERoutingRule.AutoAccepted:
								info2.ItemStatus = EItemStatus.MarkedForDeposit;
								break;
							//This paper item is waiting for general review.
							case ERoutingRule.GeneralReview:
							case ERoutingRule.Undefined:
							default:
								info2.ItemStatus = EItemStatus.WaitingReview;
								break;
						}
					}
					DbItem.UpdateItem(so, info2);

					// Forward items use the item ID and the endorsing sequence number as the
					// reference, where returns use the record ID and the return reference.
					iCLValue = iid.ForwardItemIDAsNeg1;
					cashFL = (info2.FrontImageDataLength ?? 0).ToString();
					cashRL = (info2.RearImageDataLength ?? 0).ToString();
					cashRef = info.EndoringSeqNum;
				}
				#endregion

				if (info.Add26)
				{
					X937Record26 X26 = new X937Record26();
					X26.DBConnectionString = X9Settings.ConnectionString;
					X26.LoadOptions = lo;

					// Return items link through ForeignKeyID2 and forward items through
					// ForeignKeyID. The 28 and 50 records follow the same pattern.
					if (info.IsReturn)
					{
						X26.ForeignKeyID2 = iCLValue;
					}
					else
					{
						X26.ForeignKeyID = iCLValue;
					}
					X26.BOFDBusinessDate = forwardDt;
					X26.BOFDDepositBranch = "Sample Lending";
					X26.BOFDDepositAccountNumber = "";
					X26.BOFDItemSequenceNumber = cashRef;
					X26.BOFDRoutingNumber = info.RoutingNum;
					X26.Save();
				}
				if (info.Add28)
				{
					X937Record28 X28 = new X937Record28();
					X28.DBConnectionString = X9Settings.ConnectionString;
					X28.LoadOptions = lo;

					if (info.IsReturn)
					{
						X28.ForeignKeyID2 = iCLValue;
					}
					else
					{
						X28.ForeignKeyID = iCLValue;
					}
					X28.EndorsingBankEndorsementDate = DateTime.Now.AtMidnight();
					X28.EndorsingBankItemSequenceNumber = cashRef;
					X28.EndorsingBankRoutingNumber = info.RoutingNum;
					X28.Save();
				}

				// The first 50/52 pair describes the front view, with side "0" and the front
				// length and key.
				X937Record50 X50 = new X937Record50();
				X50.DBConnectionString = X9Settings.ConnectionString;
				X50.LoadOptions = lo;

				if (info.IsReturn)
				{
					X50.ForeignKeyID2 = iCLValue;
				}
				else
				{
					X50.ForeignKeyID = iCLValue;
				}
				X50.ViewSideIndicator = "0";
				X50.ImageViewFormatIndicator = "00";
				X50.ImageViewCompressionAlgorithmIdentifier = "00";
				X50.DigitalSignatureIndicator = "0";
				X50.ImageCreatorDate = forwardDt;
				X50.ImageCreatorRoutingNumber = X9Settings.MatchRoutingNum;
				X50.ImageViewDataSize = cashFL;

				X50.Save();

				X937Record52 X52 = new X937Record52();
				X52.DBConnectionString = X9Settings.ConnectionString;
				X52.LoadOptions = lo;
				X52.ForeignKeyID = X50.ID;

				X52.BundleBusinessDate = forwardDt;
				X52.ImageDataLength = cashFL;
				X52.CycleNumber = "00";
				X52.ECEInstitutionItemSequenceNumber = cashRef;
				X52.ECEInstitutionRoutingNumber = X9Settings.EndorsingBankRoutingNum;
				X52.ImageReferenceKeyLength = "0000";
				X52.ClippingOrigin = "0";
				X52.DigitalSignatureLength = "0000";
				X52.SecurityKeyName = archive.FrontImage.KeyName;

				X52.Save();

				// The rear pair reuses the same objects: ID is reset to -1, and the side, size and
				// key are changed before saving again. X52 then points at the X50.ID produced by
				// the second save.
				X50.ID = -1;
				X50.ViewSideIndicator = "1";
				X50.ImageViewDataSize = cashRL;
				X50.Save();

				X52.ID = -1;
				X52.ForeignKeyID = X50.ID;
				X52.ImageDataLength = cashRL;

				X52.SecurityKeyName = archive.RearImage.KeyName;

				X52.Save();

				// After its records exist, a return item gets the savings-and-checking category,
				// Unmatched status and the information note.
				if (info.IsReturn)
				{
					X9Item X9Item = new X9Item(X9Settings.ConnectionString, iid);
					ItemUpdateInfo info2 = new ItemUpdateInfo();
					info2.Reservation = EReservation.NoRequirement;
					info2.ItemCategoryID = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
					info2.ItemStatus = EItemStatus.Unmatched;
					X9Item.Update(info2);
					X9Item.AddNote(info.InformationNote);
				}

				//We will need to recalculate the file because we cannot guarantee that we will have a matching batch
				X9Calc.RecalcFile(chkID);

				success = true;

				log.LogItemAudit(iid, EAuditType.ManualICLCreate, null, "Successfully captured paper item into file " + finalFile);


			}
			catch (Exception ie)
			{
				// The exception is audited and the method returns false instead of throwing.
				HandleException(ie);
			}
			// The item is deleted on failure so that a half-built capture does not remain.
			if (!success && iid != null)
			{
				log.LogErrorMessage(iid, EAuditType.ManualICLCreate , null, "Deleting item for failed paper capture");
				DbItem.Delete(so, iid);
			}
			return success;

		}

		/// <summary>
		/// The images are copied into the verified folder and analysed. The method returns true
		/// only when the result carries no error and its code is Ok, and it fills info whether or
		/// not it succeeds.
		/// </summary>
		public bool PrepareCheck(ref PaperItemInfo info, MelsaRia.X9SQL.Import.LoadOptions lo)
		{
			bool success = true;
			ElroRia.Data.Result amcRes = new ElroRia.Data.Result();
			AMCLogger logger = new AMCLogger();

			MelsaRia.Tools.Benchmark bench = new Tools.Benchmark();
			try
			{
				// This sets a static URL, so it affects every later Verify use in the process.
				ElroRia.ImageAnalysis.Verify.VerifyUrl = X9Settings.VerifyUrl;
				logger.Subject = "Prepare " + info.EndoringSeqNum;
				logger.AuditType = EAuditType.ManualPaperCapture;
				logger.Item = info.ItemIdentifier;

				logger.LogItemInformationMessage(info.ItemIdentifier, EAuditType.ManualPaperCapture, null, "Preparing check...");
				logger.TechyInfo = string.Format("ItemID:{0} EndorsingSeqNum:{1}", info.ItemIdentifier, info.EndoringSeqNum);
				logger.ForceTechyInfo = true;

				//This is the scanner upload folder.  The files should have already been copied to this folder but we will make sure.

				string uploadFolder = X9Settings.ScannerUploadFolder;
				string imageFolderDest = X9Settings.ScannerVerifiedImageFolder;
				// CreateDirectory does nothing when the folder already exists, so these calls are
				// safe to repeat.
				Directory.CreateDirectory(uploadFolder);
				Directory.CreateDirectory(imageFolderDest);

				axFile.CopyFile(info.FrontImageFileName, imageFolderDest);			
				axFile.CopyFile(info.RearImageFileName, imageFolderDest);

				logger.LogItemInformationMessage(info.ItemIdentifier, EAuditType.ManualPaperCapture, null, "Saved images");

				VerifyOptions voptions = new VerifyOptions();
				voptions.IncludeCAR = true;


				// The CAR threshold of 80 here matches the confidence cutoff for auto acceptance
				// below.
				var opts = new ElroRia.Data.Models.AnalyzeOptions
				{
					GenerateBlackWhiteImages = true,
					GenerateGrayImages = false,
					CaptureAmounts = true,
					VerifyOptions = voptions,
					CarConfidenceThreshold = Convert.ToInt32(80),
					RecognitionMode = RecognitionModes.RequiresVerifyConfirmation
				};

				SingleItemAnalysis itemAnalysis = new SingleItemAnalysis(opts, X9Settings.VerifyUrl, logger);

				Item item = new Item();
				item.FrontImagePath = info.FrontImageFileName;
				item.RearImagePath = info.RearImageFileName;

				item.FrontImageIndex = 1;
				item.RearImageIndex = 1;

				try
				{

					// An analysis exception is turned into a GeneralFailure result, so processing
					// continues and success comes out false.
					amcRes = itemAnalysis.AnalyzeItem(item, true).MicrReadResult;
				}
				catch (Exception ex)
				{
					logger.LogErrorMessage(ex, "Unable to analyze item");
					amcRes.Code = AmcResultCode.GeneralFailure;
					amcRes.ErrorMessage += " Exception in AnalyzeItem";
				}

				if (amcRes == null)
				{
					throw new Exception("AnalyzeItem returned a null AmcResult");
				}

				if (amcRes.IsError)
				{
					logger.LogErrorMessage(info.ItemIdentifier, EAuditType.ManualPaperCapture, null, "Error analyzing item. " + amcRes.ErrorMessage);
				}

				if (info == null)
				{
					logger.LogErrorMessage(info.ItemIdentifier, EAuditType.ManualPaperCapture, null, "Info is null");
				}
				success = (!amcRes.IsError) && (amcRes.Code == AmcResultCode.Ok);
				// The rule defaults to GeneralReview. It becomes AutoAccepted only when analysis
				// succeeded, CARConf is at least 80 and AmpLibMicrOk is true. For example, CARConf
				// 79 stays at GeneralReview.
				info.RoutingRule = ERoutingRule.GeneralReview;
				// These fields are copied from the item even when analysis failed.
				info.ItemAmount = item.CAR;
				info.CarConf = item.CARConf;
				info.MicrConf = item.AmpLibMicrLineConf;
				if (item.OnUs != null)
				{
					// Every "C" becomes "/". For example, "123C45" becomes "123/45".
					info.OnUs = item.OnUs.Replace("C", "/");
				}

				info.AuxOnUs = item.AuxOnUs;
				info.RoutingNum = item.RoutingNumber;
				if ((success) && (item.CARConf >= 80))
				{
					if (item.AmpLibMicrOk == true)
					{
						info.RoutingRule = ERoutingRule.AutoAccepted;
					}
				}

				// The benchmark measures the time since it was created at the top of the method.
				logger.Benchmark = bench.Duration;

				logger.LogItemInformationMessage(info.ItemIdentifier, EAuditType.ManualPaperCapture, null, "Analyzed item " + info.RoutingRule.ToString().InsertSpacesBeforeCaps() + ". CAR:" + item.CAR + " CARConf:" + item.CARConf + " MICR Conf:" + item.AmpLibMicrLineConf + " ");
			}
			catch (Exception ex)
			{
				success = false;
				logger.LogErrorMessage(ex, "Error in prepare check");
			}
			return success;

		}
	}

	/// <summary>
	/// PaperItemInfo carries one capture between PrepareCheck and AddPaperItem. ImagesOnDisk
	/// chooses between the file name properties and the byte arrays.
	/// </summary>
	public class PaperItemInfo
	{
		public bool ImagesOnDisk { get; set; }
		public byte[] FrontImage { get; set; }

		public byte[] RearImage { get; set; }

		public string FrontImageFileName { get; set; }
		public string RearImageFileName { get; set; }

		public string RawFrontImageFileName { get; set; }
		public string RawRearImageFileName { get; set; }
		public string RawMicrFileName { get; set; }

		public string OnUs { get; set; }
		public string AuxOnUs { get; set; }
		public string EPC { get; set; }
		public string RoutingNum { get; set; }

		public decimal? ItemAmount { get; set; }
		/// <summary>
		/// ReturnRef is required whenever IsReturn is true, and it is also used to find an earlier
		/// item to replace.
		/// </summary>
		public long? ReturnRef { get; set; }
		public char? ReturnReason { get; set; }
		public DateTime? BusinessDate { get; set; }

		public string EndoringSeqNum { get; set; }
		public string DepositAccountNum { get; set; }
		public string SourceGeneralLedger { get; set; }
		public bool? DoGLAdjustment { get; set; }
		public bool? GenerateLetter { get; set; }
		public string InformationNote { get; set; }

		public string PaperCaptureFileName { get; set; }

		public ERoutingRule RoutingRule { get; set; }

		public bool Add26 { get; set; }
		public bool Add28 { get; set; }

		public int? CarConf { get; set; }
		public int? MicrConf { get; set; }

		/// <summary>
		/// New instances default to a return, with an empty identifier and user, so forward
		/// captures must set IsReturn to false.
		/// </summary>
		public bool IsReturn { get; set; } = true;
		public ItemIdentifier ItemIdentifier { get; set; } = new ItemIdentifier();

		public UserInfo User { get; set; } = new UserInfo();
	}
}
