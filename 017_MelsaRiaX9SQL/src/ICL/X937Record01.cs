/*
 * Holds one file-level record as a 28-slot string array whose positions line up with a static,
 * shared table of field definitions, and gives both to BaseRecord through the Fields and FieldData
 * overrides. The main constructor fills the slots that come from the caller rather than from the
 * record's own content: name, URL, hash, and text forms of the encoding and byte-order enums.
 * Properties read and write single slots by index. Saving runs PreSave first, which stores the
 * channel and reshapes the creation date, then passes the connection and transaction to
 * BaseRecord.Save.
 */
namespace MelsaRia.X9SQL.ICL
{
    using System;
    using System.Data;
    using System.Data.SqlClient;

    public class X937Record01 : BaseRecord
    {
        /// <summary>
        /// These enums sit beside the text copies in slots 2 and 3. The FileEncoding and
        /// ByteOrderType setters change only the enums, not the strings that the Encoding and
        /// Endian properties return.
        /// </summary>
        private FileEncodingType m_eFileEncoding;
        private ByteOrderType m_eByteOrderType;

        public override string RecordTypeString
        {
            get
            {
                return "01";
            }
        }

        public override string TableName
        {
            get
            {
                return "_X937_01_File";
            }
        }

        public override string TableID
        {
            get
            {
                return "FileID";
            }
        }

        public override bool AllowLateParse
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// One string per entry in m_arFields, matched by position, so slot 8 holds the value that
        /// entry 8 describes. The array length, the table length and FieldCount are all 28 and must
        /// change together when a field is added.
        /// </summary>
        private string[] m_arFieldData = new string[28];
        /// <summary>
        /// Entries built with false as the first argument have Length -1 and format to an empty
        /// string, so they add nothing to the file text. The entries built with a byte count,
        /// Record Type through CompanionDocIndicator, add up to 80 characters
        /// (2+2+1+9+9+8+4+1+18+18+1+2+4+1). The array is static, so every instance shares these
        /// objects.
        /// </summary>
        private static X9SQLField[] m_arFields = 
        {                                      //DB   DEF
            new X9SQLField(false, "A",    true, "@FileName", SqlDbType.VarChar),               // 0
            new X9SQLField(false, "A",    true, "@FileURL", SqlDbType.VarChar),                // 1
            new X9SQLField(false, "A",    true, "@Encoding", SqlDbType.VarChar),               // 2
            new X9SQLField(false, "A",    true, "@Endian", SqlDbType.VarChar),                 // 3
            new X9SQLField(false, "N",    true, "LoadDateTime", SqlDbType.SmallDateTime),      // 4
            new X9SQLField(    2, "N",    true, "Record Type", SqlDbType.VarChar),             // 5
            new X9SQLField(    2, "N",    true, "@StandardLevel", SqlDbType.VarChar),          // 6
            new X9SQLField(    1, "A",    true, "@TestFileIndicator", SqlDbType.VarChar),      // 7
            new X9SQLField(    9, "N",    true, "@DestRoutingNum", SqlDbType.VarChar),         // 8
            new X9SQLField(    9, "N",    true, "@OriginRoutingNum", SqlDbType.VarChar),       // 9
            new X9SQLField(    8, "N",    true, "@FileCreationDt", SqlDbType.SmallDateTime),   // 10
            new X9SQLField(    4, "N",    true, "@FileCreationTime", SqlDbType.Int),           // 11
            new X9SQLField(    1, "A",    true, "@ResendIndicator", SqlDbType.VarChar),        // 12
            new X9SQLField(    18,"A",    false,"@DestName", SqlDbType.VarChar),               // 13
            new X9SQLField(    18,"A",    false,"@OriginName", SqlDbType.VarChar),             // 14
            new X9SQLField(    1, "AN",   false,"@FileIDModify", SqlDbType.VarChar),           // 15
            new X9SQLField(    2, "A",    false,"@CountryCode", SqlDbType.VarChar),            // 16
            new X9SQLField(    4, "ANS-RIGHT",   false,"@UserField", SqlDbType.VarChar),      // 17
            new X9SQLField(    1, "AN",   false,"@CompanionDocIndicator", SqlDbType.VarChar), // 18
            new X9SQLField(false, "HASH",    true, "@FileHash", SqlDbType.VarChar),           // 19
            new X9SQLField(false, "N",    true, "@VendorIdentifier", SqlDbType.VarChar),      // 20
            new X9SQLField(false, "N",    true, "@IsIncoming", SqlDbType.Bit),                // 21
            new X9SQLField(false, "N",    true, "@ChannelID", SqlDbType.Int),                 // 22
            new X9SQLField(false, "N",    true, "@FileReleased", SqlDbType.Bit),              // 23
            new X9SQLField(false, "N",    true, "@FileReleaseUserID", SqlDbType.Int),         // 24
            new X9SQLField(false, "N",    true, "@FileReleaseDateTime", SqlDbType.DateTime),  // 25
            new X9SQLField(false, "N",    true, "@FileRef", SqlDbType.BigInt),                // 26
            new X9SQLField(false, "N",    true, "@FileSize", SqlDbType.BigInt),               // 27
        };

