/*
 * Reads and saves X9.37 type 68 records, storing them in the _X937_68_BillerTrace table. The
 * layout depends on Format68, which is derived from X9Settings.SystemMode. The MINEVEL layout has
 * 17 fields, adding three early warning codes, a member tier and a member score; the other layout
 * has 12. The base class drives parsing and saving through Fields, FieldData, MiscParams and
 * MiscData. Parse then pulls the variable-length user data from the end of the buffer into the
 * single misc slot.
 */
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;

namespace MelsaRia.X9SQL.ICL
{
    public class X937Record68 : BaseRecord
    {
        /// <summary>
        /// Built per instance by SetFields; its length must match FieldData, which PreInit sizes.
        /// </summary>
        private X9SQLField[] m_arFields;
        private string[] m_arFieldData;

        private string[] m_arMiscData = new string[1];
        private static X9SQLField[] m_arMiscParams;

        public override string RecordTypeString { get { return "68"; } }
        public override string TableName { get { return "_X937_68_BillerTrace"; } }
		public override string TableID { get { return "BillerTraceID"; }  }
		public override bool AllowLateParse { get { return false; } }

        /// <summary>
        /// Field data length must match FieldCount: 17 for MINEVEL, 12 otherwise.
        /// </summary>
        internal override void PreInit()
        {
            // Format68 reads SystemMode on every call, so the mode must not change between this
            // call, SetFields and FieldCount, or the array sizes no longer agree.
            if (Format68 == X9RecordFormat.MINEVEL)
            {
                m_arFieldData = new string[17];
            }
            else
            {
                m_arFieldData = new string[12];
            }
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one does not call SetFields.
        /// </summary>
        public X937Record68(X937Record68 from) : base(from) { }
        public X937Record68()
        {
            SetFields(Format68);
        }

        internal static X9RecordFormat Format68
        {
            get
            {
                // Only this one system mode selects MINEVEL; every other mode uses AmpVersion1.
                if (X9Settings.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
                {
                    return X9RecordFormat.MINEVEL;
                }
                else
                {
                    return X9RecordFormat.AmpVersion1;
                }
            }
        }
        private void SetFields(X9RecordFormat format)
        {
            if (format == X9RecordFormat.MINEVEL)
            {
				// The first five entries carry no width (false in place of a length) and are ID
				// parameters. The fixed-width part that follows is 2+1+9+20+3+3+7 = 45 characters.
				// MINEVEL adds 7+7+7+1+5 = 27 more, for 72 in all.
				m_arFields = new X9SQLField[] {
                    new X9SQLField(false,   "N",  true,   "@ItemID",                    SqlDbType.BigInt)	                ,
                    new X9SQLField(false,   "N",  true,   "@ReturnItemID",              SqlDbType.BigInt)	                ,
                    new X9SQLField(false,   "N",  true,   "@FileID",                    SqlDbType.BigInt)	                ,
                    new X9SQLField(false,   "N",  true,   "@CLID",                      SqlDbType.BigInt)	                ,
                    new X9SQLField(false,   "N",  true,   "@BundleID",                  SqlDbType.BigInt)	                ,
                    new X9SQLField(2,       "N",  true,   "Record Type",                SqlDbType.VarChar)                ,
                    new X9SQLField(1,      "AN",  true,   "@OwnerIdentifierIndicator",  SqlDbType.VarChar)               ,
                    new X9SQLField(9,      "ANS",  false,  "@OwnerIdentifier",           SqlDbType.VarChar)				  ,
                    new X9SQLField(20,     "ANS",  false,  "@OwnerIdentifierModifier",   SqlDbType.VarChar)               ,
                    new X9SQLField(3,       "AN",  true,   "@UserRecordFormatType",      SqlDbType.VarChar)               ,
                    new X9SQLField(3,       "N",  true,   "@FormatTypeVersionLevel",    SqlDbType.VarChar)               ,
                    new X9SQLField(7,       "N",  true,   "@UserDataLength",            SqlDbType.Int)                   ,
                    new X9SQLField(7,      "ANS",  false,  "@EarlyWarningCode1",         SqlDbType.VarChar)               ,
                    new X9SQLField(7,      "ANS",  false,  "@EarlyWarningCode2",         SqlDbType.VarChar)               ,
                    new X9SQLField(7,      "ANS",  false,  "@EarlyWarningCode3",         SqlDbType.VarChar)               ,
                    new X9SQLField(1,      "ANS",  false,  "@MemberTier",                SqlDbType.VarChar)		               ,
                    new X9SQLField(5,      "ANS",  false,  "@MemberScore",               SqlDbType.VarChar)	               
				};
			}
            else
            {
                m_arFields = new X9SQLField[] {
                    new X9SQLField(false,   "N",  true,   "@ItemID",                    SqlDbType.BigInt),
                    new X9SQLField(false,   "N",  true,   "@ReturnItemID",              SqlDbType.BigInt),
                    new X9SQLField(false,   "N",  true,   "@FileID",                    SqlDbType.BigInt),
                    new X9SQLField(false,   "N",  true,   "@CLID",                      SqlDbType.BigInt),
                    new X9SQLField(false,   "N",  true,   "@BundleID",                  SqlDbType.BigInt),
                    new X9SQLField(2,       "N",  true,   "Record Type",                SqlDbType.VarChar),
                    new X9SQLField(1,      "AN",  true,   "@OwnerIdentifierIndicator",  SqlDbType.VarChar),
                    new X9SQLField(9,      "ANS",  false,  "@OwnerIdentifier",           SqlDbType.VarChar),
                    new X9SQLField(20,     "ANS",  false,  "@OwnerIdentifierModifier",   SqlDbType.VarChar),
                    new X9SQLField(3,       "AN",  true,   "@UserRecordFormatType",      SqlDbType.VarChar),
                    new X9SQLField(3,       "N",  true,   "@FormatTypeVersionLevel",    SqlDbType.VarChar),
                    new X9SQLField(7,       "N",  true,   "@UserDataLength",            SqlDbType.Int)
                };
            }

            // The user data has no fixed width here; its length comes from @UserDataLength.
            m_arMiscParams = new X9SQLField[] {
                new X9SQLField(255,      "PARAM",  false,  "@UserData",  SqlDbType.VarChar)
            };
        }

        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return m_arMiscParams; } }
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return m_arMiscData; } }

        public override X937RecordType Type { get { return X937RecordType.X937Record68; } }

        public int UserDataLength
        {
            get
            {
                int l = 0;
                try
                {
                    // Index 11 is @UserDataLength in both layouts, counting the five ID entries. A
                    // value such as "0000100" gives 100, and anything that fails to convert gives
                    // 0.
                    l = System.Convert.ToInt32(m_arFieldData[11]);
                }
                catch
                {
                    l = 0;
                }
                return l;
            }
        }

        public string UserData
        {
            get
            {
                return m_arMiscData[0];
            }
            private set
            {
                m_arMiscData[0] = value;
            }
        }

        public override bool Valid(int idx)
        {
            return true;
        }

        internal override void PreSave()
        {
            string s = UserData;
            return;
        }
        public override bool Save()
        {
            return Save(null, null);
        }

        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // PreSave runs before every save, whichever overload is called.
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        public override bool PopulateFromDB(SqlDataReader rdr, int nOffsetIndex, FileStream fs, string strDBConn)
        {
            return base.PopulateFromDB(rdr, nOffsetIndex, fs, strDBConn);
        }

        public override void Parse(byte[] buf, int length, Encoding enc)
        {
            DBLogger logger = new DBLogger();
            logger.AuditType = EAuditType.FileLoad;

            base.Parse(buf, length, enc);
            try
            {
                // The user data is counted back from the end of the whole array, buf.Length, not
                // from length. With a 145-byte buffer and a length of 100, bytes 45 to 144 are
                // read. A length of 0 gives an empty string.
                int len = UserDataLength;
                UserData = enc.GetString(buf, buf.Length - len, len);
            }
            catch (System.Exception ex)
            {
                // A length larger than the buffer makes GetString throw. The error is logged,
                // UserData keeps its previous value, and Parse returns normally.
                logger.LogErrorMessage(ex, "Unable to parse user data for record 68. Processing will continue.");
            }
        }

        public override int FieldCount
        {
            get
            {
                // Must agree with the array sizes PreInit uses, 17 and 12.
                if (Format68 == X9RecordFormat.MINEVEL)
                {
                    return 17;
                }
                return 12;
            }
        }

        public static SqlDataReader GetSqlDataReader(string strParamName, long nID, string strDBConn)
        {
            // Passes the current Format68 as an integer in @Format68, along with the foreign key
            // parameter.
            return DBHelper.GetSqlDataReader("_X937_68_BillerTrace_Retrieve_ByFK", strParamName, nID, "@Format68", (int)X937Record68.Format68, strDBConn);
        }
    }
}
