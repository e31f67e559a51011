/*
 * Holds one file control (type 99) record as an array of strings indexed by the Field enum. A
 * static table of column definitions beside it is used by the base record type for
 * _X937_99_FileControl. The record keeps no extra parameters, overrides neither PreSave nor Save,
 * and reports every field valid.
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
    // Record 99
    public class X937Record99 : BaseRecord
    {
        /// <summary>
        /// Positions here index both m_arFields and m_arFieldData, so the three must stay in the
        /// same order; size (9) is the array length and the FieldCount.
        /// </summary>
        enum Field
        {
            FileID,
            RecordType,
            CashLetterCount,
            TotalRecordCount,
            TotalItemCount,
            FileTotalAmount,
            ImmediateOriginContactName,
            ImmediateOriginContactPhoneNumber,
            Reserved,
            size
        }

        public override string RecordTypeString { get { return "99"; } }
        public override string TableName { get { return "_X937_99_FileControl"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }

        /// <summary>
        /// Static and shared by every instance. The MaxLen values after FileID add up to 80
        /// (2+6+8+8+16+14+10+16).
        /// </summary>
        private static X9SQLField[] m_arFields = {
                new X9SQLField{ MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@FileID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 2,
                                LocalName = "Record Type",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 6,
                                LocalName = "@CashLetterCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 8,
                                LocalName = "@TotalRecordCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 8,
                                LocalName = "@TotalItemCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Money,
                                LocalParam = true,
                                MaxLen = 16,
                                LocalName = "@FileTotalAmt",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 14,
                                LocalName = "@OriginContactName",
                                Type = "ANS",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 10,
                                LocalName = "@OriginContactPhone",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 16,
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
        public X937Record99(X937Record99 from) : base(from)
        {
        }

        public X937Record99()
        {
        }

        // class accessors
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        /// <summary>
        /// This record has no extra parameters, so both MiscParams and MiscData return null.
        /// </summary>
        internal override X9SQLField[] MiscParams { get { return null; } }
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }

        // end exchange fields
        public string FileID { get { return m_arFieldData[(int)Field.FileID]; } }
        /// <summary>
        /// FileID, just above, has no setter; every other field here can be set.
        /// </summary>
        public string RecordType { get { return m_arFieldData[(int)Field.RecordType]; } set { m_arFieldData[(int)Field.RecordType] = value; } }
        public string CashLetterCount { get { return m_arFieldData[(int)Field.CashLetterCount]; } set { m_arFieldData[(int)Field.CashLetterCount] = value; } }
        public string TotalRecordCount { get { return m_arFieldData[(int)Field.TotalRecordCount]; } set { m_arFieldData[(int)Field.TotalRecordCount] = value; } }
        public string TotalItemCount { get { return m_arFieldData[(int)Field.TotalItemCount]; } set { m_arFieldData[(int)Field.TotalItemCount] = value; } }
        public string FileTotalAmount { get { return m_arFieldData[(int)Field.FileTotalAmount]; } set { m_arFieldData[(int)Field.FileTotalAmount] = value; } }
        public string ImmediateOriginContactName { get { return m_arFieldData[(int)Field.ImmediateOriginContactName]; } set { m_arFieldData[(int)Field.ImmediateOriginContactName] = value; } }
        public string ImmediateOriginContactPhoneNumber { get { return m_arFieldData[(int)Field.ImmediateOriginContactPhoneNumber]; } set { m_arFieldData[(int)Field.ImmediateOriginContactPhoneNumber] = value; } }
        public string Reserved { get { return m_arFieldData[(int)Field.Reserved]; } set { m_arFieldData[(int)Field.Reserved] = value; } }

        public override X937RecordType Type { get { return X937RecordType.X937Record99; } }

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
    }
}
