/*
 * Holds one bundle record: a 13-slot string array matched by position to a static table of field
 * definitions, handed to BaseRecord through Fields and FieldData. Slot 0 is a BigInt key outside
 * the file layout; CashLetterID reads it and it has no setter. The remaining slots carry the
 * record's file fields. Save first runs PreSave, which passes both bundle dates through
 * ForceYYYYMMDD, then calls BaseRecord.Save.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.ICL
{
    // Concatenate Bundle Records
    public class X937Record20 : BaseRecord
    {
        public override string RecordTypeString
        {
            get
            {
                return "20";
            }
        }

        public override string TableName
        {
            get
            {
                return "_X937_20_Bundle";
            }
        }

        public override string TableID
        {
            get
            {
                return "BundleID";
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
        /// The length of this array, the number of entries in m_arFields and the FieldCount value
        /// are all 13 and must change together.
        /// </summary>
        private string[] m_arFieldData = new string[13];
        /// <summary>
        /// Entry 0 has Length -1 and formats to nothing. Entries 1 to 12 add up to 80 characters
        /// (2+2+9+9+8+8+10+4+2+9+5+12). The array is static and shared by every instance.
        /// </summary>
        private static X9SQLField[] m_arFields = {               //DB   DEF
			new X9SQLField(false,"N", 	 true,	"@CLID", SqlDbType.BigInt), 					// 0
			new X9SQLField(2,	"N", 	 true, 	"Record Type", SqlDbType.VarChar), 				// 1
			new X9SQLField(2,	"N", 	 true, 	"@CollectionTypeIndicator", SqlDbType.VarChar), 	// 2
			new X9SQLField(9,	"N", 	 true, 	"@DestRoutingNum", SqlDbType.VarChar),			// 3
			new X9SQLField(9,	"N", 	 true, 	"@InstRoutingNum", SqlDbType.VarChar),			// 4
			new X9SQLField(8,"N", 	 true, 	"@BusinessDt", SqlDbType.SmallDateTime),			// 5
			new X9SQLField(8,"N", 	 true, 	"@CreationDt", SqlDbType.SmallDateTime),			// 6
			new X9SQLField(10,	"AN",	 false,	"@X937BundleID", SqlDbType.VarChar),				// 7
			new X9SQLField(4,	"NB", 	 false,	"@SequenceNum", SqlDbType.VarChar),				// 8
			new X9SQLField(2,	"AN", 	 false,	"@CycleNum", SqlDbType.VarChar),					// 9
			new X9SQLField(9,	"N", 	 false,	"@ReturnRoutingNum", SqlDbType.VarChar),			// 10
			new X9SQLField(5,	"ANS", 	 false,	"@UserField", SqlDbType.VarChar),					// 11
           	new X9SQLField(12,"B", 	 true, 	"@Reserved", SqlDbType.VarChar), 					// 12
        };

        // copy ctor
        public X937Record20(X937Record20 from) : base(from)
        {
        }

        public X937Record20()
        {
        }

        public string CashLetterID
        {
            get { return m_arFieldData[0]; }
        }

        public string RecordType
        {
            get { return m_arFieldData[1]; }
            set { m_arFieldData[1] = value; }
        }

        public string CollectionTypeIndicator
        {
            get { return m_arFieldData[2]; }
            set { m_arFieldData[2] = value; }
        }

        public string DestinationRoutingNumber
        {
            get { return m_arFieldData[3]; }
            set { m_arFieldData[3] = value; }
        }

        public string ECEInstitutionRoutingNumber
        {
            get { return m_arFieldData[4]; }
            set { m_arFieldData[4] = value; }
        }

        public string BundleBusinessDate
        {
            get { return m_arFieldData[5]; }
            set { m_arFieldData[5] = value; }
        }

        public string BundleCreationDate
        {
            get { return m_arFieldData[6]; }
            set { m_arFieldData[6] = value; }
        }

        public string BundleID
        {
            get { return m_arFieldData[7]; }
            set { m_arFieldData[7] = value; }
        }

        /// <summary>
        /// Slot 8 uses the 'NB' type: the value is trimmed and then padded on the right with spaces
        /// to 4 characters, so " 7 " becomes "7   ".
        /// </summary>
        public string BundleSequenceNumber
        {
            get { return m_arFieldData[8]; }
            set { m_arFieldData[8] = value; }
        }

        public string CycleNumber
        {
            get { return m_arFieldData[9]; }
            set { m_arFieldData[9] = value; }
        }

        public string ReturnLocationRoutingNumber
        {
            get { return m_arFieldData[10]; }
            set { m_arFieldData[10] = value; }
        }

        public string UserField
        {
            get { return m_arFieldData[11]; }
            set { m_arFieldData[11] = value; }
        }

        /// <summary>
        /// A twelve-byte 'B' entry, so an empty value formats as twelve spaces.
        /// </summary>
        public string Reserved
        {
            get { return m_arFieldData[12]; }
            set { m_arFieldData[12] = value; }
        }
		
        public override X937RecordType Type
        {
            get
            {
                return X937RecordType.X937Record20;
            }
        }
        internal override X9SQLField[] Fields
        {
            get
            {
                return m_arFields;
            }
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

        public override bool Valid(int idx)
        {
            return true;
        }
		
        public override int FieldCount
        {
            get
            {
                return 13;
            }
        }

        // base overrides for save
        public override bool Save()
        {
            return Save(null, null);
        }

        /// <summary>
        /// PreSave must come before base.Save so that the reshaped dates are in FieldData when the
        /// base save runs.
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        internal override void PreSave()
        {
            // The business date (slot 5) and the creation date (slot 6) are each replaced by the
            // result of ForceYYYYMMDD.
            BundleBusinessDate = ForceYYYYMMDD(BundleBusinessDate, false, true);
            BundleCreationDate = ForceYYYYMMDD(BundleCreationDate, false, true);
        }

    }
}
