// X9SQL.ICL.X937Record28 (A data representation of an X9 record type 28)
using System;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
using System.Linq;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// Holds a type 28 record as 13 string slots in m_arFieldData, each matched by index to the
    /// descriptor at the same position in the static m_arFields table; every property below reads
    /// or writes a fixed slot, so inserting or reordering entries in either array shifts every
    /// mapping.
    /// </summary>
    public class X937Record28 : BaseRecord
    {

        #region overrides

        public override string RecordTypeString
        {
            get { return "28"; }
        }

        public override string TableName
        {
            get { return "_X937_28_AddendumC"; }
        }

        public override string TableID
        {
            get { return "AddendCID"; }
        }

        public override bool AllowLateParse
        {
            get { return false; }
        }

        /// <summary>
        /// Sized to 13 to match FieldCount and the 13 entries of m_arFields; the base class reaches
        /// these values only through the FieldData override.
        /// </summary>
        private string[] m_arFieldData = new string[13];

        public X937Record28(X937Record28 from)
            : base(from)
        {
        }

        public X937Record28()
        {
            // Writes "False" (bool.ToString) into slot 11, so a freshly built record has a value
            // for the @IsInternal bit before anything is parsed or saved.
            IsInternal = false;
        }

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

        #region Result Positions

        /// <summary>
        /// Unlike the other properties, ItemID and RecordType return the shared field descriptors
        /// from m_arFields, not this record's data.
        /// </summary>
        public X9SQLField ItemID
        {
            get { return m_arFields[0]; }
        }

        public X9SQLField RecordType
        {
            get { return m_arFields[1]; }
        }

        #endregion

        public string CheckDetailAddendumCRecordNumber
        {
            get { return m_arFieldData[2]; }
            set { m_arFieldData[2] = value; }
        }

        public string EndorsingBankRoutingNumber
        {
            get { return m_arFieldData[3]; }
            set { m_arFieldData[3] = value; }
        }

        public DateTime EndorsingBankEndorsementDate
        {
            // EndorsingBankEndorsementDate, EndorsingBankEndorsementDate2 and
            // EndorsingBankEndorsementDateYYYYMMDD all share slot 4, so setting any one of them
            // changes what the other two return; this typed view converts the stored text on every
            // read.
            get { return X9SQLField.ToDateTime(X9SQLField.ToYYYYMMDD(m_arFieldData[4])); }
            set { m_arFieldData[4] = X9SQLField.ToYYYYMMDD(value); }
        }

        public string EndorsingBankEndorsementDate2
        {
            get { return m_arFieldData[4]; }
            set { m_arFieldData[4] = value; }
        }

        public string EndorsingBankEndorsementDateYYYYMMDD
        {
            get { return m_arFieldData[4]; }
            set { m_arFieldData[4] = value; }
        }

        public string EndorsingBankItemSequenceNumber
        {
            get { return m_arFieldData[5]; }
            set { m_arFieldData[5] = value; }
        }

        public string TruncationIndicator
        {
            get { return m_arFieldData[6]; }
            set { m_arFieldData[6] = value; }
        }

        public string EndorsingBankConversionIndicator
        {
            get { return m_arFieldData[7]; }
            set { m_arFieldData[7] = value; }
        }

        public string EndorsingBankCorrectionIndicator
        {
            get { return m_arFieldData[8]; }
            set { m_arFieldData[8] = value; }
        }

        public string ReturnReason
        {
            get { return m_arFieldData[9]; }
            set { m_arFieldData[9] = value; }
        }

        public string UserField
        {
            get { return m_arFieldData[10]; }
            set { m_arFieldData[10] = value; }
        }

        /// <summary>
        /// Reserved is slot 12, the last one; slot 11 between UserField and Reserved belongs to
        /// IsInternal.
        /// </summary>
        public string Reserved
        {
            get { return m_arFieldData[12]; }
            set { m_arFieldData[12] = value; }
        }

        /// <summary>
        /// This is an X9SQL variable controls inter-institutional addendum copying
        /// </summary>
        public bool IsInternal
        {
            // Convert.ToBoolean on a string accepts "True" or "False" in any case and returns
            // false for null, but throws FormatException for other text, such as a raw "1" or "0"
            // in slot 11.
            get { return Convert.ToBoolean(m_arFieldData[11]); }
            set { m_arFieldData[11] = value.ToString(); }
        }

        public override X937RecordType Type
        {
            get { return X937RecordType.X937Record28; }
        }

        /// <summary>
        /// Every field index is reported valid; this type does no per-field checking here.
        /// </summary>
        public override bool Valid(int idx)
        {
            return true;
        }

        /// <summary>
        /// Must equal the length of m_arFieldData and m_arFields, which is 13.
        /// </summary>
        public override int FieldCount
        {
            get { return 13; }
        }

        #endregion overrides

        public override void Write(MyBinaryWriter wrt, ExportOptions o)
        {
            // Blanks slot 12 before base.Write, so whatever text parsing put in Reserved is
            // replaced by an empty string on export; this changes the record itself, not just the
            // written output.
            Reserved = "";
            base.Write(wrt, o);
        }


        /// <summary>
        /// Current prefab the field - this is called after Parse is called, this done so that if a specific processing Changers to the
        /// parameters must be done, this is the place to do that.
        /// </summary>
        internal override void PreSave()
        {
            try
            {
                // Normalizes the shared date slot 4 in place; any failure is rethrown with a
                // record-specific message and the original exception kept as the inner exception.
                EndorsingBankEndorsementDate2 = ForceYYYYMMDD(EndorsingBankEndorsementDate2, true, false);
            }
            catch (Exception ex)
            {
                throw new Exception("Error in record28 presave.", ex);
            }
        }

        /// <summary>
        /// This function saves the current record to the database using the internal sql connection
        /// </summary>
        public override bool Save()
        {
            return Save(null, null);
        }

        /// <summary>
        /// This function will save the current record, using the prefab routines and the sqlServer supplied, otherwise defaults
        /// to the X9Sql.sqlServer object
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // PreSave runs on every save path, including the parameterless Save, which passes a
            // null connection and transaction.
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        private static X9SQLField[] m_arFields = new X9SQLField[]
        {
            //           C    Class          "Peren/Temp/Param"    Field Name        Field Type
            new X9SQLField(false, "N", true, "@ItemID", SqlDbType.BigInt),
            new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar),
            new X9SQLField(2, "N", true, "@AddendRecordNum", SqlDbType.TinyInt),
            new X9SQLField(9, "N", false, "@EndorsingRoutingNum", SqlDbType.VarChar),
            new X9SQLField(8, "N", false, "@EndorsingBankDt", SqlDbType.SmallDateTime),
            new X9SQLField(15, "NB-CONFIG", false, "@EndorsingSeqNum", SqlDbType.VarChar),
            new X9SQLField(1, "A", false, "@TruncationIndicator", SqlDbType.VarChar),
            new X9SQLField(1, "AN", false, "@EndorsingConversionIndicator", SqlDbType.VarChar),
            new X9SQLField(1, "N", false, "@EndorsingCorrectionIndicator", SqlDbType.VarChar),
            new X9SQLField(1, "AN", false, "@ReturnReason", SqlDbType.VarChar),
            new X9SQLField(15, "ANS", false, "@UserField", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@IsInternal", SqlDbType.Bit),
            new X9SQLField(25, "B", true, "@Reserved", SqlDbType.VarChar)
        };

    }
}
