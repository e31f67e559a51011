using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
	/*************************************************************************************
	* NAME:           Record 52  
	* 
	* FUNCTION:       Defines the image view data of a Paper Check
	*
	**************************************************************************************/	
	public class X937Record52 : BaseRecord
	{
		#region Private Data

		static private X9SQLField[] m_arFields = new X9SQLField[]
		{			
			#region 0..24 are X9 fields

			// Primary key from Cash Letter item record
			new X9SQLField(
				false,											// not used
				"N",											// format
				true,											// include in From DB builder
				"@ImgDetailID",									// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type				
				),				
			// 1
			// Record Type
			new X9SQLField(
				2,												// length
				"N",											// format
				true,											// include in From DB builder
				"Record Type",									// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),			
			// 2
			// Record Length, 4, N
			new X9SQLField(
				 false,											// not used
				"N",											// format
				true,											// include in From DB builder
				"@Length",										// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
			),
			// 3
			// ECEInstitution Routing #
			new X9SQLField(	
				 9,												// Length
				"N",											// Format
				true,											// Include from DB
				"@RoutingNum",									// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),																	
			// 4
			// Bundle Business Date
			new X9SQLField(	
				8,												// Length
				"N",											// format
				true,											// Include from DB
				"@BundleBusinessDt",							// Variable name in generated SQL code
				SqlDbType.SmallDateTime							// SQL type
				),
			// 5
			// Cycle #
			new X9SQLField(	
				2,												// Length
				"AN",											// format
				false,											// Optional
				"@CycleNum",									// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),
			// 6
			// ECEInstituton Item Seq #
			new X9SQLField(	
				15,											// Length
				"NB",											// format
				true,											// Include from DB
				"@SeqNum",										// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 7
			// Security Originator Name
			new X9SQLField(	
				16,												// Length
				"ANS",											// format
				false,											// Optional
				"@OriginatorName",								// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 8
			// Security Authenticater Name
			new X9SQLField(	
				16,												// Length
				"ANS",											// format
				false,											// Optional
				"@AuthenticatorName",							// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 9
			// Security Key Name
			new X9SQLField(	
				16,												// Length
				"ANS",											// format
				false,											// Optional
				"@KeyName",										// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 10
			// Clipping Origin
			new X9SQLField(	
				1,												// Length
				"NB",											// format
				true,											// Include from DB
				"@ClippingOrigin",								// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 11 Clipping Coordinate H1
			new X9SQLField(	
				4,												// Length
				"N",											// format
				false,											// Optional
				"@CoordinateH1",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 12 Clipping Coordinate H2
			new X9SQLField(	
				4,												// Length
				"N",											// format
				false,											// Optional
				"@CorrdinateH2",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 13 Clipping Coordinate V1
			new X9SQLField(	
				4,												// Length
				"N",											// format
				false,											// Optional
				"@CoordinateV1",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 14 Clipping Coordinate V2
			new X9SQLField(	
				4,												// Length
				"N",											// format
				false,											// Optional
				"@CoordinateV2",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 15 Image Ref Key Length (note: doesn't seem proper to list it as B)
			new X9SQLField(	
				4,												// Length
				"NB-LEFT",										// format
				true,											// Include from DB
				"@ImageKeyLength",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 16 Image Ref Key Index
			new X9SQLField(	
				-1,												// Length
				"X",											// format
				false,											// Optional
				"@ImageKeyIndex",								// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
				),				
			// 17 Image Ref Key Hash
			new X9SQLField(	
				false,											// Length
				"HASH",											// format
				true,											// Include from DB
				"@ImageKeyHash",								// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 18 Digital Sig Len - note, doesn't seem proper for this to be labled as B
			new X9SQLField(	
				5,												// Length
				"NB-LEFT",										// format
				true,											// Include from DB
				"@DigitalSigLength",							// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 19 Digital Sig Index
			new X9SQLField(	
				-1,												// Length
				"X",											// format
				false,											// Optional
				"@DigitalSigIndex",								// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
				),				
			// 20 Digital Sig Hash
			new X9SQLField(	
				false,											// Length
				"HASH",											// format
				true,											// Include from DB
				"@DigitalSigHash",								// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				),				
			// 21 Img Data Length - note, doesn't seem proper for this to be labled as B
			new X9SQLField(	
				7,												// Length
				"NB-LEFT",										// format
				true,											// Include from DB
				"@ImageDataLength",								// Variable name in generated SQL code
				SqlDbType.Int									// SQL type
				),				
			// 22 Img Data Index
			new X9SQLField(	
				-1,												// Length
				"X",											// format
				false,											// Optional
				"@ImageDataIndex",								// Variable name in generated SQL code
				SqlDbType.BigInt								// SQL type
				),				
			// 23 Img Data Hash
			new X9SQLField(	
				false,											// Length
				"HASH",											// format
				true,											// Include from DB
				"@ImageDataHash",								// Variable name in generated SQL code
				SqlDbType.VarChar								// SQL type
				)
			,																													
			// 24 IX Img Data Hash
			new X9SQLField(	
				false,										// Length
				"",											// format
				true,										// Not X9, but want it in DB
				"@IXImageDataHash",							// Variable name in generated SQL code
				SqlDbType.BigInt							// SQL type
				)			
			#endregion // end of X9 fields
		};

		static private X9SQLField[] m_arMiscParams = new X9SQLField[]
			{			
			new X9SQLField(	
				false,										// used
				"PARAM",									// format
				true,										// Passed as parm
				"@CheckForDup",								// Variable name in generated SQL code
				SqlDbType.Bit								// SQL type
				),
			new X9SQLField(	
					false,									// used
					"PARAM",								// format
					true,									// Passed as parm
					"@DuplicateStartDate",					// Variable name in generated SQL code
					SqlDbType.SmallDateTime					// SQL type
				)
			};

		// Data items
		private string[] m_arFieldData = new string[25];
		private string[] m_arMiscData = new string[2];

		bool m_bIsDuplicateImage = false;

		byte[] m_arImageBuffer = null;
		byte[] m_arDigSigBuffer = null;
		byte[] m_arImageKeyBuffer = null;
		string m_strImageKey = null;

		public bool RetrieveVariableLengthData { get; set; }


		#endregion Private Data

		#region Public Methods

		#region Constructors
		public X937Record52(
			X937Record52 from   
			)
			: base(from)
			{
			// Copy the image side and duplicate state from the source record
			IsFrontImage = from.IsFrontImage;
			// The backing field is copied directly because IsDuplicateImage has no setter.
			m_bIsDuplicateImage = from.IsDuplicateImage;
			// The copy does not carry over the source's return link.
			ReturnRef = null;								// start fresh
			}


		/// <summary>
		/// Defaults to the front image. No image, signature or key bytes are pulled from the file
		/// unless the caller opts in with RetrieveVariableLengthData.
		/// </summary>
		public X937Record52()
			{
			RetrieveVariableLengthData = false;
			IsFrontImage = true;

			// Fields usually need to be populated from PopulateFields(), not simply
			// from the database
			m_arFields[3].LateParse = true;
			m_arFields[4].LateParse = true;
			m_arFields[5].LateParse = true;
			m_arFields[6].LateParse = true;
			m_arFields[7].LateParse = true;
			m_arFields[8].LateParse = true;
			m_arFields[9].LateParse = true;
			m_arFields[10].LateParse = true;
			m_arFields[11].LateParse = true;
			m_arFields[12].LateParse = true;
			m_arFields[13].LateParse = true;
			m_arFields[14].LateParse = true;
			}
		#endregion


		// Table Name of corresponding 5xx Record...
		public override String RecordTypeString
		{
			get { return "52"; }
		}

		public override String TableName
		{
			get { return "_X937_52_ImageViewData"; }
		}
		public override String TableID
		{
			get { return ""; }
		}

		public override bool AllowLateParse
		{
			get { return true; }
		}

		internal override X9SQLField[] Fields
			{
			get {
				return m_arFields;
				}
			}
		
		internal override X9SQLField[] MiscParams
			{
			get {
				return m_arMiscParams;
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
				return m_arMiscData;
				}
			}
				
		public Nullable<long> ReturnRef { get; set; }

		/**
		 * Indicator for whether the image is the front or back of the check.  (Not X9 defined). 
		 */
		public bool IsFrontImage {get; set;}


		// Item ID (Read Only: Not in X9)
		public string ImgDetailID
			{
			get {
				return m_arFieldData[0];
				}
			}

		public string RecordType
			{
			get {
				return m_arFieldData[1];
				}
			}
				
		public string ECEInstitutionRoutingNumber
			{
			get {
				return m_arFieldData[3];
				}
			set {
				m_arFieldData[3] = value;
				}
			}
			
		public string BundleBusinessDate
			{
			get {
				return m_arFieldData[4];
				}
			set {
				m_arFieldData[4] = value;
				}
			}
			
		public string CycleNumber
			{
			get {
				return m_arFieldData[5];
				}
			set {
				m_arFieldData[5] = value;
				}
			}
			
		public string ECEInstitutionItemSequenceNumber
			{
			get {
				return m_arFieldData[6];
				}
			set {
				m_arFieldData[6] = value;
				}
			}
			
		public string SecurityOriginatorName
			{
			get {
				return m_arFieldData[7];
				}
			set {
				m_arFieldData[7] = value;
				}
			}
			
		public string SecurityAuthenticatorName
			{
			get {
				return m_arFieldData[8];
				}
			set {
				m_arFieldData[8] = value;
				}
			}
			
		public string SecurityKeyName
			{
			get {
				return m_arFieldData[9];
				}
			set {
				m_arFieldData[9] = value;
				}
			}
			
		public string ClippingOrigin
			{
			get {
				return m_arFieldData[10];
				}
			set {
				m_arFieldData[10] = value;
				}
			}
			
		public string ClippingCoordinateh1
			{
			get {
				return m_arFieldData[11];
				}
			}
			
		public string ClippingCoordinateh2
			{
			get {
				return m_arFieldData[12];
				}
			}
			
		public string ClippingCoordinatev1
			{
			get {
				return m_arFieldData[13];
				}
			}
			
		public string ClippingCoordinatev2
			{
			get {
				return m_arFieldData[14];
				}
			}
			
		public string ImageReferenceKeyLength
			{
			get {
				return m_arFieldData[15];
				}
			set {
				m_arFieldData[15] = value;
				}
			}
			
		public string ImageReferenceKeyIndex
			{
			get {
				return m_arFieldData[16];
				}
			}
			
		public string ImageReferenceHash
			{
			get {
				return m_arFieldData[17];
				}
			}
			
		public string DigitalSignatureLength
			{
			get {
				return m_arFieldData[18];
				}
			set {
				m_arFieldData[18] = value;
				}
			}
			
		public string DigitalSignatureIndex
			{
			get {
				return m_arFieldData[19];
				}
			}
			
		public string DigitalSignatureHash
			{
			get {
				return m_arFieldData[20];
				}
			}
			
		public string ImageDataLength
			{
			get {
				return m_arFieldData[21];
				}
			set {
				m_arFieldData[21] = value;
				}
			}
			
		public string ImageDataIndex
			{
			get {
				return m_arFieldData[22];
				}
			}
			
		public string ImageDataHash
			{
			get {
				return m_arFieldData[23];
				}
			}
			
		public string IXImageDataHash
		{
			get
			{
				return m_arFieldData[24];
			}
			set
			{
				m_arFieldData[24] = value;
			}
		}
		
		public bool IsDuplicateImage
			{
			get {
				return m_bIsDuplicateImage;
				}
			}

		public override X937RecordType Type
			{
			get {
				return X937RecordType.X937Record52;
				}
			}

		public override int FieldCount
			{
			get {
				return 25;
				}
			}
		

		/*******************************************************
		 * Some items are variable length - actual image, image key,
		 * and digital sig
		 *******************************************************/

		/**
		 * Return the image buffer.
		 */
		public byte[] ImageData
			{
			get {
				return m_arImageBuffer;
				}
			set {
				m_arImageBuffer = value;
				}
			}
		
		/**
		 * Return the image of the digital signature.
		 */
		public byte[] DigitalSignatureData
			{
			get {
				return m_arDigSigBuffer;
				}
			}
		
		/**
		 * Return the image key.
		 */
		public byte[] ImageReferenceKey
			{
			get {
				return m_arImageKeyBuffer;
				}
			}
		
	#region Exporting

		/*
		 * Write the record out to the file - data specified in the X9Options structure
		 */
		public override void Write(MyBinaryWriter wrt, ExportOptions o)
			{
			DBLogger objLog = new DBLogger("Write Record 52");

			try
				{
				// Front and back images are in 1 record, so here we explicitly do not call the base class
				wrt.BeginRecord();		// Flag start of record

				// The loop walks every field in layout order. Each variable-length payload is
				// written straight after its length field, so the order of m_arFields is the order
				// of the bytes in the file.
				for(int nField=0; nField<FieldCount; nField++)
					{
					X9SQLField field = m_arFields[nField];
					string data = m_arFieldData[nField];

					if(field.IsX937Field)
						{
						// Write out the field
						field.Write(wrt, o, data);
		
						// Additional processing
						switch(field.Label)
							{
							// Export the data for the variable length fields (not included with field
							// Write() method, since X9 doesn't define a fixed write for these.
							case "@ImageDataLength":
								// A declared length with no buffer is logged but not stopped. The
								// record is then written without the image bytes, so its length
								// field overstates what follows.
								if(m_arImageBuffer == null && System.Convert.ToInt32(data) > 0)
									{
									objLog.TechyInfo = string.Format("52 record has length defined as {0} but actual image is null", data);
									objLog.ForceTechyInfo = true;
									objLog.LogErrorMessage("Image is no longer available");
									}

								// Write out the image if present
								if(m_arImageBuffer != null && System.Convert.ToInt32(data) > 0)
									{
									// A mismatch is only logged. The buffer is still written at
									// its actual size.
									if(System.Convert.ToInt32(data) != m_arImageBuffer.Length)
										{
										objLog.TechyInfo = string.Format("Length setting ({0}) doesn't match the actual image length={1}", data, m_arImageBuffer.Length);
										objLog.ForceTechyInfo = true;
										objLog.LogErrorMessage("Image is invalid");
										}

									wrt.Write(m_arImageBuffer);
									}

								break;

							case "@DigitalSigLength":
								// Write out signature if present
								if (m_arDigSigBuffer != null && System.Convert.ToInt32( data ) > 0)
									wrt.Write( m_arDigSigBuffer );
								break;
							case "@ImageKeyLength":
								// Write out image key if present
								if(m_arImageKeyBuffer != null && System.Convert.ToInt32(data) > 0)
									wrt.Write(m_strImageKey);
								break;

							} // Switch
						} // if
					} // for nField
				
				// Complete the record
				wrt.EndRecord();

				// Only traces the outcome when a gram image is configured.
				if(o.GramImage != null && o.GramImage.Length > 0)
					{
					if(m_arImageBuffer != null && X9Settings.TraceSQL)
						objLog.LogTechyMessage(string.Format("Completed writing 52 record. Gram image length={0}", m_arImageBuffer.Length));
					else if(X9Settings.TraceSQL)
						objLog.LogTechyMessage("Completed writing 52 record with no image.");
					
					}
				} // try
			catch (Exception exc)
				{
				// Any write failure is logged and passed on to the caller, since EndRecord
				// may not have run.
				objLog.LogErrorMessage(exc, "Error writing 52 record");
				throw;
				}
			} // Write()


	#endregion

		#region Support functions

		// Return true if valid   
		public override bool Valid(int idx)
			{
			// Is all optional data good?
			return true;
			
			} // Valid()


		/***************************
			This data from the DB (sometimes) includes host fields N/A to X9 but
			specific to the DB - eg: Security Key Name, which tells the DB where to find the image.
			Carefully write them out.
		****************************/	

		internal override void PreSave()
			{
			try
				{
				// Flag whether we'll check for dup images... if we check, we need to 
				// mark the record	as such ('is a dup image') until
				// we verify it is not actually a dup. This MUST be called before
				// saving the record, as the dup checking is done by the SP as part of the
				// save record as an OP done.
				string ys = "0";
				
				// The duplicate check is requested only for front images. Back images always send
				// 0, so a front and a back of the same item never match each other.
				if(LoadOptions.CheckForDuplicateImages)
					ys = "1";

				if(!IsFrontImage)
					ys = "0";
					
				m_arMiscData[0] = ys;
				// The second misc parameter passes the start date for the duplicate search to the
				// stored procedure.
				m_arMiscData[1] = X9Settings.DuplicateStartDate.ToYYYYMMDD();

				// Hash the image 
				string strHash = ImageDataHash;
				if(!string.IsNullOrEmpty(strHash))
					{
					// Keeps only the digits of the hash, cut to 18 characters. This keeps it
					// within range for the BigInt column. For example, "a1b2c3" becomes "123".
					IXImageDataHash = StringEx.Left(strHash.RemoveNonNumerics(), 18);
					}

					
				// Should do this in field (ToInt64(anything)) - but
				// we don't have access...
				BundleBusinessDate = ForceYYYYMMDD(BundleBusinessDate, true /* Data is base 10 */, false);
				} 
			catch (Exception e)
				{
				throw new Exception("Error in record52 presave.", e);
				}
			} // PreSave()


		// Returns the true/false final answer
		private void PostSave(ref bool bRet)
			{
			// Check done here, since otherwise we may break other code that
			// doesn't expect exception to be thrown in the SaveRecord
			if(DBErrorCode == 90)		// An exception was thrown in the SP, but we know it's a dup from 90...
				{
				// it's a dup!
				bRet = true;
				// Code 90 from the stored procedure means duplicate. The save is treated as
				// successful and the error text is cleared, so callers see a success flagged by
				// IsDuplicateImage.
				m_strErrorMessage = "";

				m_bIsDuplicateImage = true;
				}
			} // PostSave()

				
		// Save the contents
		public override bool Save()
		{
			return Save(null, null);

		}  // Save()


		// Save the contents
		public override bool Save(
			SqlConnection sqlConn
			,SqlTransaction sqlTrans
			)
		{
			PreSave();
			// PreSave must run before the base save so the misc parameters and normalised fields
			// are bound. PostSave must run after it, because it reads the resulting DBErrorCode.
			bool bRet = base.Save(sqlConn, sqlTrans);
			PostSave(ref bRet);
			
			return bRet;

		}  // Save()


		// Read the contents
		public override bool PopulateFromDB(
			SqlDataReader rdr,
			int nOffsetIndex,
			FileStream fsX937,
			string strDBConn
			)
			{
			// Handles iterating through the fields, and late parsing
			bool bRet = base.PopulateFromDB(rdr, nOffsetIndex, fsX937, strDBConn);

			 // Populate images
			if(fsX937 != null && this.RetrieveVariableLengthData)
				{
				// Fields 21, 18 and 15 are the length fields. Each payload is read only when its
				// length is above zero. The matching index field holds its byte offset in the
				// file.
				if(System.Convert.ToInt32( DisplayFormattedData((int)X937Record52Field.ImageDataLength)) > 0)
					m_arImageBuffer = X9File.GetVariableLengthDataFromFile(fsX937, System.Convert.ToInt32(ImageDataIndex), System.Convert.ToInt32(ImageDataLength));

				if(System.Convert.ToInt32( DisplayFormattedData((int)X937Record52Field.DigitalSignatureLength)) > 0)
					m_arDigSigBuffer = X9File.GetVariableLengthDataFromFile(fsX937, System.Convert.ToInt32(DigitalSignatureIndex), System.Convert.ToInt32(DigitalSignatureLength));

				if(System.Convert.ToInt32( DisplayFormattedData((int)X937Record52Field.ImageReferenceKeyLength)) > 0)
					{
					m_arImageKeyBuffer = X9File.GetVariableLengthDataFromFile(fsX937, System.Convert.ToInt32(ImageReferenceKeyIndex), System.Convert.ToInt32(ImageReferenceKeyLength));
					m_strImageKey = ConvertToString(m_arImageKeyBuffer);
					}
				}
			else	
				{
				// When there is no file and no buffer, the image is loaded from the archive using
				// the key name and business date. A failure is logged and the record is returned
				// without an image.
				if(fsX937 == null && m_arImageBuffer == null && !string.IsNullOrEmpty(this.SecurityKeyName))
					{
					DBLogger objLog = new DBLogger();
					string strImagepath = "";
					try
						{
						// In this case we're dealing with SP/Only mode when the calling
						// program doesn't pull the image. Launch an Archive Record and
						// fetch the image.
						X9Archive ar = new X9Archive();
						ar.KeyName = SecurityKeyName;
						ar.BusinessDate = StringEx.ToDateTime(this.BundleBusinessDate, true);

						strImagepath = ar.CurrentImage.ImagePath;
						m_arImageBuffer = ar.CurrentImage.ImageBuffer;
						}
					catch(Exception e)
						{
						objLog.LogErrorMessage(e, string.Format("Unable to read paper capture image {0}. Processing will continue without image. ", strImagepath));
						}

					}
				}
			return bRet;

			} // PopulateFromDB()


		// Parse the fixed length fields, and initialize the variable length fields
		// so that we can populate them at a later date...
		public override void Parse(byte[] buf, int length, Encoding enc, bool bIncludeLateParse)
			{
			// This is the running byte offset into buf. Every X9 field advances it by the length
			// it consumed, including the variable-length payloads.
			int nSeqIndex = 0;

			// Manually set this...
			m_arFieldData[2] = length.ToString();
			
			for(int i = 0; i < FieldCount; i++)
				{
				int iDataLen = 0;
	
				// Not all fields are parsed into the fixed layout fields
				if(m_arFields[i].IsX937Field)
					{
					// Records the absolute file offset of each field. For payload fields, this
					// offset is what gets stored as the index used later by
					// GetVariableLengthDataFromFile.
					m_arFields[i].StartPositionInFile = this.RecordStartPosition + nSeqIndex;

					switch (i)
						{
						// The payload length comes from the field before it, number 15, which has
						// already been parsed because fields are read in order. If the length does
						// not parse, iDataLen stays 0 and the offset does not move.
						case 16:	// read image key
							if(Valid(15))
								{
								try
									{
									// Read back ImageKeyLength
									if(!this.AllowLateParse || this.Fields[i].LateParse == false || (this.Fields[i].LateParse && bIncludeLateParse))
										if ((iDataLen = System.Int32.Parse(m_arFieldData[15])) > 0)
											{
											// The file offset is stored instead of the bytes. Only
											// a hash of the payload, in field 17, is kept from the
											// buffer.
											m_arFieldData[i] = m_arFields[i].StartPositionInFile.ToString();
											GetVariableLengthHashValue(17, buf, iDataLen, nSeqIndex);
											}
									}
								catch(Exception)
									{}
								}

							break;


						case 19:		// read Digital signature
							if(Valid(18))
								{
								try
									{
									// Unlike the key at index 16, this payload is always parsed,
									// whatever the late-parse setting.
									if ((iDataLen = System.Int32.Parse(m_arFieldData[18])) > 0)
										{
										m_arFieldData[i] = m_arFields[i].StartPositionInFile.ToString();
										GetVariableLengthHashValue(20, buf, iDataLen, nSeqIndex);
										}

									}
								catch(Exception)
									{}
								}

							break;
					
						case 22:		// read actual image
							if(Valid(21))
								{
								try
									{
									if ((iDataLen = System.Int32.Parse(m_arFieldData[21])) > 0)
										{
										m_arFieldData[i] = m_arFields[i].StartPositionInFile.ToString();
										GetVariableLengthHashValue(23, buf, iDataLen, nSeqIndex);
										}
									}
								catch(Exception)
									{}
								}
							break;

						// Skip these...
						case 0:	
							break;

						default:
							// Fixed-width fields are read with their declared length and trimmed.
							// A late-parse field that is skipped still advances the offset, so the
							// fields after it stay aligned.
							iDataLen = FieldLength(i);

							if(!this.AllowLateParse || this.Fields[i].LateParse == false || (this.Fields[i].LateParse && bIncludeLateParse))
								FieldData[i] = enc.GetString(buf, nSeqIndex, iDataLen).Trim();
							
							break;
						}

					nSeqIndex += iDataLen;
					}	
				}
			}


		public void ResetClippingFields()
			{
			// Origin "0" goes together with empty coordinates. The four coordinate fields are
			// cleared together with it.
			m_arFieldData[10] = "0";		// clipping origin
			m_arFieldData[11] = "";
			m_arFieldData[12] = "";
			m_arFieldData[13] = "";
			m_arFieldData[14] = "";
			}

		public void ResetSecurityFields()
			{
			m_arFieldData[8] = "";			//	  SecurityAuthenticatorName
			m_arFieldData[9] = "";			//	  SecurityKeyName
			m_arFieldData[7] = "";			//	  SecurityOriginatorName
			}

		#endregion Support functions
		#endregion public methods
		}
	}
