/*
 * Defines the four return addendum record types, each as a static table of X9SQLField descriptors
 * plus one string slot per field, which BaseRecord uses to parse, store and write the record.
 * Records 32, 33 and 35 normalize values in PreSave, and both of their Save overloads funnel
 * through Save(SqlConnection, SqlTransaction), so PreSave runs before base.Save. Record 34 carries
 * a variable-length image archive sequence number. Its Parse stores that number's file offset next
 * to its length, PopulateFromDB reads the bytes back from the source file by that offset and
 * length, and Write emits them right after the length field. Records 32 and 35 change shared
 * static descriptors in their parameterless constructors.
 */
using System;
using MelsaRia.X9SQL.Utils;
using System.IO;
using System.Text;
using System.Data.SqlClient;
using System.Data;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.ICL
{
    #region Records 32-35

    /// <summary>
    /// Return addendum A. The fixed widths of entries 1 to 13 add up to 80
    /// (2+1+9+8+15+18+5+15+1+1+1+1+3).
    /// </summary>
    public class X937Record32 : BaseRecord
    {
        #region Fields
        /// <summary>
        /// Static, so the constructor's change to entry 5 applies to every X937Record32 and stays
        /// in effect once any instance has been built that way.
        /// </summary>
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			//  FIELD 0
			new X9SQLField(false, "N", true, "@ReturnItemID", SqlDbType.BigInt), 
			
			//  FIELD 1
			new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar), 
			
			//  FIELD 2
			new X9SQLField(1, "N", true, "@RetAddendARecordNum", SqlDbType.TinyInt), 
			
			//  FIELD 3
			new X9SQLField(9, "N", false, "@BOFDRoutingNum", SqlDbType.VarChar), 
			
			//  FIELD 4
			new X9SQLField(8, "NS", false, "@BOFDBusinessDate", SqlDbType.VarChar), 
			
			//  FIELD 5
			new X9SQLField(15, "NS", false, "@BOFDSequenceNum", SqlDbType.VarChar), 
			
			//  FIELD 6
			new X9SQLField(18, "ANS", false, "@BOFDDepAccountNum", SqlDbType.VarChar), 
			
			//  FIELD 7
			new X9SQLField(5, "ANS", false, "@BOFDDepBranch", SqlDbType.VarChar), 
			
			//  FIELD 8
			new X9SQLField(15, "ANS", false, "@PayeeName", SqlDbType.VarChar), 
			
			//  FIELD 9
			new X9SQLField(1, "A", false, "@TruncationIndicator", SqlDbType.VarChar), 

			//  FIELD 10
			new X9SQLField(1, "AN", false, "@BOFDConversionIndicator", SqlDbType.VarChar), 
			
			//  FIELD 11
			new X9SQLField(1, "N", false, "@BOFDCorrectionIndicator", SqlDbType.VarChar), 
			
			//  FIELD 12
			new X9SQLField(1, "ANS", false, "@UserField", SqlDbType.VarChar), 
			
			//  FIELD 13
			new X9SQLField(3, "B", true, "@Reserved", SqlDbType.VarChar), 
		};

        /// <summary>
        /// Parallel to m_arFields by index. The string properties below read and write these slots
        /// directly.
        /// </summary>
        private string[] m_arFieldData = new string[14];
        #endregion
        #region Overrides
        public override string RecordTypeString { get { return "32"; } }
        public override string TableName { get { return "_X937_32_ReturnAddendumA"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion
        #region Constructors
        public X937Record32(X937Record32 from) : base((BaseRecord)from) { }
        /// <summary>
        /// Replaces the declared type code of entry 5, the sequence number declared as NS, with NB
        /// on the shared descriptor. The copy constructor does not repeat this step.
        /// </summary>
        public X937Record32() { m_arFields[5].Type_Errata = "NB"; }
        #endregion
        #region Properties
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return (null); } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; }	}
        #endregion
        #region Individual Fields Getter Properties
        /// <summary>
        /// Returns the key's descriptor, while the other accessors in this class return stored
        /// strings.
        /// </summary>
        public X9SQLField ReturnItemID { get { return Fields[0]; } }
        public string RecordType { get { return m_arFieldData[1]; } }
        /// <summary>
        /// The setters write straight into m_arFieldData with no width or type check. Date and
        /// account formatting happen only when PreSave runs.
        /// </summary>
        public string ReturnAddendumARecordNumber
        {
            get { return (m_arFieldData[2]); }
            set { m_arFieldData[2] = value; }
        }
        public string BOFDRoutingNumber
        {
            get { return (m_arFieldData[3]); }
            set { m_arFieldData[3] = value; }
        }
        public string BOFDBusinessDate
        {
            get { return (m_arFieldData[4]); }
            set { m_arFieldData[4] = value; }
        }
        public string BOFDItemSequenceNumber
        {
            get { return (m_arFieldData[5]); }
            set { m_arFieldData[5] = value; }
        }
        public string BOFDDepositAccountNumber 
        {
            get { return (m_arFieldData[6]); }
            set { m_arFieldData[6] = value; }
        }
        public string BOFDDepositBranch 
        {
            get { return (m_arFieldData[7]); }
            set { m_arFieldData[7] = value; }
        }
        public string PayeeName 
        {
            get { return (m_arFieldData[8]); }
            set { m_arFieldData[8] = value; }
        }
        public string TruncationIndicator
        {
            get { return (m_arFieldData[9]); }
            set { m_arFieldData[9] = value; }
        }
        public string BOFDConversionIndicator
        {
            get { return (m_arFieldData[10]); }
            set { m_arFieldData[10] = value; }
        }
        public string BOFDCorrectionIndicator
        {
            get { return (m_arFieldData[11]); }
            set { m_arFieldData[11] = value; }
        }
        public string UserField
        {
            get { return (m_arFieldData[12]); }
            set { m_arFieldData[12] = value; }
        }
        public string Reserved 
        {
            get { return (m_arFieldData[13]); }
            set { m_arFieldData[13] = value; }
        }
        #endregion
        #region Getter Properties
        public override X937RecordType Type
        {
            get
            {
                return (X937RecordType.X937Record32);
            }
        }
        #endregion
        #region Operational Methods
        public override bool Valid(int idx) { return true; }

        /// <summary>
        /// Returns the # of fields in this type of record.
        /// </summary>
        public override int FieldCount
        {
            get
            {
                return 14;
            }
        }
        /// <summary>
        /// Rewrites the business date in place through ForceYYYYMMDD, using the same flags as
        /// X937Record35.FixDates.
        /// </summary>
        public void FixDates()
        {
            BOFDBusinessDate = ForceYYYYMMDD(BOFDBusinessDate, true, false);
        }
        #endregion
        #region Methods
        /// <summary>
        /// Called from both Save overloads before the base save, so the stored account and date are
        /// the normalized forms. Any failure is rethrown with the record number in the message and
        /// the original exception kept as InnerException.
        /// </summary>
        internal override void PreSave() 
        {
            try
            {
                // If FormatAccount throws, FixDates does not run and the date slot keeps its old
                // text.
                BOFDDepositAccountNumber = FormatAccount(BOFDDepositAccountNumber);
                FixDates();
            }
            catch (Exception e)
            {
                throw new Exception("Error in record32 presave.", e);
            }
        }

        /// <summary>
        /// The null connection and transaction are passed on as they are, and PreSave still runs
        /// through the overload below.
        /// </summary>
        public override bool Save() 
        { 
            return (Save((SqlConnection)null, (SqlTransaction)null)); 
        }
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        { 
            // Must come before base.Save so that the normalized values are the ones written.
            this.PreSave(); 
            return (base.Save(sqlConn, sqlTrans)); 
        }

        #endregion

    }//class X937Record32(((BaseRecord)from))




    /// <summary>
    /// Return addendum B: widths after the key are 2+18+15+15+8+22 = 80. Unlike records 32 and 35,
    /// its business date is declared as SmallDateTime.
    /// </summary>
    public class X937Record33 : BaseRecord
    {
        #region Fields
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			//  FIELD 0
			new X9SQLField(false, "N", true, "@ReturnItemID", SqlDbType.BigInt), 
			//  FIELD 1
			new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar), 
			
			//  FIELD 2
			new X9SQLField(18, "A", false, "@PayorBankName", SqlDbType.VarChar), 
			
			//  FIELD 3
			new X9SQLField(15, "NBSM", false, "@AuxOnUs", SqlDbType.VarChar), 
			
			//  FIELD 4
			new X9SQLField(15, "NB", false, "@PayorSequenceNum", SqlDbType.VarChar), 
			
			//  FIELD 5
			new X9SQLField(8, "N", false, "@PayorBusinessDate", SqlDbType.SmallDateTime), 
			
			//  FIELD 6
			new X9SQLField(22, "ANS", false, "@PayorAccountName", SqlDbType.VarChar), 
		};
        private string[] m_arFieldData = new string[7];
        #endregion

        #region Overrides
        public override string RecordTypeString { get { return "33"; } }
        public override string TableName { get { return "_X937_33_ReturnAddendumB"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion
        #region Constructors
        public X937Record33(X937Record33 from) : base((BaseRecord)from) { }
        public X937Record33() { }
        #endregion

        #region Getter Properties
        /// <summary>
        /// ReturnItemID and RecordType have no setter; only parsing or loading fills these slots.
        /// </summary>
        public string ReturnItemID { get { return (m_arFieldData[0]); } }
        public string RecordType { get { return (m_arFieldData[1]); } }
        public string PayorBankName
        {
            get { return (m_arFieldData[2]); }
            set { m_arFieldData[2] = value; }
        }
        public string AuxilliaryOnUs
        {
            get { return (m_arFieldData[3]); }
            set { m_arFieldData[3] = value; }
        }
        public string PayorBankItemSequenceNumber
        {
            get { return (m_arFieldData[4]); }
            set { m_arFieldData[4] = value; }
        }
        public string PayorBankBusinessDate
        {
            get { return (m_arFieldData[5]); }
            set { m_arFieldData[5] = value; }
        }
        public string PayorAccountName
        {
            get { return (m_arFieldData[6]); }
            set { m_arFieldData[6] = value; }
        }
        #endregion
        #region Getter Properties
        public override X937RecordType Type
        {
            get
            {
                return (X937RecordType.X937Record33);
            }
        }
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return (null); } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; }	}
        #endregion

        #region Operational Methods
        public override bool Valid(int idx) { return true; }

        /// <summary>
        /// Returns the # of fields in this type of record.
        /// </summary>
        public override int FieldCount
        {
            get
            {
                return 7;
            }
        }
        /// <summary>
        /// Only the business date is normalized. The result overwrites slot 5 before base.Save
        /// stores it.
        /// </summary>
        internal override void PreSave()
        {
            try
            {
                PayorBankBusinessDate = ForceYYYYMMDD(PayorBankBusinessDate, true, false);
            }
            catch (Exception e)
            {
                throw new Exception("Error in record33 presave.", e);
            }
        }
        public override bool Save()
        {
            return (Save((SqlConnection)null, (SqlTransaction)null));
        }
        /// <summary>
        /// PreSave runs first, so a bad date throws before anything reaches base.Save.
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            this.PreSave();
            return (base.Save(sqlConn, sqlTrans));
        }

        #endregion
    }//class X937Record33(((BaseRecord)from))

   

    /// <summary>
    /// Return addendum C: fixed fields plus a variable-length image archive sequence number whose
    /// length is held in entry 5. Entries 2, 6 and 7 use the flag-first constructor and hold values
    /// that Parse computes instead of reading them as fixed text. The fixed widths read from the
    /// file add up to 2+1+15+4+15+4+5 = 46.
    /// </summary>
    public class X937Record34 : BaseRecord
    {
        #region Fields
        /// <summary>
        /// Entry 2 receives the parsed record length, entry 6 the file offset of the variable
        /// bytes, and entry 7 a hash value of those bytes.
        /// </summary>
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			//  FIELD 0
			new X9SQLField(false, "N", true, "@ReturnItemID", SqlDbType.BigInt), 

			//  FIELD 1
			new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar), 
			
			//  FIELD 2
			new X9SQLField(false, "N", true, "@Length", SqlDbType.Int), 
			
			//  FIELD 3
			new X9SQLField(1, "N", true, "@VariableRecIndicator", SqlDbType.VarChar), 
			
			//  FIELD 4
			new X9SQLField(15, "NB", false, "@MicrofileArchiveSeqNum", SqlDbType.VarChar), 
			
			//  FIELD 5
			new X9SQLField(4, "N", true, "@ImageArchiveSeqNumLength", SqlDbType.Int), 
			
			//  FIELD 6
			new X9SQLField(false, "NB", false, "@ImageArchiveSeqNumIndex", SqlDbType.BigInt), 
			
			//  FIELD 7
			new X9SQLField(false, "HASH", true, "@ImageArchiveSeqNumHash", SqlDbType.VarChar), 
			
			//  FIELD 8
			new X9SQLField(15, "ANS", false, "@Description", SqlDbType.VarChar), 
			
			//  FIELD 9
			new X9SQLField(4, "ANS", false, "@UserField", SqlDbType.VarChar), 
			
			//  FIELD 10
			new X9SQLField(5, "B", true, "@Reserved", SqlDbType.VarChar), 
		};
        /// <summary>
        /// Parse writes slots 2, 6 and 7 itself; every other slot holds text decoded at its field's
        /// width.
        /// </summary>
        private string[] m_arFieldData = new string[11];
        #endregion
        #region Overrides
        public override string RecordTypeString { get { return "34"; } }
        public override string TableName { get { return "_X937_34_ReturnAddendumC"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion

        #region Constructors
        public X937Record34(X937Record34 from) : base((BaseRecord)from) { }
        public X937Record34() { }
        #endregion

        #region Member Variables
        /// <summary>
        /// Raw bytes of the image archive sequence number. Only PopulateFromDB sets them, when it
        /// gets a file stream and a positive stored length; otherwise this stays null.
        /// </summary>
        private byte[] m_arImageArcSeqNumBuf;
        /// <summary>
        /// String form of the buffer, made by ConvertToString. Write emits this string, not the
        /// byte array.
        /// </summary>
        private string m_strImageArcSeqNum;
        #endregion
        #region Public Getters
        public byte[] ImageArchiveSequenceNumberData { get { return m_arImageArcSeqNumBuf; } }
        public string ImageArchiveSequenceNumber { get { return m_strImageArcSeqNum; } }
        #endregion
        #region Individual Fields Getter Properties
        public X9SQLField ReturnItemID { get { return m_arFields[0]; } }
        public X9SQLField RecordType { get { return m_arFields[1]; } }
        public X9SQLField VariableSizeRecordIndicator { get { return (m_arFields[3]); } }
        public X9SQLField MicrofilmArchiveSequenceNumber { get { return (m_arFields[4]); } }
        public X9SQLField LengthOfImageArchiveSequence { get { return (m_arFields[5]); } }
        public X9SQLField ImageArchiveSequenceNumberIndex { get { return (m_arFields[6]); } }
        public X9SQLField ImageArchiveSequenceNumberHash { get { return (m_arFields[7]); } }
        public X9SQLField Description { get { return (m_arFields[8]); } }
        public X9SQLField UserField { get { return (m_arFields[9]); } }
        public X9SQLField Reserved { get { return (m_arFields[10]); } }
        #endregion
        #region Getter Properties
        public override X937RecordType Type { get { return (X937RecordType.X937Record34); } }
        public override int FieldCount { get { return 11; } }
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return null; } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }
        #endregion

        #region Operational Methods
        public override bool Valid(int idx) { return true; }
        /// <summary>
        /// Loads the fixed fields through the base, then uses the offset stored in field 6 and the
        /// length in field 5 to read the variable bytes from fsX937. For example, a length of 20
        /// and an index of 5000 ask GetVariableLengthDataFromFile for 20 bytes at position 5000.
        /// </summary>
        public override bool PopulateFromDB(
            SqlDataReader rdr,
            int nOffsetIndex,
            FileStream fsX937,
            string strDBConn)
        {
            bool bRet = base.PopulateFromDB(rdr, nOffsetIndex, fsX937, strDBConn);
            //
            // Fill in the variable sized data.
            //
            try
            {
                // Without a stream, only the database values are loaded and both variable members
                // keep their previous values.
                if (fsX937 != null)
                {
                    // Both values are read through DisplayFormattedData and converted to int; a
                    // length of zero skips the file read.
                    if (Convert.ToInt32(this.DisplayFormattedData((int)X937Record34Field.LengthOfImageArchiveSequence)) > 0)
                    {
                        m_arImageArcSeqNumBuf = X9File.GetVariableLengthDataFromFile(fsX937,
                                    Convert.ToInt32(this.DisplayFormattedData((int)X937Record34Field.ImageArchiveSequenceNumberIndex)), 
                                    Convert.ToInt32(this.DisplayFormattedData((int)X937Record34Field.LengthOfImageArchiveSequence)));

                        m_strImageArcSeqNum = ConvertToString(m_arImageArcSeqNumBuf);
                    }
                }
            }
            catch(Exception)
            {
                // Conversion or read failures are logged as a warning and swallowed, so processing
                // continues.
                DBLogger logger = new DBLogger("Record 34 Field Format");
                logger.LogWarningMessage(string.Format(
                        "Could not retrieve LengthOfImageArchiveSequence from Record 34. Processing will continue.")); 
            }
            // Reflects only the base load; a failed variable read does not change it.
            return bRet;
        }
        /// <summary>
        /// Writes, in index order, only the fields flagged as X937 fields, so the computed slots
        /// are skipped. The variable sequence number goes immediately after the length field, which
        /// is where Parse expects it.
        /// </summary>
        public override void Write(MyBinaryWriter wrt, ExportOptions o)
        {
            wrt.BeginRecord();

            for (int i = 0; i < this.FieldCount; ++i)
            {
                X9SQLField thisField = m_arFields[i];
                string strData = m_arFieldData[i];

                if (thisField.IsX937Field)
                {
                    thisField.Write(wrt, o, strData);
                    // Matched by label, not by index, so the descriptor's label must stay
                    // @ImageArchiveSeqNumLength.
                    if (thisField.Label == "@ImageArchiveSeqNumLength")
                    {
                        // A length of 0 adds nothing, and nothing extra is written unless
                        // PopulateFromDB has filled the buffer.
                        if (Convert.ToInt32(strData) > 0)
                        {
                            if (null != m_arImageArcSeqNumBuf)
                                wrt.Write(m_strImageArcSeqNum);
                        }
                    }
                }
            }
            wrt.EndRecord();
        }
        /// <summary>
        /// Walks the fields in order and advances nPosition by the width of each field it reads.
        /// Field 6 is forced into the walk by index because the variable-length bytes sit in its
        /// place in the byte stream.
        /// </summary>
        public override void Parse(byte[] buf, int length, Encoding enc)
        {
            int nPosition = 0;
            // We must store this because we use it to as the length value
            // in the database storage proc.
            m_arFieldData[2] = length.ToString(); // getting the actual parsed length.
            for (int i = 0; i < this.FieldCount; ++i)
            {
                int nLen = 0;
                // Recorded for every field, including those skipped below; a skipped field gets
                // the offset of the next field that is read.
                m_arFields[i].StartPositionInFile = RecordStartPosition + nPosition;
                // Entries that are neither X937 fields nor index 6 take no bytes, so nPosition
                // does not move for them.
                if (m_arFields[i].IsX937Field || 6 == i)
                {
                    if (6 == i)//index 6 is the Image Archive Seq Num Index
                    {
                        try
                        {  // Read it into a byte array, it can be binary data.
                            // Slot 5 was decoded earlier in this loop, so the length is known
                            // here. For example, 0020 gives nLen 20: slot 6 gets the offset,
                            // GetVariableLengthHashValue fills field 7 from those 20 bytes, and
                            // Description starts 20 bytes later. A zero or unparsable length
                            // leaves nLen at 0 and slot 6 unchanged, and skips nothing.
                            if ((nLen = Int32.Parse(m_arFieldData[5])) > 0)
                            {
                                // Store the field location ByteOffset.
                                m_arFieldData[i] = m_arFields[i].StartPositionInFile.ToString();
                                // Get the Hash Data
                                this.GetVariableLengthHashValue(7, buf, nLen, nPosition);
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                    else
                    {
                        // Fixed fields are decoded with the caller's encoding at their declared
                        // width.
                        nLen = this.FieldLength(i);
                        m_arFieldData[i] = enc.GetString(buf, nPosition, nLen);
                    }
                
                    nPosition += nLen;
                }
            }
        }
        #endregion
    }//class X937Record34(((BaseRecord)from))




    /// <summary>
    /// Return addendum D. The declared widths after the key add up to 2+2+9+8+15+1+1+1+1+19+21 =
    /// 80. The constructor moves width between the last two fields, putting 15+25 in place of
    /// 19+21, so the total stays 80.
    /// </summary>
    public class X937Record35 : BaseRecord
    {
        #region Member Variables
        /// <summary>
        /// Static and shared by every instance, so the constructor's width overrides reach all
        /// X937Record35 objects.
        /// </summary>
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			//  FIELD 0
			new X9SQLField(false, "N", true, "@ReturnItemID", SqlDbType.BigInt), 
			
			//  FIELD 1
			new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar), 
			
			//  FIELD 2
			new X9SQLField(2, "N", true, "@RetAddendDRecNum", SqlDbType.TinyInt), 
			
			//  FIELD 3
			new X9SQLField(9, "N", false, "@EndorsingRoutingNum", SqlDbType.VarChar), 
			
			//  FIELD 4
			new X9SQLField(8, "N", false, "@EndorsingBankDt", SqlDbType.SmallDateTime), 
			
			//  FIELD 5
			new X9SQLField(15, "NB", false, "@EndorsingSeqNum", SqlDbType.VarChar), 
			
			//  FIELD 6
			new X9SQLField(1, "A", false, "@TruncationIndicator", SqlDbType.VarChar), 
			
			//  FIELD 7
			new X9SQLField(1, "AN", false, "@EndorsingConversionIndicator", SqlDbType.VarChar), 
			
			//  FIELD 8
			new X9SQLField(1, "N", false, "@EndorsingCorrectionIndicator", SqlDbType.VarChar), 
			
			//  FIELD 9
			new X9SQLField(1, "AN", false, "@ReturnReason", SqlDbType.VarChar), 
			
			//  FIELD 10
		new X9SQLField(19, "ANS", false, "@UserField", SqlDbType.VarChar), 

			//  FIELD 11
			new X9SQLField(21, "B", true, "@Reserved", SqlDbType.VarChar), 
		};
        private string[] m_arFieldData = new string[12];
        #endregion

        #region Overrides
        public override string RecordTypeString { get { return "35"; } }
        public override string TableName { get { return "_X937_35_ReturnAddendumD"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion

        #region Constructors
        public X937Record35(X937Record35 from) : base((BaseRecord)from) { }

        //
        // Hidden fields used for processing error handling.
        //
        internal string TempRoutingNum{get;set;}
        /// <summary>
        /// Internal values not in the descriptor table, so they are neither parsed nor saved with
        /// the fields.
        /// </summary>
        internal string TempReturnReason{get;set;}
        /// <summary>
        /// Sets the user and reserved widths to 15 and 25 on the shared descriptors. Every record
        /// 35, including ones built earlier, then sees these widths; the copy constructor does not
        /// repeat the step.
        /// </summary>
        public X937Record35() 
        {
            m_arFields[10].Length_Errata = 15;
            m_arFields[11].Length_Errata = 25;
        }
        #endregion

        #region Getter Properties
        public X9SQLField ReturnItemID { get { return m_arFields[0]; } }
        public X9SQLField RecordType { get { return m_arFields[1]; } }
        public string ReturnAddendumDRecordNumber
        {
            get { return (m_arFieldData[2]); }
            set { m_arFieldData[2] = value; }
        }
        public string EndorsingBankRoutingNumber
        {
            get { return (m_arFieldData[3]); }
            set { m_arFieldData[3] = value; }
        }
        public string EndorsingBankEndorsementDate2
        {
            get { return (m_arFieldData[4]); }
            set { m_arFieldData[4] = value; }
        }
        /// <summary>
        /// Typed view of slot 4. The getter normalizes the text with ToYYYYMMDD before converting
        /// it, and the setter stores the YYYYMMDD form, which EndorsingBankEndorsementDate2 then
        /// returns.
        /// </summary>
        public DateTime EndorsingBankEndorsementDate
        {
            get { return (X9SQLField.ToDateTime(X9SQLField.ToYYYYMMDD(m_arFieldData[4]))); }
            set { m_arFieldData[4] = X9SQLField.ToYYYYMMDD(value); }
        }
        /// <summary>
        /// Write-only raw setter: the text goes in unchecked until PreSave runs FixDates.
        /// </summary>
        public string EndorsingBankEndorsementDateYYYYMMDD
        {
            set { m_arFieldData[4] = value; }
        }
        public string EndorsingBankItemSequenceNumber
        {
            get { return (m_arFieldData[5]); }
            set { m_arFieldData[5] = value; }
        }
        public string TruncationIndicator
        {
            get { return (m_arFieldData[6]); }
            set { m_arFieldData[6] = value; }
        }
        public string EndorsingBankConversionIndicator
        {
            get { return (m_arFieldData[7]); }
            set { m_arFieldData[7] = value; }
        }
        public string EndorsingBankCorrectionIndicator
        {
            get { return (m_arFieldData[8]); }
            set { m_arFieldData[8] = value; }
        }
        public string ReturnReason
        {
            get { return (m_arFieldData[9]); }
            set { m_arFieldData[9] = value; }
        }
        public string UserField
        {
            get { return (m_arFieldData[10]); }
            set { m_arFieldData[10] = value; }
        }
        public string Reserved
        {
            get { return (m_arFieldData[11]); }
            set { m_arFieldData[11] = value; }
        }

        public override X937RecordType Type
        {
            get { return (X937RecordType.X937Record35); }
        }
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return (null); } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }
        #endregion

        #region Operational Methods
        public override bool Valid(int idx) { return true; }

        #endregion

        public override int FieldCount
        {
            get
            {
                return 12;
            }
        }

        /// <summary>
        /// Uses the same ForceYYYYMMDD flags as X937Record32.FixDates and overwrites slot 4 in
        /// place.
        /// </summary>
        public void FixDates()
        {
            EndorsingBankEndorsementDate2 = ForceYYYYMMDD(EndorsingBankEndorsementDate2, true, false);
        }

        /// <summary>
        /// Only the endorsement date is normalized; a failure is rethrown with the record number in
        /// the message.
        /// </summary>
        internal override void PreSave()
        {
            try
            {
                FixDates();
            }
            catch (Exception e)
            {
                throw new Exception("Error in record35 presave.", e);
            }
        }

        public override bool Save()
        {
            return (Save((SqlConnection)null, (SqlTransaction)null));
        }
        /// <summary>
        /// PreSave runs first, so base.Save stores the normalized date.
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            this.PreSave();
            return (base.Save(sqlConn, sqlTrans));
        }
    }//class X937Record35(((BaseRecord)from))
    #endregion
}//namespace MelsaRia.X9SQL.ICL
