/*
 * Holds one cash letter control (type 90) record as an array of strings indexed by the Field enum.
 * A static table of column definitions beside it is used by the base record type for
 * _X937_90_CashLetterControl. Before each save, PreSave rewrites SettlementDate through
 * ForceYYYYMMDD. Save runs PreSave ahead of the base save, so the date reaches its SmallDateTime
 * parameter in that form.
 */
using System;
using System.Linq;
using System.Web;
using System.Security.Cryptography;
using System.Data.SqlClient;
using MelsaRia.Ax9Lib;
using MelsaRia.COTSNet;

namespace MelsaRia.X9SQL.ICL
{
    // Record 90
    public class X937Record90 : BaseRecord
    {
        /// <summary>
        /// Positions here index both m_arFields and m_arFieldData, so the three must stay in the
        /// same order; size (9) is the array length and the FieldCount.
        /// </summary>
        enum Field
        {
            CashLetterID,
            RecordType,
            BundleCount,
            ItemsWithinCashLetterCount,
            CashLetterTotalAmount,
            ImagesWithinCashLetterCount,
            ECEInstitutionName,
            SettlementDate,
            Reserved,
            size
        }

        public override string RecordTypeString { get { return "90"; } }
        public override string TableName { get { return "_X937_90_CashLetterControl"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }

        /// <summary>
        /// Static and shared by every instance. The MaxLen values after CashLetterID add up to 80
        /// (2+6+8+14+9+18+8+15).
        /// </summary>
        private static X9SQLField[] m_arFields = {
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@CLID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 2,
                                LocalName = "Record Type",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.SmallInt,
                                LocalParam = true,
                                MaxLen = 6,
                                LocalName = "@BundleCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 8,
                                LocalName = "@ItemCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Money,
                                LocalParam = true,
                                MaxLen = 14,
                                LocalName = "@TotalAmt",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                MaxLen = 9,
                                LocalName = "@ImageCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 18,
                                LocalName = "@InstitutionName",
                                Type = "A",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.SmallDateTime,
                                MaxLen = 8,
                                LocalName = "@SettlementDate",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 15,
                                LocalName = "@Reserved",
                                Type = "B",
                                IsColumn = true}
                };

        /// <summary>
        /// One string per Field entry, each null until it is filled.
        /// </summary>
        private string[] m_arFieldData = new string[(int)Field.size];

        /// <summary>
        /// Adds nothing to the base copy, because this record keeps no extra state outside its
        /// field array.
        /// </summary>
        public X937Record90(X937Record90 from) : base(from)
        {
        }

        public X937Record90()
        {
        }

        // end exchange fields

        public string CashLetterID { get { return m_arFieldData[(int)Field.CashLetterID]; } }
        /// <summary>
        /// CashLetterID, just above, has no setter; every other field here can be set.
        /// </summary>
        public string RecordType { get { return m_arFieldData[(int)Field.RecordType]; } set { m_arFieldData[(int)Field.RecordType] = value; } }
        public string BundleCount { get { return m_arFieldData[(int)Field.BundleCount]; } set { m_arFieldData[(int)Field.BundleCount] = value; } }
        public string ItemsWithinCashLetterCount { get { return m_arFieldData[(int)Field.ItemsWithinCashLetterCount]; } set { m_arFieldData[(int)Field.ItemsWithinCashLetterCount] = value; } }
        public string CashLetterTotalAmount { get { return m_arFieldData[(int)Field.CashLetterTotalAmount]; } set { m_arFieldData[(int)Field.CashLetterTotalAmount] = value; } }
        public string ImagesWithinCashLetterCount { get { return m_arFieldData[(int)Field.ImagesWithinCashLetterCount]; } set { m_arFieldData[(int)Field.ImagesWithinCashLetterCount] = value; } }
        public string ECEInstitutionName { get { return m_arFieldData[(int)Field.ECEInstitutionName]; } set { m_arFieldData[(int)Field.ECEInstitutionName] = value; } }
        public string SettlementDate { get { return m_arFieldData[(int)Field.SettlementDate]; } set { m_arFieldData[(int)Field.SettlementDate] = value; } }
        public string Reserved { get { return m_arFieldData[(int)Field.Reserved]; } set { m_arFieldData[(int)Field.Reserved] = value; } }

        public override X937RecordType Type { get { return X937RecordType.X937Record90; } }

        // class accessors
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        /// <summary>
        /// This record has no extra parameters, so both MiscParams and MiscData return null.
        /// </summary>
        internal override X9SQLField[] MiscParams { get { return null; } }
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }

        // U: valid all fields have been retrieved from string buffer
        public override bool Valid(int idx)
        {
            // Reports every index as valid.
            return true;
        }

        public override int FieldCount
        {
            get
            {
                // Returns 9, the number of Field entries before size.
                return (int)Field.size;
            }
        }

        internal override void PreSave()
        {
            // YYYYMMDD
            try
            {
                // ForceYYYYMMDD is called with both flags false, and its result replaces the
                // stored text.
                SettlementDate = ForceYYYYMMDD(SettlementDate, false, false);
            }
            catch (Exception e)
            {
                // Any failure is rethrown with the record type named in the message, keeping the
                // original exception as the inner exception.
                throw new Exception("Error in record90 presave.", e);
            }
        }

        public override bool Save()
        {
            // Delegates with no connection or transaction, so PreSave still runs in the overload
            // below.
            return Save(null, null);
        }

        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // The date must be normalised before base.Save reads the field array.
            PreSave();

            return base.Save(sqlConn, sqlTrans);
        }
    }
}
