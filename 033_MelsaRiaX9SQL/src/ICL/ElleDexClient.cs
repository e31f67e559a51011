/*
 * Creates paper-capture items in an X9.37 record store, derives image and raw capture file names,
 * and defines the layout of the type 61 credit item record. GetPaperIDs either reuses today's
 * paper file, cash letter and bundle, or writes a fresh 01/10/20/70/90/99 record chain.
 * AddPeliminaryPaperItem then places a type 25 item under that bundle and flags it as paper
 * capture. Both methods route caught exceptions through HandleException under the manual paper
 * capture audit type and report failure by returning false. X937Record61 picks a Wells or AMP
 * field layout from the item channel and maps its named properties onto slots of its field data
 * array that depend on that layout.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;
using System.IO;
using MelsaRia.X9SQL.Tasks;
using MelsaRia.X9SQL.Import;

namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Holds only static members, so it keeps no state between calls. Each database write here uses
	/// X9Settings.ConnectionString and a new LoadOptions pointing at X9Settings.WorkFolder with a
	/// 1000 ms wait between retries.
	/// </summary>
	public class ElleDexClient
	{
		/// <summary>
		/// Prefix for today's paper file; for example, on 5 March it yields PAP_0305, which
		/// GetPaperIDs passes to the type 01 record. It reads the local clock on every access, so
		/// the value changes at midnight.
		/// </summary>
		public static string TodayFileName
		{
			get { return "PAP_" + DateTime.Now.ToString("MMdd"); }
		}

		/// <summary>
		/// Builds a default archive only to reuse its image naming: it marks which side is current,
		/// sets the item RRN, and returns the front or rear name accordingly.
		/// </summary>
		public static string ImageFileName(long? rrn, bool isFront)
		{
			X9Archive archive = new X9Archive();
			archive.CurrentImage.IsFront = isFront;
			archive.FrontImage.Item.RRN = rrn;
			return isFront ? archive.FrontImage.ImageFileName : archive.RearImage.ImageFileName;
		}

		/// <summary>
		/// Resolves an image file name from a sequence number alone. A throwaway ItemLoadTask
		/// carries the sequence, and passing a null folder makes FrontFileName or RearFileName
		/// return the bare name with no directory. A null sequence throws instead of producing a
		/// name.
		/// </summary>
		public static string ImageFileName(string seq, bool isFront)
		{
			if (seq == null)
				throw new Exception("Sequence is not set");
			ItemLoadTask t = new ItemLoadTask();
			t.SequenceNum = seq;
			return isFront ? FrontFileName(null, t) : RearFileName(null, t);
		}

		/// <summary>
		/// Raw MICR text path for a capture; for example, sequence 42 and user 7 give 42_7_micr.txt
		/// inside imageFolder. The raw front and rear image names below follow the same
		/// sequence_user pattern.
		/// </summary>
		public static string RawMicrFileName(string imageFolder, ItemLoadTask t)
		{
			return Path.Combine(imageFolder, string.Format("{0}_{1}_micr.txt", t.SequenceNum, t.UserID));
		}

		/// <summary>
		/// Names the front image through X9Archive's naming, seeded with the current time as
		/// business date and with the task's sequence number.
		/// </summary>
		public static string FrontFileName(string imageFolder, ItemLoadTask t)
		{
			X9Archive archive = new X9Archive();
			archive.BusinessDate = DateTime.Now;
			archive.SequenceNum = t.SequenceNum;
			archive.CurrentImage.IsFront = true;
			string keyName = archive.KeyName;
			string imageFileName = archive.CurrentImage.ImageFileName;
			// A null or empty folder returns just the file name, which ImageFileName(string, bool)
			// relies on.
			if (string.IsNullOrEmpty(imageFolder))
				return imageFileName;
			else
				return Path.Combine(imageFolder, imageFileName);
		}

		public static string RawFrontFileName(string imageFolder, ItemLoadTask t)
		{
			return Path.Combine(imageFolder, string.Format("{0}_{1}_front.jpg", t.SequenceNum, t.UserID));
		}

		/// <summary>
		/// Mirror of FrontFileName with the rear side selected; keep the two in step if the naming
		/// seed changes.
		/// </summary>
		public static string RearFileName(string imageFolder, ItemLoadTask t)
		{
			X9Archive archive = new X9Archive();
			archive.BusinessDate = DateTime.Now;
			archive.SequenceNum = t.SequenceNum;
			archive.CurrentImage.IsFront = false;
			string keyName = archive.KeyName;
			string imageFileName = archive.CurrentImage.ImageFileName;
			if (string.IsNullOrEmpty(imageFolder))
				return imageFileName;
			else
				return Path.Combine(imageFolder, imageFileName);
		}

		public static string RawRearFileName(string imageFolder, ItemLoadTask t)
		{
			return Path.Combine(imageFolder, string.Format("{0}_{1}_rear.jpg", t.SequenceNum, t.UserID));
		}

		/// <summary>
		/// Tags every failure logged from this class with the manual paper capture audit type
		/// before handing it to the shared handler.
		/// </summary>
		private static void HandleException(Exception ex, string msg = "")
		{
			SqlOptions sqlOptions = DbCommon.GetOptions();
			sqlOptions.AuditType = EAuditType.ManualPaperCapture;
			DbCommon.HandleException(ex, sqlOptions, msg);
		}

		/// <summary>
		/// Creates the preliminary check item for a manually captured paper document and outputs
		/// its identifier. It needs GetPaperIDs to supply a bundle, saves a type 25 item with
		/// zeroed image pointers, then marks the item as paper capture by the given user. Returns
		/// false if the save fails or any step throws.
		/// </summary>
		public static bool AddPeliminaryPaperItem(PaperItemInfo info, out ItemIdentifier iid)
		{
			bool success = false;
			iid = new ItemIdentifier();
			SqlOptions sqlOptions = DbCommon.GetOptions();
			DBLogger dbLogger = new DBLogger();
			try
			{
				dbLogger.AuditType = EAuditType.ManualPaperCapture;
				LoadOptions loadOptions = new LoadOptions();
				loadOptions.WorkFolder = X9Settings.WorkFolder;
				loadOptions.WaitBetweenRetriesMs = 1000;
				// A return item must carry ReturnRef; if it is missing, the method throws and ends
				// in the cleanup path below.
				if (info.IsReturn)
				{
					if (!info.ReturnRef.HasValue)
						throw new Exception("ReturnRef is not set");
				}
				dbLogger.Subject = info.EndoringSeqNum;
				DateTime businessDate = DateTime.Now;
				long? clID;
				long? fileID;
				long? bundleID;
				string filename;
				string YYYYMMDD;
				// Obtains today's paper bundle, creating the file chain on first use; a failure
				// here aborts before any item is written.
				if (!GetPaperIDs(info, out fileID, out clID, out bundleID, out filename, out YYYYMMDD))
					throw new Exception("Paper file IDs could not be obtained");
				X937Record25 rec = new X937Record25();
				rec.DBConnectionString = X9Settings.ConnectionString;
				rec.LoadOptions = loadOptions;
				// Links the item to the bundle; a null bundle ID becomes -1.
				rec.ForeignKeyID = bundleID.GetValueOrDefault(-1);
				rec.OnUs = info.OnUs;
				rec.AuxilliaryOnUs = info.AuxOnUs.DefaultIfEmpty("");
				rec.ECEInstitutionItemSequenceNumber = info.EndoringSeqNum.DefaultIfEmpty("");
				// The routing number is split into the payor field and its check digit; for
				// example, 123456789 gives 12345678 and 9.
				rec.PayorBankRoutingNumber = info.RoutingNum.Left(8);
				rec.PayorBankRoutingNumberCheckDigit = info.RoutingNum.Right(1);
				// The amount is multiplied by 100 before formatting, so 12.34 becomes 1234 in the
				// minor unit; a null amount is saved as zero.
				rec.ItemAmount = ((info.ItemAmount.GetValueOrDefault(0) * 100)).ToString();
				rec.ChannelID = 1;
				rec.ExternalProcessingCode = info.EPC;
				// No image is attached yet, so both sides get a zero index and length.
				rec.FrontImageDataIndex = "0";
				rec.FrontImageDataLength = "0";
				rec.RearImageDataIndex = "0";
				rec.RearImageDataLength = "0";
				rec.ItemCategoryID = X9Settings.DefaultItemCategoryID;
				rec.DocumentationTypeIndicator = "G";
				rec.ItemStatus = EItemStatus.Presented;
				success = rec.Save();
				// The new row ID is known only after a successful save; it becomes the forward
				// item ID used to update the item's extended info.
				if (success)
				{
					iid.ForwardItemID = rec.ID;
					X9ItemClient client = new X9ItemClient(X9Settings.ConnectionString, iid);
					ItemUpdateExInfo uix = new ItemUpdateExInfo();
					uix.Reservation = EReservation.NoRequirement;
					uix.IsPaperCapture = true;
					uix.PaperCaptureUserID = info.User.UserID;
					client.Update(uix);
				}
				// The normal path returns here whether or not Save succeeded, so the code after
				// the catch runs only when an exception was caught.
				return success;
			}
			catch (Exception ex)
			{
				HandleException(ex, "");
			}
			// iid is always constructed at the top, so after any caught exception this logs and
			// deletes whatever item the identifier points at, undoing a partial capture.
			if (!success && iid != null)
			{
				dbLogger.LogErrorMessage(iid, EAuditType.ManualPaperCapture, null, "Deleting item for failed paper capture");
				DbItem.Delete(sqlOptions, iid);
			}
			return success;
		}

		/// <summary>
		/// Finds or creates today's paper file, cash letter and bundle, and outputs their IDs
		/// together with a file name and the YYYYMMDD date string. All outputs are reset first, so
		/// on failure callers see nulls and empty strings, although YYYYMMDD may already hold
		/// today's date.
		/// </summary>
		public static bool GetPaperIDs(PaperItemInfo info, out long? fileID, out long? clID, out long? bundleID, out string filename, out string YYYYMMDD)
		{
			bool success = false;
			SqlOptions sqlOptions = DbCommon.GetOptions();
			DBLogger dbLogger = new DBLogger();
			fileID = null;
			clID = null;
			bundleID = null;
			filename = "";
			YYYYMMDD = "";
			try
			{
				dbLogger.Subject = info.EndoringSeqNum;
				dbLogger.AuditType = EAuditType.ManualPaperCapture;
				YYYYMMDD = DateTime.Now.ToYYYYMMDD();
				// The file prefix carries an underscore (PAP_0305), while the cash letter and
				// bundle IDs do not (PAP0305).
				string prefix = TodayFileName;
				string clid = "PAP" + DateTime.Now.ToString("MMdd");
				string bundleid = clid;
				bool addToCurrentCL = false;
				// When today's paper records already exist, their IDs are returned directly, so
				// repeat captures on one day share one bundle.
				if (DbFile.GetTodaysPaperFiles(sqlOptions, out fileID, out clID, out bundleID, out filename))
					return true;
				LoadOptions loadOptions = new LoadOptions();
				loadOptions.WorkFolder = X9Settings.WorkFolder;
				loadOptions.WaitBetweenRetriesMs = 1000;
				if (addToCurrentCL)
				{
					X937Record20 rec20 = new X937Record20();
					rec20.DBConnectionString = X9Settings.ConnectionString;
					rec20.LoadOptions = loadOptions;
					rec20.ForeignKeyID = clID.GetValueOrDefault(-1);
					rec20.BundleID = bundleid;
					rec20.BundleBusinessDate = YYYYMMDD;
					rec20.BundleCreationDate = YYYYMMDD;
					rec20.Save();
					X937Record70 rec70 = new X937Record70();
					rec70.DBConnectionString = X9Settings.ConnectionString;
					rec70.LoadOptions = loadOptions;
					rec70.ForeignKeyID = rec20.ID;
					rec70.Save();
					bundleID = rec20.ID;
				}
				else
				{
					// Builds the X9.37 hierarchy in order: file header 01, cash letter header 10
					// under it, bundle header 20 under the cash letter, then bundle control 70,
					// cash letter control 90 and file control 99. Each record's ForeignKeyID is
					// the saved ID of its parent, so the saves must run in this order.
					X937Record01 rec01 = new X937Record01(prefix, "", FileEncodingType.ASCII, ByteOrderType.Intel, "");
					rec01.DBConnectionString = X9Settings.ConnectionString;
					rec01.LoadOptions = loadOptions;
					rec01.FileCreationDate = YYYYMMDD;
					rec01.FileCreationTime = DateTime.Now.ToHHMMSS();
					rec01.ChannelID = 1;
					// Standard level 03, marked as a test file and not a resend.
					rec01.StandardLevel = "03";
					rec01.TestFileIndicator = "T";
					rec01.ResendIndicator = "N";
					// A failed save of any of the three header records throws and ends in
					// HandleException with a false result. The saves of the 70, 90 and 99 control
					// records do not affect the result.
					if (!rec01.Save())
						throw new Exception("Paper file could not be saved");
					X937Record10 rec10 = new X937Record10();
					rec10.DBConnectionString = X9Settings.ConnectionString;
					rec10.LoadOptions = loadOptions;
					rec10.ForeignKeyID = rec01.ID;
					rec10.CashLetterID = clid;
					// The cash letter and bundle reuse the file's creation date and time, so all
					// three headers agree.
					rec10.CashLetterBusinessDate = rec01.FileCreationDate;
					rec10.CashLetterCreationDate = rec01.FileCreationDate;
					rec10.CashLetterCreationTime = rec01.FileCreationTime;
					rec10.CashLetterRecordTypeIndicator = "I";
					rec10.CashLetterDocumentationTypeIndicator = "G";
					if (!rec10.Save())
						throw new Exception("Paper cash letter could not be saved");
					X937Record20 rec20 = new X937Record20();
					rec20.DBConnectionString = X9Settings.ConnectionString;
					rec20.LoadOptions = loadOptions;
					rec20.ForeignKeyID = rec10.ID;
					rec20.BundleID = bundleid;
					rec20.BundleBusinessDate = rec01.FileCreationDate;
					rec20.BundleCreationDate = rec01.FileCreationDate;
					if (!rec20.Save())
						throw new Exception("Paper bundle could not be saved");
					X937Record70 rec70 = new X937Record70();
					rec70.DBConnectionString = X9Settings.ConnectionString;
					rec70.LoadOptions = loadOptions;
					rec70.ForeignKeyID = rec20.ID;
					rec70.Save();
					X937Record90 rec90 = new X937Record90();
					rec90.DBConnectionString = X9Settings.ConnectionString;
					rec90.LoadOptions = loadOptions;
					rec90.ForeignKeyID = rec10.ID;
					rec90.Save();
					X937Record99 rec99 = new X937Record99();
					rec99.DBConnectionString = X9Settings.ConnectionString;
					rec99.LoadOptions = loadOptions;
					rec99.ForeignKeyID = rec01.ID;
					rec99.Save();
					// The IDs handed back are those of the file, cash letter and bundle headers;
					// items attach to the bundle.
					fileID = rec01.ID;
					clID = rec10.ID;
					bundleID = rec20.ID;
				}
				success = true;
			}
			catch (Exception ex)
			{
				HandleException(ex, "");
			}
			return success;
		}
	}

	/// <summary>
	/// Credit item record, type 61, stored in _X937_61_CreditItem. Its field list depends on the
	/// channel's Source61Version: a Wells layout with 22 entries, or an AMP layout with 25 entries
	/// adjusted per version. The index-based properties below follow whichever layout was chosen.
	/// </summary>
	public class X937Record61 : BaseRecord
	{
		private X9SQLField[] m_arFields;

		public override string RecordTypeString
		{
			get
			{
				return "61";
			}
		}
		public override string TableName
		{
			get { return "_X937_61_CreditItem"; }
		}
		public override string TableID
		{
			get { return "CreditItemID"; }
		}
		public override bool AllowLateParse
		{
			get { return false; }
		}

		/// <summary>
		/// Sized for the longer AMP layout; the Wells layout uses only the first 22 slots.
		/// </summary>
		private string[] m_arFieldData = new string[25];
		public X937Record61(X937Record61 from)
			: base(from)
		{
		}
		/// <summary>
		/// Reads the channel's 61 version once, storing it and building the matching field list.
		/// RecordFormat must be set here because every slot accessor switches on it.
		/// </summary>
		public X937Record61(int ItemChannelID)
		{
			Channel channel = X9Settings.GetChannel(ItemChannelID);
			RecordFormat = (X9RecordFormat)channel.Source61Version;
			SetFields((X9RecordFormat)channel.Source61Version);
		}

		private bool IsWells(X9RecordFormat format)
		{
			return format == X9RecordFormat.WellsFargo937 ||
				   format == X9RecordFormat.WellsFargo936 ||
				   format == X9RecordFormat.WellsFargo936;
		}

		private void SetFields(X9RecordFormat format)
		{
			if (IsWells(format))
			{
				// Wells layout: the fixed-width fields from Record Type through Reserved have
				// lengths adding to 80 (2+12+17+6+9+15+15+1+1+1+1). The ID and image entries
				// without a length sit in slots 0-1 and 13-21.
				m_arFields = new X9SQLField[] 
                {
				    new X9SQLField( false,	"N",	true,	"@BundleID",		SqlDbType.BigInt ),							//Bundle ID
				    new X9SQLField( false,	"N",	true,	"@CLID",			SqlDbType.BigInt		),		//CL ID
				    new X9SQLField(2,		"N",	true,	"Record Type",		SqlDbType.VarChar	),			//Record Type
				    new X9SQLField(12,		"N",	true,	"@ItemAmt",			SqlDbType.Money			),
				    new X9SQLField(17,		"NBSM",	true,	"@AccountNum",		SqlDbType.VarChar	),			//Customer Account Number
				    new X9SQLField(6,		"NBSM",	 false,	"@ProcessControl",	SqlDbType.VarChar	),			//Process Control Field
				    new X9SQLField(9,		"N",	 true,	"@RoutingNum",		SqlDbType.VarChar	),			//ABA Number
				    new X9SQLField(15,		"NBSM",	false,	"@SerialNum",		SqlDbType.VarChar),				//Item Serial Number
				    new X9SQLField(15,		"NB", false,	"@SequenceNum",		SqlDbType.VarChar),				//Trace Number/DDA Number
				    new X9SQLField(1,		"NBSM",	true,	"@EPC",				SqlDbType.VarChar),				//EPC
				    new X9SQLField(1,		"AN",	false,	"@TypeOfAccountCode", SqlDbType.VarChar	),		//Type of account code (AN)
				    new X9SQLField(1,		"ANS",	false,	"@SourceOfWork",	SqlDbType.VarChar	),			//Source of work code (DE-AN,SP)
				    new X9SQLField(1,		"B",	false,	"@Reserved",		SqlDbType.VarChar	),			//(Blank) 
                    new X9SQLField(	false,		"N",	false,	"@FrontImageDataIndex",		SqlDbType.BigInt	),
                    new X9SQLField(	false,		"N",	false,	"@FrontImageDataLength",	SqlDbType.Int	),
                    new X9SQLField(	false,		"N",	false,	"@RearImageDataIndex",		SqlDbType.BigInt	),
                    new X9SQLField(	false,		"N",	false,	"@RearImageDataLength",		SqlDbType.Int	),
				    new X9SQLField(	false,		"N",	false,	"@PickListRef",			SqlDbType.BigInt	),		//Image Reference Key
                    new X9SQLField( false,      "N",    true,   "@UserID",              SqlDbType.Int),
                    new X9SQLField( false,      "N",    false,   "@BusinessUserID",     SqlDbType.Int),
                    new X9SQLField( false,      "N",    false,   "@ItemCategoryID",      SqlDbType.Int),
                    new X9SQLField( false,      "N",    false,   "@ItemChannelID",      SqlDbType.Int),
                };
			}
			else
			{
				// AMP layout before the per-version changes: the fixed-width lengths from Record
				// Type to Reserved add to 81, and each version case below brings the total of
				// fields counted as X9.37 fields to 80.
				m_arFields = new X9SQLField[] 
                {
				    new X9SQLField( false,	"N",	true,	"@BundleID",		SqlDbType.BigInt ),							//Bundle ID
				    new X9SQLField( false,	"N",	true,	"@CLID",			SqlDbType.BigInt		),		//CL ID
				    new X9SQLField(2,		"N",	true,	"Record Type",		SqlDbType.VarChar	),			//Record Type
				    new X9SQLField(1,		"N",	false,	"@RecordUsageIndicator",		SqlDbType.VarChar	),			//(7) Record Usage Indicator (AN, SP)
				    new X9SQLField(15,		"NBSM",	true,	"@AuxOnUs",				SqlDbType.VarChar		),		//18 Auxiliary OnUs
				    new X9SQLField(1,		"NB",	true,	"@EPC",					SqlDbType.VarChar	),			//25 EPC
				    new X9SQLField(9,		"N",	true,	"@RoutingNum",			SqlDbType.VarChar	),			//31 Payor Bank Routing
				    new X9SQLField(20,		"NBSM",	true,	"@AccountNum",			SqlDbType.VarChar	),			//35 OnUs
				    new X9SQLField(10,		"N",	true,	"@ItemAmt",				SqlDbType.Money			),			//42 Amount
				    new X9SQLField(15,		"ANS",	false,	"@SequenceNum",			SqlDbType.VarChar	),			//56 ECE
				    new X9SQLField(1,		"ANS",	false,	"@DocTypeIndicator",	SqlDbType.VarChar	),			//60 DDT (96 AMP)
				    new X9SQLField(1,		"ANS",	false,	"@TypeOfAccountCode",	SqlDbType.VarChar	),			//61 Type of Account Code (96 AMP)
				    new X9SQLField(1,		"ANS",	false,	"@SourceOfWork",		SqlDbType.VarChar	),			//62 Source of Work (96 AMP)
				    new X9SQLField(1,		"ANS",	false,	"@WorkType",			SqlDbType.VarChar	),			//63 Work Type (96 AMP)
				    new X9SQLField(1,		"ANS",	false,	"@DebitCreditIndicator",SqlDbType.VarChar	),			//64 Debit Credit Indicator (96 AMP)
				    new X9SQLField(3,		"AB",	false,	"@Reserved",			SqlDbType.VarChar	),			//65-67 Reserved

				    new X9SQLField(	false,	"N",	false,	"@FrontImageDataIndex",	SqlDbType.BigInt	),
				    new X9SQLField(	false,	"N",	false,	"@FrontImageDataLength",SqlDbType.Int	),
				    new X9SQLField(	false,	"N",	false,	"@RearImageDataIndex",	SqlDbType.BigInt	),
				    new X9SQLField(	false,	"N",	false,	"@RearImageDataLength",	SqlDbType.Int	),
				    new X9SQLField(	false,	"N",	false,	"@PickListRef",			SqlDbType.BigInt	),
				    new X9SQLField( false,  "N",    true,   "@UserID",				SqlDbType.Int),
                    new X9SQLField( false,  "N",    false,  "@BusinessUserID",		SqlDbType.Int),
                    new X9SQLField( false,  "N",    false,  "@ItemCategoryID",		SqlDbType.Int),
                    new X9SQLField( false,  "N",    false,  "@ItemChannelID",		SqlDbType.Int),
                };
				// Indices refer to the AMP list: 3 is the usage indicator, 12 source of work, 13
				// work type, 14 debit credit indicator and 15 reserved. For example, AmpVersion1
				// drops 13 and 14 (−2) and widens 12 to 2 (+1), giving 81−2+1=80. Any non-Wells
				// format not listed throws, so the constructor fails for it.
				switch (format)
				{
					case X9RecordFormat.AmpVersion1:
						m_arFields[12].Length = 2;
						m_arFields[13].IsX937Field = false;
						m_arFields[14].IsX937Field = false;
						break;
					case X9RecordFormat.AmpVersion2:
						m_arFields[3].IsX937Field = false;
						break;
					case X9RecordFormat.AmpVersion3:
						m_arFields[15].Length = 4;
						m_arFields[13].IsX937Field = false;
						m_arFields[14].IsX937Field = false;
						break;
					default:
						throw new Exception($"Unable to determine 61 fields for {format}");
				}
			}
		}

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get
			{
				return null;
			}
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		internal X9RecordFormat RecordFormat { get; set; }
		/// <summary>
		/// Image pointers and later slots sit at different indices per layout; for example, the
		/// front image index is slot 13 for Wells and 16 for AMP. Each getter and its setter must
		/// use the same IsWells test.
		/// </summary>
		public string FrontImageDataIndex
		{
			get { return IsWells(RecordFormat) ? FieldData[13] : FieldData[16]; }
			set { if (IsWells(RecordFormat)) FieldData[13] = value; else FieldData[16] = value; }
		}
		public string FrontImageDataLength
		{
			get { return IsWells(RecordFormat) ? FieldData[14] : FieldData[17]; }
			set { if (IsWells(RecordFormat)) FieldData[14] = value; else FieldData[17] = value; }
		}
		public string RearImageDataIndex
		{
			get { return IsWells(RecordFormat) ? FieldData[15] : FieldData[18]; }
			set { if (IsWells(RecordFormat)) FieldData[15] = value; else FieldData[18] = value; }
		}
		public string RearImageDataLength
		{
			get { return IsWells(RecordFormat) ? FieldData[16] : FieldData[19]; }
			set { if (IsWells(RecordFormat)) FieldData[16] = value; else FieldData[19] = value; }
		}

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record61; }
		}

		/// <summary>
		/// Every field index is accepted as valid for this record.
		/// </summary>
		public override bool Valid(int idx)
		{
			return true;
		}

		public string PickListRef
		{
			get
			{
				return IsWells(RecordFormat) ? FieldData[17] : FieldData[20];
			}
			set
			{
				if (IsWells(RecordFormat))
					FieldData[17] = value;
				else
					FieldData[20] = value;
			}
		}

		/// <summary>
		/// Write-only; the channel ID goes into the last slot, 21 for Wells or 24 for AMP.
		/// </summary>
		public int ItemChannelID
		{
			set
			{
				m_arFieldData[IsWells(RecordFormat) ? 21 : 24] = value.ToString();
			}
		}

		/// <summary>
		/// Fills the UserID slot, 18 for Wells or 21 for AMP, from the current database user with
		/// logging turned off, so any UserID set earlier is overwritten on every save.
		/// </summary>
		internal override void PreSave()
		{
			SqlOptions sqlOptions = new SqlOptions(DBConnectionString);
			sqlOptions.LogOn = false;
			m_arFieldData[IsWells(RecordFormat) ? 18 : 21] = DbUser.GetUserID(sqlOptions).ToString();
		}

		/// <summary>
		/// Both Save overloads pass through PreSave, so the user ID is refreshed before the base
		/// class writes the row.
		/// </summary>
		public override bool Save()
		{
			return Save(null, null);
		}

		public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
		{
			PreSave();
			return base.Save(sqlConn, sqlTrans);
		}

		public override bool PopulateFromDB(SqlDataReader rdr, int nOffsetIndex, FileStream fs, string strDBConn)
		{
			return base.PopulateFromDB(rdr, nOffsetIndex, fs, strDBConn);
		}

		public override void Parse(byte[] buf, int length, System.Text.Encoding enc)
		{
			base.Parse(buf, length, enc);
		}

		/// <summary>
		/// Matches the length of the chosen field list, 22 for Wells and 25 for AMP, rather than
		/// the fixed 25-slot data array.
		/// </summary>
		public override int FieldCount
		{
			get
			{
				return IsWells(RecordFormat) ? 22 : 25;
			}
		}
	}
}