        private string m_strFileName = "";
        private string m_strFileURL = "";

        // copy ctor
        public X937Record01(X937Record01 from) : base(from)
        {
        }

        /// <summary>
        /// Only slots 0 to 3, 19 and 21 are assigned here. The other slots stay null until they are
        /// set through the properties or by PreSave.
        /// </summary>
        public X937Record01(string strFileName, string strFileURL,
                         FileEncodingType eEncoding,
                         ByteOrderType eByteOrder, string strFileHash)
        {
            m_strFileName = strFileName;
            m_strFileURL = strFileURL;
            m_eFileEncoding = eEncoding;
            m_eByteOrderType = eByteOrder;

            m_arFieldData[0] = strFileName;
            m_arFieldData[1] = strFileURL;
            m_arFieldData[19] = strFileHash;

            // Any encoding other than EBCDIC is stored as "ASCII", and any byte order other than
            // Intel as "Motorola", so a new enum value would get the default text.
            string strBuf = "ASCII";
            if (m_eFileEncoding == FileEncodingType.EBCDIC)
            {
                strBuf = "EBCDIC";
            }
            m_arFieldData[2] = strBuf;

            strBuf = "Motorola";
            if (m_eByteOrderType == ByteOrderType.Intel)
            {
                strBuf = "Intel";
            }
            m_arFieldData[3] = strBuf;

            // m_arFields is static, so this clears IsDateOnly on the shared LoadDateTime entry for
            // every X937Record01, including ones built before this call. With it off,
            // PopulateFromDB keeps the reader's full date-and-time text instead of reducing it to
            // YYYYMMDD.
            m_arFields[4].IsDateOnly = false;
            // Stores "1" in slot 21, the Bit column labelled @IsIncoming.
            IsIncoming = "1";
        }

        internal override X9SQLField[] Fields
        {
            get
            {
                return m_arFields;
            }
        }

        /// <summary>
        /// Both Misc members return null for this record, so it carries only the fields listed in
        /// m_arFields.
        /// </summary>
        internal override X9SQLField[] MiscParams
        {
            get
            {
                return null;
            }
        }

        internal override string[] FieldData
        {
            get
            {
                return m_arFieldData;
            }
        }

        internal override string[] MiscData
        {
            get
            {
                return null;
            }
        }

        public FileEncodingType FileEncoding
        {
            get { return m_eFileEncoding; }
            set { m_eFileEncoding = value; }
        }

        public ByteOrderType ByteOrderType
        {
            get { return m_eByteOrderType; }
            set { m_eByteOrderType = value; }
        }

        /// <summary>
        /// This and the other getter-only properties have no setter. Of their slots, the
        /// constructor fills 0 to 3 and 19, and nothing in this class writes slot 4 or slots 23 to
        /// 25.
        /// </summary>
        public string FileHash
        {
            get { return m_arFieldData[19]; }
        }

        public string FileName
        {
            get { return m_arFieldData[0]; }
        }

