using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;

namespace MelsaRia.X9SQL.ICL
{
	/*************************************************************************************
	* NAME:           Record 50 (Image View Detail)
	* 
	* FUNCTION:       Defines the image view detail of a Paper Check image
	*
	**************************************************************************************/	
	public class X937Record50 : BaseRecord
	{
		#region Constructors

		/// <summary>
		/// Copy constructor. All field state is taken over by the base class.
		/// </summary>
		public X937Record50(
			X937Record50 from )
			: base( from )
		{
		}
		/// <summary>
		/// Marks most of the detail fields as late-parse. Only the leading identity fields and the
		/// view side indicator are always read.
		/// </summary>
		public X937Record50()
		{
			// Late parse
			m_arFields[5].LateParse = true;					// Creator routing number
			// These fields are only filled when the base parse runs with late parsing included, so
			// a record loaded without it leaves them null. The flags are set on the shared static
			// field array, so constructing any instance sets them for every Record50.
			m_arFields[6].LateParse = true;					// Create date
			m_arFields[7].LateParse = true;					// Format indicator
			m_arFields[8].LateParse = true;					// Compression indicator
			m_arFields[9].LateParse = true;					// Data size
			m_arFields[11].LateParse = true;				// View descriptor
			m_arFields[12].LateParse = true;				// Digital sig indicator
			m_arFields[13].LateParse = true;				// Digital sig method	
			m_arFields[14].LateParse = true;				// Sec key size
			m_arFields[15].LateParse = true;				// Protected data start
			m_arFields[16].LateParse = true;				// Protected data length
			m_arFields[17].LateParse = true;				// Image recreate ind
			m_arFields[18].LateParse = true;				// User data
			m_arFields[19].LateParse = true;				// Reserved

		}
		#endregion

		#region Private Data

		#region SQL layout and field arrays

