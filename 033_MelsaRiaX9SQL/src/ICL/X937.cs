/*
 * Defines the six fixed-width record types 54, 70, 75, 85, 90 and 99 as subclasses of BaseRecord.
 * Each pairs a static X9SQLField table, giving every field's width, character class, flag,
 * parameter name and SqlDbType, with a per-instance string array of values, and hands both to the
 * base through Fields, FieldData and FieldCount. The inherited Parse and Save work through that
 * pair, and TableName names the target table. In every table entry 0 is a BigInt with no width and
 * the remaining widths add up to 80. Record 70 can build a generated placeholder, and record 90
 * rewrites its settlement date before each save.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;


namespace MelsaRia.X9SQL.ICL
{

	/// <summary>
	/// Describes the type 54 record through 47 field entries: the key, the two-character record
	/// type, 43 one-character entries at indices 2 to 44, a 20-wide user field and a 15-wide
	/// reserved field, so 2 + 43 + 20 + 15 = 80.
	/// </summary>
	public class X937Record54 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "54"; }
		}

		public override string TableName
		{
			get { return "_X937_54_ImageViewAnalysis"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		/// <summary>
		/// Type 54 is the only one of the six types here that returns true.
		/// </summary>
		public override bool AllowLateParse
		{
			get { return true; }
		}

		/// <summary>
		/// Has one slot per entry of m_arFields; the array length, the table and FieldCount all
		/// agree at 47.
		/// </summary>
		private string[] m_arFieldData = new string[47];

		/// <summary>
		/// The field initializer still gives the copy its own fresh 47-slot array; any values
		/// carried over from the source come from the base constructor.
		/// </summary>
		public X937Record54(X937Record54 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record54()
		{
			// Because m_arFields is static, this flag is set on descriptors shared by every type
			// 54 instance, so each later construction sets it again to the same value. Indices 0
			// and 1, the key and the record type, are never flagged.
			for (int i = 2; i <= 46; i++) m_arFields[i].LateParse = true;
		}

		/// <summary>
		/// Shared by all instances and never reassigned; only the LateParse flags on entries 2 to
		/// 46 are changed, by the default constructor.
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			//--0                       
			new X9SQLField(false,  "N", true, "@ImgDetailID",                       SqlDbType.BigInt),
			//--1
			new X9SQLField(2,      "N", true, "Record Type",                        SqlDbType.VarChar),
			//--2                
			new X9SQLField(1,      "N", true, "@GlobalImageQuality",                SqlDbType.TinyInt),
			//--3
			new X9SQLField(1,      "N", true, "@GlobalImageUsability",              SqlDbType.TinyInt),
			//--4
			new X9SQLField(1,      "N", true, "@ImageBankSpecificTest",             SqlDbType.TinyInt),
			//--5                        
			new X9SQLField(1,      "N", false, "@PartialImage", SqlDbType.TinyInt),
			//--6                       
			new X9SQLField(1,      "N", false, "@ExcessiveImageSkew", SqlDbType.TinyInt),
			//--7                       
			new X9SQLField(1,      "N", false, "@PiggyBackImage", SqlDbType.TinyInt),
			//--8                       
			new X9SQLField(1,      "N", false, "@TooLightTooDark", SqlDbType.TinyInt),
			//--9                       
			new X9SQLField(1,      "N", false, "@StreaksBands", SqlDbType.TinyInt),
			//--10                      
			new X9SQLField(1,      "N", false, "@BelowMinImageSize", SqlDbType.TinyInt),
			//--11                      
			new X9SQLField(1,      "N", false, "@ExceedsMaxImageSize", SqlDbType.TinyInt),
			//--12                      
			new X9SQLField(1,      "N", false, "@Reserved12", SqlDbType.TinyInt),
			//--13                      
			new X9SQLField(1,      "N", false, "@Reserved13", SqlDbType.TinyInt),
			//--14                      
			new X9SQLField(1,      "N", false, "@Reserved14", SqlDbType.TinyInt),
			//--15                      
			new X9SQLField(1,      "N", false, "@Reserved15", SqlDbType.TinyInt),
			//--16                      
			new X9SQLField(1,      "N", false, "@Reserved16", SqlDbType.TinyInt),
			//--17                      
			new X9SQLField(1,      "N", false, "@Reserved17", SqlDbType.TinyInt),
			//--18                      
			new X9SQLField(1,      "N", false, "@Reserved18", SqlDbType.TinyInt),
			//--19                      
			new X9SQLField(1,      "N", false, "@Reserved19", SqlDbType.TinyInt),
			//--20                      
			new X9SQLField(1,      "N", false, "@Reserved20", SqlDbType.TinyInt),
			//--21                      
			new X9SQLField(1,      "N", false, "@Reserved21", SqlDbType.TinyInt),
			//--22                      
			new X9SQLField(1,      "N", false, "@Reserved22", SqlDbType.TinyInt),
			//--23                      
			new X9SQLField(1,      "N", false, "@Reserved23", SqlDbType.TinyInt),
			//--24                      
			new X9SQLField(1,      "N", false, "@Reserved24", SqlDbType.TinyInt),
			//--25                      
			new X9SQLField(1,      "N", false, "@ImageEnabledPOD", SqlDbType.TinyInt),
			//--26
			new X9SQLField(1,      "N", false, "@SourceDocumentBad", SqlDbType.TinyInt),
			//--27
			new X9SQLField(1,      "N", false, "@DateUsability", SqlDbType.TinyInt),
			//--28
			new X9SQLField(1,      "N", false, "@PayeeUsability", SqlDbType.TinyInt),
			//--29
			new X9SQLField(1,      "N", false, "@CARUsability", SqlDbType.TinyInt),
			//--30                      
			new X9SQLField(1,      "N", false, "@LARUsability", SqlDbType.TinyInt),
			//--31
			new X9SQLField(1,      "N", false, "@SignatureUsability", SqlDbType.TinyInt),
			//--32
			new X9SQLField(1,      "N", false, "@PayorNameAddressUsability", SqlDbType.TinyInt),
			//--33
			new X9SQLField(1,      "N", false, "@MICRLineUsability", SqlDbType.TinyInt),
			//--34
			new X9SQLField(1,      "N", false, "@MemoLineUsability", SqlDbType.TinyInt),
			//--35
			new X9SQLField(1,      "N", false, "@PayorBankNameAddressUsability", SqlDbType.TinyInt),
			//--36
			new X9SQLField(1,      "N", false, "@PayeeEndorsementUsability", SqlDbType.TinyInt),
			//--37
			new X9SQLField(1,      "N", false, "@BOFDEndorsementUsability", SqlDbType.TinyInt),
			//--38
			new X9SQLField(1,      "N", false, "@TransitEndorsementUsability", SqlDbType.TinyInt),
			//--39
			new X9SQLField(1,      "N", false, "@Reserved39", SqlDbType.TinyInt),
			//--40
			new X9SQLField(1,      "N", false, "@Reserved40", SqlDbType.TinyInt),
			//--41
			new X9SQLField(1,      "N", false, "@Reserved41", SqlDbType.TinyInt),
			//--42
			new X9SQLField(1,      "N", false, "@Reserved42", SqlDbType.TinyInt),
			//--43
			new X9SQLField(1,      "N", false, "@Reserved43", SqlDbType.TinyInt),
			//--44
			new X9SQLField(1,      "N", false, "@Reserved44", SqlDbType.TinyInt),
			//--45
			new X9SQLField(20,     "ANS", false, "@UserField", SqlDbType.VarChar),
			//--46
			new X9SQLField(15,     "B", true, "@Reserved",                           SqlDbType.VarChar) 
		};

		#region Field Index

		/// <summary>
		/// These accessors return the shared static descriptors, not this instance's parsed values;
		/// read values through FieldData at the same index.
		/// </summary>
		public X9SQLField ImgDetailID			{ get { return m_arFields[0]; } }
		public X9SQLField RecordType			{ get { return m_arFields[1]; } }
		public X9SQLField GlobalImageQuality	{ get { return m_arFields[2]; } }
		public X9SQLField GlobalImageUsability	{ get { return m_arFields[3]; } }
		public X9SQLField ImageBankSpecificTest { get { return m_arFields[4]; } }
		public X9SQLField PartialImage { get { return m_arFields[5]; } }
		public X9SQLField ExcessiveImageSlew { get { return m_arFields[6]; } }
		public X9SQLField PiggybackImage { get { return m_arFields[7]; } }
		public X9SQLField TooLightOrTooDark { get { return m_arFields[8]; } }
		public X9SQLField StreaksOrBands { get { return m_arFields[9]; } }
		public X9SQLField BelowMinimumImageSize { get { return m_arFields[10]; } }
		public X9SQLField ExceedsMaximumImageSize { get { return m_arFields[11]; } }
		public X9SQLField Reserved1 { get { return m_arFields[12]; } }
		public X9SQLField Reserved2 { get { return m_arFields[13]; } }
		public X9SQLField Reserved3 { get { return m_arFields[14]; } }
		public X9SQLField Reserved4 { get { return m_arFields[15]; } }
		public X9SQLField Reserved5 { get { return m_arFields[16]; } }
		public X9SQLField Reserved6 { get { return m_arFields[17]; } }
		public X9SQLField Reserved7 { get { return m_arFields[18]; } }
		public X9SQLField Reserved8 { get { return m_arFields[19]; } }
		public X9SQLField Reserved9 { get { return m_arFields[20]; } }
		public X9SQLField Reserved10 { get { return m_arFields[21]; } }
		public X9SQLField Reserved11 { get { return m_arFields[22]; } }
		public X9SQLField Reserved12 { get { return m_arFields[23]; } }
		public X9SQLField Reserved13 { get { return m_arFields[24]; } }
		public X9SQLField ImageEnabledPOD { get { return m_arFields[25]; } }
		public X9SQLField SourceDocumentBad { get { return m_arFields[26]; } }
		public X9SQLField DateUsability { get { return m_arFields[27]; } }
		public X9SQLField PayeeUsability { get { return m_arFields[28]; } }
		public X9SQLField ConvenienceAmountUsability { get { return m_arFields[29]; } }
		public X9SQLField AmountInWordsUsability { get { return m_arFields[30]; } }
		public X9SQLField SignatureUsability { get { return m_arFields[31]; } }
		public X9SQLField PayorNameAndAddressUsability { get { return m_arFields[32]; } }
		public X9SQLField MICRLineUsability { get { return m_arFields[33]; } }
		public X9SQLField MemoLineUsability { get { return m_arFields[34]; } }
		public X9SQLField PayorBankNameAndAddressUsability { get { return m_arFields[35]; } }
		public X9SQLField PayeeEndorsementUsability { get { return m_arFields[36]; } }
		public X9SQLField BOFDEndorsementUsability { get { return m_arFields[37]; } }
		public X9SQLField TransitEndorsementUsability { get { return m_arFields[38]; } }
		public X9SQLField Reserved14 { get { return m_arFields[39]; } }
		public X9SQLField Reserved15 { get { return m_arFields[40]; } }
		public X9SQLField Reserved16 { get { return m_arFields[41]; } }
		public X9SQLField Reserved17 { get { return m_arFields[42]; } }
		public X9SQLField Reserved18 { get { return m_arFields[43]; } }
		public X9SQLField Reserved19 { get { return m_arFields[44]; } }
		public X9SQLField UserField { get { return m_arFields[45]; } }
		public X9SQLField Reserved20 { get { return m_arFields[46]; } }
		#endregion

		/// <summary>
		/// Returns the static table, so a change made through it is seen by every instance of this
		/// type.
		/// </summary>
		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		/// <summary>
		/// Type 54 supplies no extra parameters beyond its field table, and MiscData below is null
		/// to match.
		/// </summary>
		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		/// <summary>
		/// Unlike Fields, this array belongs to the instance and holds its values in the same index
		/// order as m_arFields.
		/// </summary>
		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record54; }
		}

		public override int FieldCount
		{
			// A literal that has to be kept equal to the length of m_arFields and m_arFieldData.
			get { return 47; }			
		}

		public override bool Valid(int idx)
		{
			// Accepts every index, including one outside 0 to 46, so no field of this type is ever
			// reported as invalid.
			return true; 
		}

		#endregion

	}

	/// <summary>
	/// Describes the type 70 record with eight entries whose widths are 2 + 4 + 12 + 12 + 5 + 20 +
	/// 25 = 80.
	/// </summary>
	public class X937Record70 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "70"; }
		}

		public override string TableName
		{
			get { return "_X937_70_BundleControl"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return false; }
		}

		/// <summary>
		/// Eight slots, one per entry in m_arFields and equal to FieldCount.
		/// </summary>
		private string[] m_arFieldData = new string[8];

		public X937Record70(X937Record70 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record70()
		{
		}

		/// <summary>
		/// The key at index 0 is read-only here. Each other property reads and writes its slot of
		/// the same array that FieldData returns, so a value set through it is what the base sees.
		/// </summary>
		public string BundleID { get { return m_arFieldData[0]; } }
		public string RecordType { get { return m_arFieldData[1]; } set { m_arFieldData[1] = value; } }
		public string ItemsWithinBundleCount { get { return m_arFieldData[2]; } set { m_arFieldData[2] = value; } }
		public string BundleTotalAmount { get { return m_arFieldData[3]; } set { m_arFieldData[3] = value; } }
		public string MICRValidTotalAmount { get { return m_arFieldData[4]; } set { m_arFieldData[4] = value; } }
		public string ImagesWithinBundleCount { get { return m_arFieldData[5]; } set { m_arFieldData[5] = value; } }
		public string UserField { get { return m_arFieldData[6]; } set { m_arFieldData[6] = value; } }
		public string Reserved { get { return m_arFieldData[7]; } set { m_arFieldData[7] = value; } }

		/// <summary>
		/// The two amounts are 12 wide and typed Money; the counts are typed Int, and the 25-wide
		/// reserved entry is the last.
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			new X9SQLField(false,  "N", true, "@BundleID",              SqlDbType.BigInt),
			new X9SQLField(2,      "N", true, "Record Type",            SqlDbType.VarChar),
			new X9SQLField(4,      "N", true, "@ItemCount",             SqlDbType.Int),
			new X9SQLField(12,      "N", true, "@TotalAmt",              SqlDbType.Money),
			new X9SQLField(12,      "N", false, "@MICRValidTotalAmt",    SqlDbType.Money),
			new X9SQLField(5,      "N", false, "@ImageCount",           SqlDbType.Int),
			new X9SQLField(20,     "ANS", false, "@UserField",           SqlDbType.VarChar),
			new X9SQLField(25,     "B", true, "@Reserved",              SqlDbType.VarChar) 
		};

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record70; }
		}

		public override bool Valid(int idx)
		{
			return true;
		}

		public override int FieldCount
		{
			get { return 8; }
		}

		/// <summary>
		/// Builds a new record on each read rather than returning a shared instance, so callers can
		/// change the result freely.
		/// </summary>
		public static BaseRecord Default
		{
			get
			{
				BaseRecord rec = new X937Record70();
				// Makes the buffer 80 bytes long, the sum of the widths in m_arFields.
				byte[] buf = new byte[80];
				buf[0] = (byte)55;
				buf[1] = (byte)48;
				// Fills the 78 bytes after the two leading bytes with byte 32.
				for (int idx = 2; idx < 80; ++idx) buf[idx] = (byte)32;
				// Parses with the full length of 80 and ASCII encoding, so every one-byte position
				// maps to one character.
				rec.Parse(buf, buf.Length, new ASCIIEncoding());
				// Marks the record as generated and not valid after parsing, so it can be told
				// apart from a record that was read from input.
				rec.IsGenerated = true;
				rec.IsValid = false;
				return rec;
			}
		}

		#endregion

	}

	/// <summary>
	/// Describes the type 75 record with eight entries whose widths are 2 + 9 + 3 + 4 + 8 + 14 + 40
	/// = 80.
	/// </summary>
	public class X937Record75 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "75"; }
		}

		public override string TableName
		{
			get { return "_X937_75_BoxSummaries"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return false; }
		}

		/// <summary>
		/// Eight slots, matching the eight table entries and FieldCount.
		/// </summary>
		private string[] m_arFieldData = new string[8];

		public X937Record75(X937Record75 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record75()
		{
		}

		#region Field Index

		/// <summary>
		/// Like the type 54 accessors, these return shared static descriptors rather than this
		/// record's values.
		/// </summary>
		public X9SQLField CashLetterID
		{
			get { return m_arFields[0]; }
		}
		public X9SQLField RecordType
		{
			get { return m_arFields[1]; }
		}
		public X9SQLField DestinationRoutingNumber
		{
			get { return m_arFields[2]; }
		}
		public X9SQLField BoxSequenceNumber
		{
			get { return m_arFields[3]; }
		}
		public X9SQLField BoxBundleCount
		{
			get { return m_arFields[4]; }
		}
		public X9SQLField BoxNumberID
		{
			get { return m_arFields[5]; }
		}
		public X9SQLField BoxTotalAmount
		{
			get { return m_arFields[6]; }
		}
		public X9SQLField Reserved
		{
			get { return m_arFields[7]; }
		}
		#endregion

		/// <summary>
		/// The 9-wide routing number and 3-wide box sequence are kept as VarChar, while the bundle
		/// count and box number ID are typed Int and the 14-wide amount is typed Money.
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			new X9SQLField(false,  "N", true, "@CLID",              SqlDbType.BigInt),
			new X9SQLField(2,      "N", true, "Record Type",            SqlDbType.VarChar),
			new X9SQLField(9,      "N", true, "@DestRoutingNum",        SqlDbType.VarChar),
			new X9SQLField(3,      "N", true, "@BoxSequenceNum",        SqlDbType.VarChar),
			new X9SQLField(4,      "N", true, "@BoxBundleCount",        SqlDbType.Int),
			new X9SQLField(8,      "N", true, "@BoxNumberID",           SqlDbType.Int),
			new X9SQLField(14,     "N", true, "@BoxAmt",                SqlDbType.Money),
			new X9SQLField(40,     "B", true, "@Reserved",              SqlDbType.VarChar) 
		};

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record75; }
		}

		public override bool Valid(int idx)
		{
			// Accepts every index, so validity is never decided per field for this type.
			return true;
		}

		public override int FieldCount
		{
			get { return 8; }
		}

		#endregion

	}

	/// <summary>
	/// Describes the type 85 record with seven entries, one fewer than types 70 and 75, so its data
	/// array and FieldCount are both 7.
	/// </summary>
	public class X937Record85 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "85"; }
		}

		public override string TableName
		{
			get { return "_X937_85_RoutingNumSummary"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return false; }
		}

		private string[] m_arFieldData = new string[7];

		public X937Record85(X937Record85 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record85()
		{
		}

		#region Field Index

		/// <summary>
		/// Returns shared static descriptors indexed 0 to 6, not this record's parsed values.
		/// </summary>
		public X9SQLField CashLetterID
		{
			get { return m_arFields[0]; }
		}
		public X9SQLField RecordType
		{
			get { return m_arFields[1]; }
		}
		public X9SQLField RoutingNumberWithinCashLetter
		{
			get { return m_arFields[2]; }
		}
		public X9SQLField RoutingNumberTotalAmount
		{
			get { return m_arFields[3]; }
		}
		public X9SQLField RoutingNumberItemCount
		{
			get { return m_arFields[4]; }
		}
		public X9SQLField UserField
		{
			get { return m_arFields[5]; }
		}
		public X9SQLField Reserved
		{
			get { return m_arFields[6]; }
		}
		#endregion

		/// <summary>
		/// Field 0 is the key, with no width in the record. The widths sum to
		/// 2 + 9 + 14 + 6 + 24 + 25 = 80.
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			new X9SQLField(false,  "N", true, "@CLID",                    SqlDbType.BigInt),
			new X9SQLField(2,      "N", true, "Record Type",              SqlDbType.VarChar),
			new X9SQLField(9,      "N", true, "@RtNumCLCount",            SqlDbType.Int),
			new X9SQLField(14,     "N", true, "@RtNumAmt",                SqlDbType.Money),
			new X9SQLField(6,      "N", true, "@RtNumItemCount",          SqlDbType.Int),
			new X9SQLField(24,     "ANS", false, "@UserField",             SqlDbType.VarChar),
			new X9SQLField(25,     "B", true, "@Reserved",                SqlDbType.VarChar) 
		};

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record85; }
		}

		/// <summary>
		/// Returns true for any index, in the same way as the other types in this file.
		/// </summary>
		public override bool Valid(int idx)
		{
			return true;
		}

		public override int FieldCount
		{
			get { return 7; }
		}

		#endregion

	}

	/// <summary>
	/// Describes the type 90 record with nine entries, and is the only type here that overrides
	/// both Save overloads so that its settlement date is rewritten first.
	/// </summary>
	public class X937Record90 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "90"; }
		}

		public override string TableName
		{
			get { return "_X937_90_CashLetterControl"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return false; }
		}

		/// <summary>
		/// Nine slots, matching the nine table entries and FieldCount.
		/// </summary>
		private string[] m_arFieldData = new string[9];

		public X937Record90(X937Record90 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record90()
		{
		}

		#region Fields

		/// <summary>
		/// The key at index 0 is read-only; the other properties write straight into the array that
		/// FieldData hands to the base.
		/// </summary>
		public string CashLetterID { get { return m_arFieldData[0]; } }
		public string RecordType { get { return m_arFieldData[1]; } set { m_arFieldData[1] = value; } }
		public string BundleCount { get { return m_arFieldData[2]; } set { m_arFieldData[2] = value; } }
		public string ItemsWithinCashLetterCount { get { return m_arFieldData[3]; } set { m_arFieldData[3] = value; } }
		public string CashLetterTotalAmount { get { return m_arFieldData[4]; } set { m_arFieldData[4] = value; } }
		public string ImagesWithinCashLetterCount { get { return m_arFieldData[5]; } set { m_arFieldData[5] = value; } }
		public string ECEInstitutionName { get { return m_arFieldData[6]; } set { m_arFieldData[6] = value; } }
		/// <summary>
		/// Index 7 matches the 8-wide entry typed SmallDateTime in the table below, and PreSave
		/// rewrites this slot.
		/// </summary>
		public string SettlementDate { get { return m_arFieldData[7]; } set { m_arFieldData[7] = value; } }
		public string Reserved { get { return m_arFieldData[8]; } set { m_arFieldData[8] = value; } }
		#endregion

		/// <summary>
		/// Widths add up to 2 + 6 + 8 + 14 + 9 + 18 + 8 + 15 = 80; the 18-wide name is the only
		/// entry in this file marked "A".
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			new X9SQLField(false,  "N", true, "@CLID",                    SqlDbType.BigInt),
			new X9SQLField(2,      "N", true, "Record Type",              SqlDbType.VarChar),
			new X9SQLField(6,      "N", true, "@BundleCount",             SqlDbType.SmallInt),
			new X9SQLField(8,      "N", true, "@ItemCount",               SqlDbType.Int),
			new X9SQLField(14,     "N", true, "@TotalAmt",                SqlDbType.Money),
			new X9SQLField(9,      "N", false, "@ImageCount",              SqlDbType.Int),
			new X9SQLField(18,     "A", false, "@InstitutionName",         SqlDbType.VarChar),
			new X9SQLField(8,      "N", false, "@SettlementDate",          SqlDbType.SmallDateTime),
			new X9SQLField(15,     "B", true, "@Reserved",                SqlDbType.VarChar) 
		};

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record90; }
		}

		public override bool Valid(int idx)
		{
			return true;
		}

		public override int FieldCount
		{
			get { return 9; }
		}

		/// <summary>
		/// Runs before every save through either overload and changes only index 7 of the field
		/// data.
		/// </summary>
		internal override void PreSave()
		{
			try
			{
				// Passes the current value through the inherited ForceYYYYMMDD with both flags
				// false, and writes the result back through the setter into slot 7.
				SettlementDate = ForceYYYYMMDD(SettlementDate, false, false);
			}
			catch (Exception ex)
			{
				// Wraps any failure in a new Exception that keeps the original as its inner
				// exception, so the stack and cause of the date failure are still available.
				throw new Exception("Error in record90 presave.", ex);
			}
		}

		public override bool Save()
		{
			// Sends the parameterless save through the overload below with a null connection and
			// transaction, so it also runs PreSave.
			return Save(null, null);
		}

		public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans) 
		{
			// PreSave has to run before base.Save so that the rewritten date is what gets stored;
			// if PreSave throws, base.Save is never reached and nothing is saved.
			PreSave();
			return base.Save(sqlConn, sqlTrans); 
		}

		#endregion

	}

	/// <summary>
	/// Describes the type 99 record with nine entries and a data array and FieldCount of 9.
	/// </summary>
	public class X937Record99 : BaseRecord
	{
		public override string RecordTypeString
		{
			get { return "99"; }
		}

		public override string TableName
		{
			get { return "_X937_99_FileControl"; }
		}

		public override string TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return false; }
		}

		private string[] m_arFieldData = new string[9];

		public X937Record99(X937Record99 from)
			: base((BaseRecord)from)
		{
		}

		public X937Record99()
		{
		}

		/// <summary>
		/// Widths add up to 2 + 6 + 8 + 8 + 16 + 14 + 10 + 16 = 80; the 16-wide total amount is
		/// typed Money.
		/// </summary>
		private static X9SQLField[] m_arFields = new X9SQLField[]
		{ 
			new X9SQLField(false,  "N", true, "@FileID",                    SqlDbType.BigInt), 
			new X9SQLField(2,      "N", true, "Record Type",                SqlDbType.VarChar), 
			new X9SQLField(6,      "N", true, "@CashLetterCount",           SqlDbType.Int), 
			new X9SQLField(8,      "N", true, "@TotalRecordCount",          SqlDbType.Int), 
			new X9SQLField(8,      "N", true, "@TotalItemCount",            SqlDbType.Int), 
			new X9SQLField(16,     "N", true, "@FileTotalAmt",              SqlDbType.Money), 
			new X9SQLField(14,     "ANS", false, "@OriginContactName",       SqlDbType.VarChar), 
			new X9SQLField(10,     "N", false, "@OriginContactPhone",       SqlDbType.VarChar), 
			new X9SQLField(16,     "B", true, "@Reserved",                  SqlDbType.VarChar) 
		};

		internal override X9SQLField[] Fields
		{
			get { return m_arFields; }
		}

		internal override X9SQLField[] MiscParams
		{
			get { return null; }
		}

		internal override string[] FieldData
		{
			get { return m_arFieldData; }
		}

		internal override string[] MiscData
		{
			get { return null; }
		}

		/// <summary>
		/// The key at index 0 is read-only; the other properties get and set their slots in the
		/// array that FieldData returns.
		/// </summary>
		public string FileID					 { get { return m_arFieldData[0]; } }
		public string RecordType                 { get { return m_arFieldData[1]; } set { m_arFieldData[1] = value; } }
		public string CashLetterCount            { get { return m_arFieldData[2]; } set { m_arFieldData[2] = value; } }
		public string TotalRecordCount           { get { return m_arFieldData[3]; } set { m_arFieldData[3] = value; } }
		public string TotalItemCount             { get { return m_arFieldData[4]; } set { m_arFieldData[4] = value; } }
		public string FileTotalAmount            { get { return m_arFieldData[5]; } set { m_arFieldData[5] = value; } }
		public string ImmediateOriginContactName { get { return m_arFieldData[6]; } set { m_arFieldData[6] = value; } }
		/// <summary>
		/// The 10-wide phone entry is marked "N" but typed VarChar, so it is passed on as text
		/// rather than as a number.
		/// </summary>
		public string ImmediateOriginContactPhoneNumber { get { return m_arFieldData[7]; } set { m_arFieldData[7] = value; } }
		public string Reserved					 { get { return m_arFieldData[8]; } set { m_arFieldData[8] = value; } }

		#region IX937Record Members

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record99; }
		}

		public override bool Valid(int idx)
		{
			// Accepts every index, so no field of this type is reported as invalid.
			return true;
		}

		public override int FieldCount
		{
			get { return 9; }
		}

		#endregion

	}

}
