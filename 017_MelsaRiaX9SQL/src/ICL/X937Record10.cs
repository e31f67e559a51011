/*
 * Holds one cash letter record as a 17-slot string array paired by position with a static table of
 * field definitions, and exposes both to BaseRecord through the Fields and FieldData overrides.
 * Slot 0 holds a BigInt key that is not part of the file layout and has only a getter. Slots 1 to
 * 16 are the record's file fields, reached through properties. Saving calls PreSave to pass the
 * two date fields through ForceYYYYMMDD, then hands off to BaseRecord.Save.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.ICL
{
    // Concatenate Cash Letter Records
    public class X937Record10 : BaseRecord
    {
        public override string RecordTypeString
        {
            get
            {
                return "10";
            }
        }

        public override string TableName
        {
            get
            {
                return "_X937_10_CashLetter";
            }
        }

        public override string TableID
        {
            get
            {
                return "CLID";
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
        /// Each slot index equals its entry index in m_arFields. The 17 slots here, the 17 table
        /// entries and FieldCount must stay equal.
        /// </summary>
        private string[] m_arFieldData = new string[17];
        /// <summary>
        /// Entry 0 is built with false, so its Length is -1 and it formats to an empty string.
        /// Entries 1 to 16 add up to 80 characters (2+2+9+9+8+8+4+1+1+8+14+10+1+1+1+1). The array
        /// is static and shared by all instances.
        /// </summary>
        private static X9SQLField[] m_arFields = 
        {                                               //DB   DEF
            new X9SQLField(false, "N",       true, "@FileID", SqlDbType.BigInt),            // 0
            new X9SQLField(2,    "N",       true, "Record Type", SqlDbType.VarChar),       // 1
            new X9SQLField(2,    "N",       true, "@CollectionTypeIndicator", SqlDbType.VarChar), // 2
            new X9SQLField(9,    "N",       true, "@DestRoutingNum", SqlDbType.VarChar),       // 3
            new X9SQLField(9,    "N",       true, "@ECERoutingNum", SqlDbType.VarChar),        // 4
            new X9SQLField(8,    "N",       true, "@BusinessDt", SqlDbType.SmallDateTime),     // 5
            new X9SQLField(8,    "N",       true, "@CreationDttm", SqlDbType.SmallDateTime),   // 6
            new X9SQLField(4,    "N",       true, "@CreationTime", SqlDbType.Int),             // 7
            new X9SQLField(1,    "A",       true, "@RecordTypeIndicator", SqlDbType.VarChar),  // 8
            new X9SQLField(1,    "AN",      false,"@DocTypIndicator", SqlDbType.VarChar),      // 9
            new X9SQLField(8,    "AN",      false,"@CashLetterID", SqlDbType.VarChar),         // 10
            new X9SQLField(14,   "ANS",     false,"@ContactName", SqlDbType.VarChar),          // 11
            new X9SQLField(10,   "N",       false,"@ContactPhoneNum", SqlDbType.VarChar),      // 12
            new X9SQLField(1,    "AN",      false,"@FedWorkType", SqlDbType.VarChar),          // 13
            new X9SQLField(1,    "A",       false,"@ReturnsIndicator", SqlDbType.VarChar),     // 14
            new X9SQLField(1,    "ANS",     false,"@UserField", SqlDbType.VarChar),            // 15
            new X9SQLField(1,    "B",       true, "@Reserved", SqlDbType.VarChar),             // 16
        };

        // copy ctor
        public X937Record10(X937Record10 from) : base(from)
        {
        }

        /// <summary>
        /// Starts with all 17 slots null. Slot 0 has no setter in this class.
        /// </summary>
        public X937Record10()
        {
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

        public string FileID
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

        public string CashLetterBusinessDate
        {
            get { return m_arFieldData[5]; }
            set { m_arFieldData[5] = value; }
        }

        public string CashLetterCreationDate
        {
            get { return m_arFieldData[6]; }
            set { m_arFieldData[6] = value; }
        }

        public string CashLetterCreationTime
        {
            get { return m_arFieldData[7]; }
            set { m_arFieldData[7] = value; }
        }

        public string CashLetterRecordTypeIndicator
        {
            get { return m_arFieldData[8]; }
            set { m_arFieldData[8] = value; }
        }

        public string CashLetterDocumentationTypeIndicator
        {
            get { return m_arFieldData[9]; }
            set { m_arFieldData[9] = value; }
        }

        public string CashLetterID
        {
            get { return m_arFieldData[10]; }
            set { m_arFieldData[10] = value; }
        }

        public string OriginatorContactName
        {
            get { return m_arFieldData[11]; }
            set { m_arFieldData[11] = value; }
        }

        /// <summary>
        /// This is an optional 'N' field of 10 bytes. When formatted, an empty value becomes ten
        /// spaces, while "1234567" becomes "0001234567".
        /// </summary>
        public string OriginatorContactPhoneNumber
        {
            get { return m_arFieldData[12]; }
            set { m_arFieldData[12] = value; }
        }

        public string FedWorkType
        {
            get { return m_arFieldData[13]; }
            set { m_arFieldData[13] = value; }
        }

        /// <summary>
        /// UserField maps to slot 15 and ReturnsIndicator to slot 14. This follows the table, not
        /// the order in which the properties are declared.
        /// </summary>
        public string UserField
        {
            get { return m_arFieldData[15]; }
            set { m_arFieldData[15] = value; }
        }

        public string ReturnsIndicator
        {
            get { return m_arFieldData[14]; }
            set { m_arFieldData[14] = value; }
        }

        /// <summary>
        /// A 1-byte 'B' entry, so an empty or null value formats as a single space.
        /// </summary>
        public string Reserved
        {
            get { return m_arFieldData[16]; }
            set { m_arFieldData[16] = value; }
        }

        public override X937RecordType Type
        {
            get
            {
                return X937RecordType.X937Record10;
            }
        }

        /// <summary>
        /// Accepts every index; no per-field check is made.
        /// </summary>
        public override bool Valid(int idx)
        {
            return true;
        }

        public override int FieldCount
        {
            get
            {
                return 17;
            }
        }

        public override bool Save()
        {
            return Save(null, null);
        }

        /// <summary>
        /// PreSave runs first so that both dates are already replaced in FieldData when
        /// BaseRecord.Save is called.
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        internal override void PreSave()
        {
            // Each date is read, passed through ForceYYYYMMDD and written back to its own slot, 5
            // and then 6.
            CashLetterBusinessDate = ForceYYYYMMDD(CashLetterBusinessDate, false, true);
            CashLetterCreationDate = ForceYYYYMMDD(CashLetterCreationDate, false, true);
        }

    }
}
