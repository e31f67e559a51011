/*
 * Maps one item record, type "25", between a fixed-width X9.37 line and a row of the _X937_25_Item
 * table. The static m_arFields list describes every column, and m_arFieldData holds each column's
 * value at the same index. m_arMiscData holds the values for the extra parameters in
 * m_arMiscParams. Parse fills the line columns through the base class and then splits OnUs into
 * six more columns. PreSave derives the digit-only IX columns, the account and check numbers, the
 * user and the load settings. Save always runs PreSave before the base save, so Parse or the
 * setters must run first.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
namespace MelsaRia.X9SQL.ICL
{
	public class X937Record25 : BaseRecord
	{
		public bool IsImageDuplicate { get; set; }

		public override string RecordTypeString
		{
			get { return "25"; }
		}

		public override string TableName
		{
			get { return "_X937_25_Item"; }
		}

		public override string TableID
		{
			get { return "ItemID"; }
		}

		public override bool AllowLateParse
		{
			get { return true; }
		}

		private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			new X9SQLField(false, "N", true, "@BundleID", SqlDbType.BigInt),
			new X9SQLField( 2, "N", true, "Record Type", SqlDbType.VarChar),
			new X9SQLField(15, "NBSM", false, "@AuxOnUs", SqlDbType.VarChar),
			new X9SQLField( 1, "ANS", false, "@EPC", SqlDbType.VarChar),
			new X9SQLField( 8, "N", true, "@RoutingNum", SqlDbType.VarChar),
			new X9SQLField( 1, "NBSM", false, "@CheckDigit", SqlDbType.VarChar),
			new X9SQLField(20, "NBSMOS", false, "@OnUs", SqlDbType.VarChar),
			new X9SQLField(10, "N", true, "@ItemAmt", SqlDbType.Money),
			new X9SQLField(15, "NB", true, "@SequenceNum", SqlDbType.VarChar),
			new X9SQLField( 1, "AN", false, "@DocTypeIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "AN", false, "@ReturnAcceptIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "N", false, "@MICRValidIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "A", true, "@BOFDIndicator", SqlDbType.VarChar),
			new X9SQLField( 2, "N", true, "@RecAddendumCount", SqlDbType.TinyInt),
			new X9SQLField( 1, "N", false, "@CorrectionIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "AN", false, "@ArchiveTypeIndicator", SqlDbType.VarChar),
			//Parsed fields location
			new X9SQLField(false, "N", true, "@OnUsField1", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@OnUsField2", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@OnUsField3", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@OnUsField4", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@OnUsField5", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@OnUsField6", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@IngestedAsDuplicate", SqlDbType.Bit),
			new X9SQLField(false, "N", true, "@IsMicrDuplicate", SqlDbType.Bit),
			new X9SQLField(false, "N", true, "@IsImageDuplicate", SqlDbType.Bit),
			new X9SQLField(false, "N", true, "@IXRoutingNum", SqlDbType.BigInt),
			new X9SQLField(false, "N", true, "@IXOnUs", SqlDbType.BigInt),
			new X9SQLField(false, "N", true, "@IXAuxOnUs", SqlDbType.BigInt),
			new X9SQLField(false, "N", true, "@AccountNum", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@CheckNum", SqlDbType.VarChar),
			new X9SQLField(false, "N", true, "@IXAccountNum", SqlDbType.BigInt),
			new X9SQLField(false, "N", true, "@IXCheckNum", SqlDbType.BigInt),
            
			new X9SQLField(false, "N", true, "@FrontImageDataIndex", SqlDbType.BigInt),	//-- index into image file
			new X9SQLField(false, "N", true, "@FrontImageDataLength", SqlDbType.Int),
			new X9SQLField(false, "N", true, "@RearImageDataIndex", SqlDbType.BigInt),	//-- index into image file
			new X9SQLField(false, "N", true, "@RearImageDataLength", SqlDbType.Int),
            
			new X9SQLField(false, "N", true, "@PickListRef", SqlDbType.BigInt),
			new X9SQLField(false, "N", true, "@UserID", SqlDbType.Int),
			new X9SQLField(false, "N", false, "@ItemCategoryID", SqlDbType.Int),
			new X9SQLField(false, "N", false, "@ItemChannelID", SqlDbType.Int),
			new X9SQLField(false, "N", false, "@ImageFileID", SqlDbType.BigInt),
			new X9SQLField(false, "N", false, "@ItemStatus", SqlDbType.TinyInt),
			new X9SQLField(false, "N", false, "@IngestedItemStatus", SqlDbType.TinyInt),
		};

		/// <summary>
		/// Eight extra parameters. PreSave writes the value of each one into m_arMiscData at the
		/// matching index.
		/// </summary>
		private X9SQLField[] m_arMiscParams = new X9SQLField[]
		{
			new X9SQLField(false, "PARAM", true, "@CheckForDuplicateItems", SqlDbType.Bit),
			new X9SQLField(false, "PARAM", true, "@IgnoreAuxIfNull", SqlDbType.Bit),
			new X9SQLField(false, "PARAM", true, "@DuplicateStartDate", SqlDbType.SmallDateTime),
			new X9SQLField(false, "PARAM", true, "@CheckForDuplicateMicr", SqlDbType.Bit),
			new X9SQLField(false, "PARAM", true, "@CheckForDuplicateSeqNums", SqlDbType.Bit),
			new X9SQLField(false, "PARAM", false, "@BankDate28", SqlDbType.SmallDateTime),
			new X9SQLField(15, "PARAM", false, "@SequenceNum28", SqlDbType.VarChar),
			new X9SQLField(false, "PARAM", true, "@SystemMode", SqlDbType.TinyInt),
		};

		/// <summary>
		/// One string per entry of m_arFields, by index. The 43 must match that list's length,
		/// since every ordinal-based property indexes into this array.
		/// </summary>
		private string[] m_arFieldData = new string[43];
		/// <summary>
		/// One string per entry of m_arMiscParams.
		/// </summary>
		private string[] m_arMiscData = new string[8];

		/// <summary>
		/// BankDate28 and SequenceNum28 live outside the field arrays, so they are copied here
		/// after the base copy.
		/// </summary>
		public X937Record25(X937Record25 from) : base(from)
		{
			BankDate28 = from.BankDate28;
			SequenceNum28 = from.SequenceNum28;
		}
		public X937Record25()
		{
			m_arFields[(int)ELoadItemFieldOrdinal.IsMicrDuplicate].IsOut = true;
			m_arFields[(int)ELoadItemFieldOrdinal.IngestedAsDuplicate].IsOut = true;

			m_arFields[(int)ELoadItemFieldOrdinal.AuxOnUs].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.EPC].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.RoutingNum].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.CheckDigit].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.OnUs].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.ItemAmtFromMicr].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.SeqNum].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.DocTypeIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.ReturnAccepsIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.MICRValidIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.BOFDIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.RecAddendumCount].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.CorrectionIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.ArchiveTypeIndicator].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.UserID].LateParse = true;
			m_arFields[(int)ELoadItemFieldOrdinal.ItemCatID].LateParse = true;
		}

		/// <summary>
		/// Fields and FieldData are parallel by index, and so are MiscParams and MiscData.
		/// </summary>
		internal override X9SQLField[] Fields { get { return m_arFields; } }
		internal override X9SQLField[] MiscParams { get { return m_arMiscParams; } }
		internal override string[] FieldData { get { return m_arFieldData; } }
		internal override string[] MiscData { get { return m_arMiscData; } }

		/// <summary>
		/// Each property reads or writes the m_arFieldData slot named by its ELoadItemFieldOrdinal,
		/// and values stay as text; ItemAmount, for instance, is the parsed string, not a number.
		/// Properties with only a getter, such as RecordType or MICRValidIndicator, are filled
		/// through parsing rather than through this class's setters.
		/// </summary>
		public string BundleID { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.BundleID]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.BundleID] = value; } }
		public string RecordType { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.RecordType]; } }
		public string AuxilliaryOnUs { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.AuxOnUs]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.AuxOnUs] = value; } }
		public string ExternalProcessingCode { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.EPC]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.EPC] = value; } }
		public string PayorBankRoutingNumber { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.RoutingNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.RoutingNum] = value; } }
		public string PayorBankRoutingNumberCheckDigit { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.CheckDigit]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.CheckDigit] = value; } }
		public string OnUs { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUs]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.OnUs] = value; } }
		public string ItemAmount { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.ItemAmtFromMicr]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.ItemAmtFromMicr] = value; } }
		public string ECEInstitutionItemSequenceNumber { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.SeqNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.SeqNum] = value; } }
		public string DocumentationTypeIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.DocTypeIndicator]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.DocTypeIndicator] = value; } }
		public string ReturnAcceptanceIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.ReturnAccepsIndicator]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.ReturnAccepsIndicator] = value; } }
		public string MICRValidIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.MICRValidIndicator]; } }
		public string BOFDIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.BOFDIndicator]; } }
		public string CheckDetailRecordAddendumCount { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.RecAddendumCount]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.RecAddendumCount] = value; } }
		public string CorrectionIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.CorrectionIndicator]; } }
		public string ArchiveTypeIndicator { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.ArchiveTypeIndicator]; } }

		//Parsed fields -- on us field
		public string OnUsField1 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField1]; } }
		public string OnUsField2 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField2]; } }
		public string OnUsField3 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField3]; } }
		public string OnUsField4 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField4]; } }
		public string OnUsField5 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField5]; } }
		public string OnUsField6 { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField6]; } }
        
		/// <summary>
		/// IsMicrDuplicate has no setter and is marked IsOut in the constructor. PreSave overwrites
		/// the IX, AccountNum and CheckNum slots on every save, so values set here beforehand do
		/// not survive.
		/// </summary>
		public string IngestedAsDuplicate { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IngestedAsDuplicate]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IngestedAsDuplicate] = value; } }
		public string IsMicrDuplicate { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IsMicrDuplicate]; } }
		public string IXRoutingNum { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IXRoutingNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IXRoutingNum] = value; } }
		public string IXAuxOnUs { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IXAuxOnUs]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IXAuxOnUs] = value; } }
		public string IXOnUs { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IXOnUs]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IXOnUs] = value; } }
		public string IXAccountNum { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IXAccountNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IXAccountNum] = value; } }
		public string IXCheckNum { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.IXCheckNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.IXCheckNum] = value; } }
		public string AccountNum { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.AccountNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.AccountNum] = value; } }
		public string CheckNum { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.CheckNum]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.CheckNum] = value; } }

		public string FrontImageDataIndex { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.FrontImageDataIndex]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.FrontImageDataIndex] = value; } }
		public string FrontImageDataLength { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.FrontImageDataLength]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.FrontImageDataLength] = value; } }
		public string RearImageDataIndex { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.RearImageDataIndex]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.RearImageDataIndex] = value; } }
		public string RearImageDataLength { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.RearImageDataLength]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.RearImageDataLength] = value; } }

		public string PickListRef { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.PickListRef]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.PickListRef] = value; } }
		/// <summary>
		/// Write-only; the integer is stored as its decimal text.
		/// </summary>
		public int ItemChannelID { set { m_arFieldData[(int)ELoadItemFieldOrdinal.ItemChannelID] = value.ToString(); } }

		public string ImageFileID { get { return m_arFieldData[(int)ELoadItemFieldOrdinal.ImageFileID]; } set { m_arFieldData[(int)ELoadItemFieldOrdinal.ImageFileID] = value; } }

		/// <summary>
		/// The getter converts the stored text with ToInteger and returns Presented if anything
		/// throws, so a read never raises. The setter stores the enum's integer value as text, with
		/// "0" as its fallback.
		/// </summary>
		public EItemStatus ItemStatus
		{
			get
			{
				try
				{
					return (EItemStatus)(m_arFieldData[(int)ELoadItemFieldOrdinal.ItemStatus].ToInteger());
				}
				catch
				{
					return EItemStatus.Presented;
				}
			}
			set
			{
				try
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.ItemStatus] = ((int)value).ToString();
				}
				catch
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.ItemStatus] = "0";
				}
			}
		}
		/// <summary>
		/// Same conversions and fallbacks as ItemStatus, on the IngestedItemStatus slot.
		/// </summary>
		public EItemStatus IngestedItemStatus
		{
			get
			{
				try
				{
					return (EItemStatus)m_arFieldData[(int)ELoadItemFieldOrdinal.IngestedItemStatus].ToInteger();
				}
				catch
				{
					return EItemStatus.Presented;
				}
			}
			set
			{
				try
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.IngestedItemStatus] = ((int)value).ToString();
				}
				catch
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.IngestedItemStatus] = "0";
				}
			}
		}
		/// <summary>
		/// The getter returns null whenever ToInteger throws. In the setter, assigning null makes
		/// value.Value throw InvalidOperationException, which is caught. So ItemCategoryID = null
		/// leaves "" in the slot, while ItemCategoryID = 7 stores "7".
		/// </summary>
		public int? ItemCategoryID
		{
			get 
			{
				try
				{
					return m_arFieldData[(int)ELoadItemFieldOrdinal.ItemCatID].ToInteger();
				}
				catch
				{
					return null;
				}
			}
			set 
			{
				try
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.ItemCatID] = value.Value.ToString();
				}
				catch
				{
					m_arFieldData[(int)ELoadItemFieldOrdinal.ItemCatID] = "";
				}
			}
		}


		// from record28:
		public string BankDate28 { get; set; } // for ICL files
		public string SequenceNum28 { get; set; }// for ICL files

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record25; }
		}
        
		#region PUBLIC METHODS
		/// <summary>
		/// The base parse fills the line columns from buf first, because OnUs must hold its parsed
		/// text before it is split. Up to six trimmed pieces from ParseOnUs go to OnUsField1
		/// through OnUsField6, in order. Pieces past the sixth are dropped. If fewer come back, the
		/// later OnUs slots keep what they held, which is null on a new instance.
		/// </summary>
		public override void Parse(byte[] buf, int length, Encoding enc)
		{
			base.Parse(buf, length, enc);
			string[] arOnUs = ParseOnUs(OnUs);
			for(int i = 0; i < arOnUs.Length; ++i)
			{
				string strField = arOnUs[i].Trim();
				switch(i)
				{
					case 0:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField1] = strField;
						break;
					case 1:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField2] = strField;
						break;
					case 2:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField3] = strField;
						break;
					case 3:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField4] = strField;
						break;
					case 4:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField5] = strField;
						break;
					case 5:
						m_arFieldData[(int)ELoadItemFieldOrdinal.OnUsField6] = strField;
						break;
				}
			}// for
		}
        
		/// <summary>
		/// Accepts every field index.
		/// </summary>
		public override bool Valid(int idx)
		{
			return true;
		}//valid

		/// <summary>
		/// Must run after Parse, because the IX, account and check values come from the parsed
		/// routing number, OnUs and AuxOnUs. Load options become "1" or "0", and the duplicate
		/// start date goes out as YYYYMMDD text.
		/// </summary>
		internal override void PreSave()
		{
			m_arMiscData[(int)EParamNames.ParamCheckForDuplicateItems] = LoadOptions.CheckForDuplicateItems ? "1" : "0";
			m_arMiscData[(int)EParamNames.ParamIgnoreAuxIfNull] = LoadOptions.IfAuxIsNullUseRTandOnUsOnly ? "1" : "0";
			m_arMiscData[(int)EParamNames.ParamDuplicateStartDate] = X9Settings.DuplicateStartDate.ToYYYYMMDD();
			m_arMiscData[(int)EParamNames.ParamCheckForDuplicateMicr] = LoadOptions.CheckForDuplicateMicr ? "1" : "0";
			m_arMiscData[(int)EParamNames.ParamCheckForDuplicateSeqNums] = LoadOptions.CheckForDuplicateSeqNums ? "1" : "0";

			// from record28:
			m_arMiscData[(int)EParamNames.Param28BankDate] = BankDate28;
			m_arMiscData[(int)EParamNames.Param28SequenceNum] = SequenceNum28;
			m_arMiscData[(int)EParamNames.ParamSystemMode] = ((int)X9Settings.SystemMode).ToString();

			IXRoutingNum = PayorBankRoutingNumber.RemoveNonNumerics();
			// OnUs is declared 20 wide, and 20 digits can exceed BigInt's largest value, which has
			// 19 digits (9,223,372,036,854,775,807). Capping @IXOnUs at 18 characters keeps it in
			// range. The routing number (8) and AuxOnUs (15) widths already fit, so they are not
			// cut.
			IXOnUs = OnUs.RemoveNonNumerics().Left(18);
			IXAuxOnUs = AuxilliaryOnUs.RemoveNonNumerics();

			string accountnum;
			string checknum;
			// Account and check numbers come from OnUs and AuxOnUs together. Micr then derives the
			// IX value of each one from the result.
			GetAccountAndCheckNum(OnUs, AuxilliaryOnUs, out accountnum, out checknum);
			AccountNum = accountnum;
			CheckNum = checknum;
			IXAccountNum = Micr.GetIXAccountNumText(AccountNum);
			IXCheckNum = Micr.GetIXCheckNumText(CheckNum);
			// UserID is stored as text, like every other slot.
			m_arFieldData[(int)ELoadItemFieldOrdinal.UserID] = GetCachedUserID().ToString();
		}

		public override bool Save()
		{
			return Save(null, null);
		}
		/// <summary>
		/// PreSave runs on every save, so the base save gets the current setter values, LoadOptions
		/// and X9Settings rather than those from an earlier save.
		/// </summary>
		public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
		{
			PreSave();
			return base.Save(sqlConn, sqlTrans);
		}

		#endregion PUBLIC METHODS

		#region STATIC

		/// <summary>
		/// Builds a new placeholder on each call: an 80-byte line of "25" followed by 78 spaces. It
		/// is parsed like a real record, so the line fields hold blanks, and is then marked
		/// generated and not valid.
		/// </summary>
		public static BaseRecord Default
		{
			get
			{
				BaseRecord rec = new X937Record25();
				byte[] buf = new byte[80];
				buf[0] = (byte)'2';
				buf[1] = (byte)'5';
				for(int i = 2; i < 80; ++i)
				{
					buf[i] = (byte)' ';
				}
				rec.Parse(buf, buf.Length, new ASCIIEncoding());
				rec.IsGenerated = true;
				rec.IsValid = false;
				return rec;
			}
		}

        #endregion STATIC

		/// <summary>
		/// 43, the length of the static field list.
		/// </summary>
		public override int FieldCount
		{
			get { return m_arFields.Length; }
		}

		/// <summary>
		/// Loads through the base class only; unlike X937Record27, it reads nothing more from fs.
		/// </summary>
		public override bool PopulateFromDB(SqlDataReader rdr, int nOffsetIndex, FileStream fs, string strDBConn)
		{
			return base.PopulateFromDB(rdr, nOffsetIndex, fs, strDBConn);
		}
	}
}