        public string FileURL
        {
            get { return m_arFieldData[1]; }
        }

        public string Encoding
        {
            get { return m_arFieldData[2]; }
        }

        public string Endian
        {
            get { return m_arFieldData[3]; }
        }

        public string LoadDateTime
        {
            get { return m_arFieldData[4]; }
        }

        public string RecordType
        {
            get { return m_arFieldData[5]; }
            set { m_arFieldData[5] = value; }
        }

        public string StandardLevel
        {
            get { return m_arFieldData[6]; }
            set { m_arFieldData[6] = value; }
        }

        public string TestFileIndicator
        {
            get { return m_arFieldData[7]; }
            set { m_arFieldData[7] = value; }
        }

        public string ImmediateDestinationRoutingNumber
        {
            get { return m_arFieldData[8]; }
            set { m_arFieldData[8] = value; }
        }

        public string ImmediateOriginRoutingNumber
        {
            get { return m_arFieldData[9]; }
            set { m_arFieldData[9] = value; }
        }

        public string FileCreationDate
        {
            get { return m_arFieldData[10]; }
            set { m_arFieldData[10] = value; }
        }

        public string FileCreationTime
        {
            get { return m_arFieldData[11]; }
            set { m_arFieldData[11] = value; }
        }

        public string ResendIndicator
        {
            get { return m_arFieldData[12]; }
            set { m_arFieldData[12] = value; }
        }

        public string ImmediateDestinationName
        {
            get { return m_arFieldData[13]; }
            set { m_arFieldData[13] = value; }
        }

        public string ImmediateOriginName
        {
            get { return m_arFieldData[14]; }
            set { m_arFieldData[14] = value; }
        }

        public string FileIDModifier
        {
            get { return m_arFieldData[15]; }
            set { m_arFieldData[15] = value; }
        }

        public string CountryCode
        {
            get { return m_arFieldData[16]; }
            set { m_arFieldData[16] = value; }
        }

        public string UserField
        {
            get { return m_arFieldData[17]; }
            set { m_arFieldData[17] = value; }
        }

        public string CompanionDocIndicator
        {
            get { return m_arFieldData[18]; }
            set { m_arFieldData[18] = value; }
        }

        public string VendorIdentifier
        {
            get { return m_arFieldData[20]; }
            set { m_arFieldData[20] = value; }
        }

        public string IsIncoming
        {
            get { return m_arFieldData[21]; }
            set { m_arFieldData[21] = value; }
        }

        public string FileReleased
        {
            get { return m_arFieldData[23]; }
        }

        public string FileReleaseUserID
        {
            get { return m_arFieldData[24]; }
        }

        public string FileReleaseDateTime
        {
            get { return m_arFieldData[25]; }
        }

        public string FileRef
        {
            get { return m_arFieldData[26]; }
            set { m_arFieldData[26] = value; }
        }

        public string FileSize
        {
            get { return m_arFieldData[27]; }
            set { m_arFieldData[27] = value; }
        }

        // implementation
        public override X937RecordType Type
        {
            get
            {
                return X937RecordType.X937Record01;
            }
        }

        /// <summary>
        /// Accepts every index, so this record does no per-field check.
        /// </summary>
        public override bool Valid(int idx)
        {
            return true;
        }

        public override int FieldCount
        {
            get
            {
                return 28;
            }
        }

        /// <summary>
        /// Passes a null connection and transaction, which leaves their handling to the
        /// two-argument overload and BaseRecord.
        /// </summary>
        public override bool Save()
        {
            return Save(null, null);
        }

        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // PreSave runs first so that slot 22 and the reshaped creation date are already in
            // FieldData when BaseRecord.Save is called.
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        internal override void PreSave()
        {
            // Slot 22 has no property of its own and is written only here, as the text of
            // ChannelID for the Int column.
            m_arFieldData[22] = ChannelID.ToString();
            // The result of ForceYYYYMMDD replaces slot 10 through the FileCreationDate setter.
            FileCreationDate = ForceYYYYMMDD(FileCreationDate, false, true);
        }

    }
}