		// The layout of the column definitions
		static private X9SQLField[] m_arFields = new X9SQLField[]
		{
			// 0
			// Primary Key from 5xx table
			new X9SQLField(
				false,											// not used
				"N",											// format
				true,											// include in From DB builder
				"@ItemID",										// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
				),												
			// 1
			// Return Item ID - If 52 record is associated with a return, this
			// will be the ReturnItemID
			new X9SQLField(
				false,											// not used
				"N",											// format
				true,											// include in From DB builder
				"@ReturnItemID",								// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
				),												
			// 2
			// Credit Item ID - If 52 record is associated with a credit, this
			// will be the ItemID of the credit
			new X9SQLField(
				false,											// not used
				"N",											// format
				true,											// include in From DB builder
				"@CreditItemID",								// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
			),
			// 3		
			// Record Type - 2 Bytes - N
			new X9SQLField(								// Record Type
				2,											// Length
				"N" ,										// Format
				true,										// include in From DB builder
				"Record Type",								// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),											
			// 4
			// Image Indicator, 1 Byte
			new X9SQLField(
				1,											// length
				"N",										// format
				true,										// user
				"@ImageIndicator",							// Variable name in generated SQL code
				SqlDbType.Int								// SQL type
				),
			// 5
			// Create Routing Number, 9 bytes
			new X9SQLField(
				 9,											// length
				"N",										// format
				true,										// user
				"@CreatorRoutingNum",						// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),
			// 6
			// Create date, 8 bytes
			new X9SQLField(
				 8,											// length
				"N",										// format
				true,										// user
				"@ImageCreateDt",							// Variable name in generated SQL code
				SqlDbType.SmallDateTime						// SQL type
				),
			// 7
			// Format Indicator, 2 bytes
			new X9SQLField(
				 2,											// length
				"NB",										// format
				true,										// user
				"@FormatIndicator",							// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),
			// 8
			// Compression Algorithm Identifier, 2 bytes
			new X9SQLField(
				 2,											// length
				"NB",										// format
				true,										// user
				"@CompressionIndicator",					// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),
			// 9
			// Data Size
			new X9SQLField(
				 7,											// length
				"N",										// format
				false,										// not required
				"@DataSize",								// Variable name in generated SQL code
				SqlDbType.Int								// SQL type
				),
			// 10
			// View Side (0 = FRONT, 1 = BACK)
			new X9SQLField(
				 1,											// length
				"N",										// format
				true,										// user
				"@ViewSideIndicator",						// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),
			// 11
			// View Descriptor
			new X9SQLField(
				2,											// length
				"N",										// format
				true,										// user
				"@ViewDescriptor",							// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),						
			// 12
			// Digital Sig Indicator. 1 Byte
			new X9SQLField(
				1,											// length
				"NB",										// format
				true,										// user
				"@DigitalSignatureIndicator",				// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),		
			// 13
			// Digital Sig Method, 2 Byte
			new X9SQLField(
				 2,											// length
				"N",										// format
				false,										// optional
				"@DigitalSignatureMethod",					// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),			
			// 14
			// Key Size, 5
			new X9SQLField(
				 5,											// length
				"N",										// format
				false,										// optional
				"@SecurityKeySize",							// Variable name in generated SQL code
				SqlDbType.Int								// SQL type
				),
			// 15
			// Start Protected Data 7 bytes
			new X9SQLField(
				 7,											// length
				"N",										// format
				false,										// not required
				"@ProtectedDataStart",						// Variable name in generated SQL code
				SqlDbType.Int								// SQL type
				),	
			// 16
			// Length Protected Data, 7Bytes
			new X9SQLField(
				7,											// length
				"N",										// format
				false,										// not required
				"@ProtectedDataLength",						// Variable name in generated SQL code
				SqlDbType.Int								// SQL type
				),	
			// 17
			// Image Restore Ind. 1 Bytes
			new X9SQLField(
				1,											// length
				"N",										// format
				false,										// not required
				"@ImageRecreateIndicator",					// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),
			// 18
			// User Field
			new X9SQLField(
				8,											// length
				"ANS",										// format
				false,										// not required
				"@UserField",								// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				),

			// 19
			// 15 Bytes Reserve Field
			new X9SQLField(
				15,											// length
				"B",										// format
				true,										// include
				"@Reserved",								// Variable name in generated SQL code
				SqlDbType.VarChar							// SQL type
				)
		};
	
		#endregion

		
		// Data items
		private string[] m_arFieldData = new string[20];
			#endregion Private Data

		#region Public Methods

		// Table Name of corresponding 5xx Record...
		public override String RecordTypeString
		{
			// Record type code. Must match the two-character type at the start of the record in
			// the file.
			get { return "50"; }
		}

		/// <summary>
		/// Destination table. Rows are matched to m_arFields by position, so this table and the
		/// array must change together.
		/// </summary>
		public override String TableName
		{
			get { return "_X937_50_ImageViewDetails"; }
		}
		public override String TableID
		{
			get { return ""; }
		}

		/// <summary>
		/// Lets the base class honour the LateParse flags set in the constructor. If this returned
		/// false, every field would be parsed up front.
		/// </summary>
		public override bool AllowLateParse
		{
			get { return true; }
		}

 
		// Item ID (Read Only: Not in X9)
		public string ItemID
			{
			// Index 0 is not an X9 field. It is the database key of the owning item.
			get {
				return m_arFieldData[0];
				}
			
			set {
				m_arFieldData[0] = value;
				}
			}

		// Return Item ID (Read Only: Not in X9)
		public string ReturnItemID
			{
			get
			{
				return m_arFieldData[1];
			}

			set
			{
				m_arFieldData[1] = value;
			}
		}

		/// <summary>
		/// Read-only. The record type comes only from the parsed buffer.
		/// </summary>
		public string RecordType
			{
			get {
				return m_arFieldData[3];
				}
			}
		public string ImageIndicator
			{
			get {
				return m_arFieldData[4];
				}			
			set {
				m_arFieldData[4] = value;
				}
			}
			
		public string ImageCreatorRoutingNumber
			{
			get {
				return m_arFieldData[5];
				}			
			set {
				m_arFieldData[5] = value;
				}
			}
			
			public string ImageCreatorDate
			{
			get {
				return m_arFieldData[6];
				}			
			set {
				m_arFieldData[6] = value;
				}
			}
			
		public string ImageViewFormatIndicator
			{
			get {
				return m_arFieldData[7];
				}			
			set {
				m_arFieldData[7] = value;
				}
			}
			
		public string ImageViewCompressionAlgorithmIdentifier
			{
			get {
				return m_arFieldData[8];
				}			
			set {
				m_arFieldData[8] = value;
				}
			}
			
		public string ImageViewDataSize
			{
			get {
				return m_arFieldData[9];
				}			
			set {
				m_arFieldData[9] = value;
				}
			}
			
		public string ViewSideIndicator
			{
			get {
				return m_arFieldData[10];
				}
			set {
				m_arFieldData[10] = value;
				}
			}
			
		public string ViewDescriptor
			{
			get {
				return m_arFieldData[11];
				}
			set {
				m_arFieldData[11] = value;
				}
			}
			
		public string DigitalSignatureIndicator
			{
			get {
				return m_arFieldData[12];
				}
			set {
				m_arFieldData[12] = value;
				}
			}
			
		public string DigitalSignatureMethod
			{
			get {
				return m_arFieldData[13];
				}
			set {
				m_arFieldData[13] = value;
				}
			}

		public string SecurityKeySize
			{
			get {
				return m_arFieldData[14];
				}
			set {
				m_arFieldData[14] = value;
				}
			}
			
		public string StartOfProtectedData
			{
			get {
				return m_arFieldData[15];
				}
			set {
				m_arFieldData[15] = value;
				}
			}
			
		public string LengthOfProtectedData
			{
			get {
				return m_arFieldData[16];
				}
			set {
				m_arFieldData[16] = value;
				}
			}
			
		public string ImageRecreateIndicator
			{
			get {
				return m_arFieldData[17];
				}
			set {
				m_arFieldData[17] = value;
				}
			}
		
		/// <summary>
		/// Read-only. The value only comes from parsing or from the database.
		/// </summary>
		public string UserField
		{
			get {
				return m_arFieldData[18];
				}
		}
				
		public string Reserve            
			{
			get {
				return m_arFieldData[19];
				}
			}

		
		public override X937RecordType Type
			{
			get {
				return X937RecordType.X937Record50;
				}
			}
		
		
		/// <summary>
		/// Must equal the length of m_arFields and of m_arFieldData, which is 20. The base class
		/// walks all three by this count.
		/// </summary>
		public override int FieldCount
			{
			get {
				return 20;
				}
			}

		internal override X9SQLField[] Fields
			{
			get {
				return m_arFields;
				}
			}
		
		/// <summary>
		/// This record takes no extra stored-procedure parameters, so both misc members return
		/// null.
		/// </summary>
		internal override X9SQLField[] MiscParams
			{
			get {
				return null;
				}
			}
		
		internal override string[] FieldData
			{
			get {
				return m_arFieldData;
				}
			}

		// Get array of misc input parms that correspond to lable names
		// returned by Misc X9SQLField entries
		internal override string[] MiscData
			{
			get {
				return null;
				}
			}
				
		/// <summary>
		/// Every field index is accepted.
		/// </summary>
		public override bool Valid(int idx)
			{
			// is all optional data good?
			return true;
	
			} // Valid()


		public override void Parse(byte[] buf, int length, Encoding enc)
		{
			base.Parse(buf, length, enc);
		}
		internal override void PreSave()
			{
			try
				{
				// Normalises the create date to YYYYMMDD before it is bound to the SmallDateTime
				// column. Any parse failure is wrapped so the record type is visible in the log.
				ImageCreatorDate = ForceYYYYMMDD(ImageCreatorDate, true /* Data is base 10 */, false);
				}
			catch (Exception e)
				{
				throw new Exception("Error in record50 presave.", e);
				}
			} // PreSave()

		// Save the contents
		public override bool Save()
		{
			return Save(null, null);

		}  // Save()


		
		// Save the contents
		public override bool Save(
			SqlConnection sqlConn
			, SqlTransaction sqlTrans
			)
		{
			// PreSave must run first so that the date is already normalised when the base class
			// builds the SQL parameters.
			PreSave();
			return base.Save(sqlConn, sqlTrans);

		}  // Save()

		#endregion 
		}
}
