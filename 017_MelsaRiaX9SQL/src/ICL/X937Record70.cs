/*
 * Holds one bundle control (type 70) record as an array of strings indexed by the Field enum. A
 * static table of column definitions beside it is used by the base record type for
 * _X937_70_BundleControl. The record has no extra parameters, an empty table ID and no save-time
 * preparation of its own. Default builds a blank placeholder record of this type.
 */
using System;
using System.Linq;
using System.Web;
using System.Security.Cryptography;
using System.Text;
using System.Data.SqlClient;
using MelsaRia.Ax9Lib;
using MelsaRia.COTSNet;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
    // Record 70
    public class X937Record70 : BaseRecord
    {
        /// <summary>
        /// Positions here index both m_arFields and m_arFieldData, so the three must stay in the
        /// same order; size (8) is the array length and the FieldCount.
        /// </summary>
        enum Field
        {
            BundleID,
            RecordType,
            ItemsWithinBundleCount,
            BundleTotalAmount,
            MICRValidTotalAmount,
            ImagesWithinBundleCount,
            UserField,
            Reserved,
            size
        }

        public override string RecordTypeString { get { return "70"; } }
        public override string TableName { get { return "_X937_70_BundleControl"; } }
        /// <summary>
        /// The empty TableID and AllowLateParse false set this record apart from the item record,
        /// which uses ItemID and late parsing.
        /// </summary>
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }

        /// <summary>
        /// Static and shared by every instance. The MaxLen values after BundleID add up to 80
        /// (2+4+12+12+5+20+25), the length of the buffer Default builds.
        /// </summary>
        private static X9SQLField[] m_arFields = {
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@BundleID",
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
                                MaxLen = 4,
                                LocalName = "@ItemCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Money,
                                LocalParam = true,
                                MaxLen = 12,
                                LocalName = "@TotalAmt",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Money,
                                MaxLen = 12,
                                LocalName = "@MICRValidTotalAmt",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                MaxLen = 5,
                                LocalName = "@ImageCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 20,
                                LocalName = "@UserField",
                                Type = "ANS",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 25,
                                LocalName = "@Reserved",
                                Type = "B",
                                IsColumn = true},
                };

        /// <summary>
        /// One string per Field entry, each null until it is filled.
        /// </summary>
        private string[] m_arFieldData = new string[(int)Field.size];

        /// <summary>
        /// Adds nothing to the base copy, because this record keeps no extra state outside its
        /// field array.
        /// </summary>
        public X937Record70(X937Record70 from) : base(from)
        {
        }

        public X937Record70()
        {
        }

        // end exchange fields

        public string BundleID { get { return m_arFieldData[(int)Field.BundleID]; } }
        /// <summary>
        /// BundleID, just above, has no setter; every other field here can be set.
        /// </summary>
        public string RecordType { get { return m_arFieldData[(int)Field.RecordType]; } set { m_arFieldData[(int)Field.RecordType] = value; } }
        public string ItemsWithinBundleCount { get { return m_arFieldData[(int)Field.ItemsWithinBundleCount]; } set { m_arFieldData[(int)Field.ItemsWithinBundleCount] = value; } }
        public string BundleTotalAmount { get { return m_arFieldData[(int)Field.BundleTotalAmount]; } set { m_arFieldData[(int)Field.BundleTotalAmount] = value; } }
        public string MICRValidTotalAmount { get { return m_arFieldData[(int)Field.MICRValidTotalAmount]; } set { m_arFieldData[(int)Field.MICRValidTotalAmount] = value; } }
        public string ImagesWithinBundleCount { get { return m_arFieldData[(int)Field.ImagesWithinBundleCount]; } set { m_arFieldData[(int)Field.ImagesWithinBundleCount] = value; } }
        public string UserField { get { return m_arFieldData[(int)Field.UserField]; } set { m_arFieldData[(int)Field.UserField] = value; } }
        public string Reserved { get { return m_arFieldData[(int)Field.Reserved]; } set { m_arFieldData[(int)Field.Reserved] = value; } }

        public override X937RecordType Type { get { return X937RecordType.X937Record70; } }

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
                // Returns 8, the number of Field entries before size.
                return (int)Field.size;
            }
        }


        /// <summary>
        /// Default/dummy record - instance
        /// </summary>
        public static BaseRecord Default
        {
            get
            {
                // Builds a new placeholder on each call: "70" followed by 78 spaces, parsed as
                // ASCII, then marked generated and not valid.
                BaseRecord returnval = new X937Record70();
                byte[] bufDef = new byte[80];

                bufDef[0] = (byte)'7'; bufDef[1] = (byte)'0';

                for (int i = 2; i < 80; i++) bufDef[i] = (byte)' ';

                returnval.Parse(bufDef, bufDef.Length, new System.Text.ASCIIEncoding());

                returnval.IsGenerated = true;
                returnval.IsValid = false;

                return returnval;
            }
        }
    }
}
