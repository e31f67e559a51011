/*
 * Defines two fixed-layout total records as static tables of X9SQLField descriptors that the
 * shared BaseRecord machinery uses to parse, store and write them. Each class supplies its record
 * type code, its target table name and an ordered descriptor array, and keeps one string slot per
 * descriptor in m_arFieldData. The named accessor properties return the shared descriptor at an
 * index, not the record's value; the values themselves live in FieldData. Neither class adds its
 * own parsing or save logic. Both accept every field index as valid and expose no misc parameters.
 */
using System;
using System.Data;
using MelsaRia.X9SQL.Utils;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.ICL
{
    #region Records 40-41
    public class X937Record40 : BaseRecord
    {
        #region Overrides
        public override string RecordTypeString { get { return "40"; } }
        public override string TableName { get { return "_X937_40_AccountTotal"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion
        #region Fields
        /// <summary>
        /// Static, so one descriptor set is shared by every instance. Entry 0 uses the flag-first
        /// constructor and carries the cash letter key as a BigInt, unlike the width-first entries.
        /// The widths of entries 1 to 8 add up to 2+9+18+18+12+14+4+3 = 80.
        /// </summary>
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			new X9SQLField(false,"N", true, "@CLID",SqlDbType.BigInt),  // 0
			new X9SQLField(2,"N", true, "Record Type",SqlDbType.VarChar),   // 1
			new X9SQLField(9,"N", true, "@DestRoutingNum",SqlDbType.VarChar),   // 2
			new X9SQLField(18,"N", true, "@LowAccount",SqlDbType.VarChar),  // 3
            new X9SQLField(18, "N", true, "@HighAccount", SqlDbType.VarChar),  // 4
			new X9SQLField(12, "N", true, "@TotalItemCount", SqlDbType.Int),  // 5
			new X9SQLField(14, "N", true, "@TotalItemAmt", SqlDbType.Money),  // 6
            new X9SQLField(4, "ANS", false, "@UserField", SqlDbType.VarChar), // 7
            new X9SQLField(3, "B", false, "@Reserved", SqlDbType.VarChar) };  // 8

        /// <summary>
        /// One slot per descriptor, indexed the same way as m_arFields, so its length must stay
        /// equal to the array length and to FieldCount.
        /// </summary>
        private string[] m_arFieldData = new string[9];
        #endregion
        #region Constructors
        /// <summary>
        /// Copying is left entirely to BaseRecord; this class adds no state of its own to copy.
        /// </summary>
        public X937Record40(X937Record40 from) : base((BaseRecord)from) { }
        public X937Record40() { }
        #endregion
        #region Getter Properties
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return (null); } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }
        #endregion

        #region Individual Fields Getter Properties
        /// <summary>
        /// Each property returns the shared static descriptor at that index, not this record's
        /// value. The indexes must match the numbering in m_arFields.
        /// </summary>
        public X9SQLField CashLetterID { get { return (m_arFields[0]); } }
        public X9SQLField RecordType { get { return (m_arFields[1]); } }
        public X9SQLField DestinationRoutingNumber { get { return (m_arFields[2]); } }
        public X9SQLField LowKeyAccount { get { return (m_arFields[3]); } }
        public X9SQLField HighKeyAccount { get { return (m_arFields[4]); } }
        public X9SQLField TotalItemCount { get { return (m_arFields[5]); } }
        public X9SQLField TotalItemAmount { get { return (m_arFields[6]); } }
        public X9SQLField UserField { get { return (m_arFields[7]); } }
        public X9SQLField Reserved { get { return (m_arFields[8]); } }

        #endregion

        #region Getter Properties
        public override X937RecordType Type
        {
            get
            {
                return (X937RecordType.X937Record40);
            }
        }
        #endregion

        #region Operational Methods
        /// <summary>
        /// Accepts every index without checking it.
        /// </summary>
        public override bool Valid(int idx) { return true; }

        /// <summary>
        /// Returns the # of fields in this type of record.
        /// </summary>
        public override int FieldCount
        {
            get
            {
                // Must stay equal to the 9 entries of m_arFields and m_arFieldData, since code
                // that walks the fields counts with this value.
                return 9;
            }
        }
        #endregion

    }//class X937Record40(((BaseRecord)from))

    /// <summary>
    /// Same pattern as X937Record40 with one fewer field: a one-character indicator at index 3
    /// replaces the two account bounds, so every later index shifts down by one.
    /// </summary>
    public class X937Record41 : BaseRecord
    {
        #region Overrides
        public override string RecordTypeString { get { return "41"; } }
        public override string TableName { get { return "_X937_41_NonHitTotal"; } }
        public override string TableID { get { return ""; } }
        public override bool AllowLateParse { get { return false; } }
        #endregion
        #region Constructors
        public X937Record41(X937Record41 from) : base((BaseRecord)from) { }
        public X937Record41() { }
        #endregion
        #region Getter Properties
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        internal override X9SQLField[] MiscParams { get { return (null); } }
        /// <summary>Returns the pre-parsed data fields.  Useful for when
        /// you want to do low-level stuff with the fields.</summary>
        internal override string[] FieldData { get { return m_arFieldData; } }
        internal override string[] MiscData { get { return null; } }
        #endregion

        #region Operational Methods
        public override bool Valid(int idx) { return true; }

        #region Getter Properties
        /// <summary>
        /// From index 3 onward these indexes differ from X937Record40's; keep them in step with
        /// m_arFields declared below.
        /// </summary>
        public X9SQLField CashLetterID { get { return (m_arFields[0]); } }
        public X9SQLField RecordType { get { return (m_arFields[1]); } }
        public X9SQLField DestinationRoutingNumber { get { return (m_arFields[2]); } }
        public X9SQLField NonHitIndicator { get { return (m_arFields[3]); } }
        public X9SQLField TotalItemCount { get { return (m_arFields[4]); } }
        public X9SQLField TotalItemAmount { get { return (m_arFields[5]); } }
        public X9SQLField UserField { get { return (m_arFields[6]); } }
        public X9SQLField Reserved { get { return (m_arFields[7]); } }
        #endregion
        #endregion

        public override X937RecordType Type
        {
            get
            {
                return (X937RecordType.X937Record41);
            }
        }

        public override int FieldCount
        {
            get
            {
                // Matches the 8 entries of m_arFields and m_arFieldData.
                return 8;
            }
        }
        //
        // Member Variables
        //
        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			new X9SQLField(false,"N", true, "@CLID",SqlDbType.BigInt),					// 0
			
			new X9SQLField(2,"N", true, "Record Type",SqlDbType.VarChar),				// 1
			
			new X9SQLField(9, "N", true, "@DestRoutingNum", SqlDbType.VarChar),			// 2
		
			new X9SQLField(1, "AN", true, "@NonHitIndicator", SqlDbType.VarChar),		// 3
		
			new X9SQLField(12, "N", true, "@TotalItemCount", SqlDbType.Int),			// 4
			
			new X9SQLField(14, "N", true, "@TotalItemAmt", SqlDbType.Money),		    // 5

            new X9SQLField(12, "ANS", false, "@UserField", SqlDbType.VarChar),         // 6

			new X9SQLField(30, "B", true, "@Reserved", SqlDbType.VarChar)};				// 7
       
		/// <summary>
		/// Sized to the 8 descriptors above. The widths of entries 1 to 7 add up to
		/// 2+9+1+12+14+12+30 = 80, the same total as record 40.
		/// </summary>
		private string[] m_arFieldData = new string[8];

    }//class X937Record41(((BaseRecord)from))

    #endregion
}//namespace MelsaRia.X9SQL.ICL
