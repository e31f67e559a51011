/*
 * Maps the addendum A record, type "26", between its X9.37 line and a row of _X937_26_AddendumA.
 * The static m_arFields list describes its 14 columns, and m_arFieldData holds their values at the
 * same index, which the properties address by plain number. Save runs PreSave first, which
 * rewrites the deposit account number and the business date in place before the base save. The
 * record sends no extra parameters.
 */
using System;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
using System.Data.SqlClient;
using System.Data;

namespace MelsaRia.X9SQL.ICL
{
    public class X937Record26 : BaseRecord
    {
		public override string RecordTypeString { get { return "26"; } }

		public override string TableName { get { return "_X937_26_AddendumA"; } }

		public override string TableID { get { return "AddendAID"; } }

		public override bool AllowLateParse { get { return false; } }

		/// <summary>
		/// Slot 0 is ItemID, which has no place in the line. Slots 1 to 13 follow the remaining
		/// entries of m_arFields in order.
		/// </summary>
		private string[] m_arFieldData = new string[14];

		public X937Record26(X937Record26 from) : base(from) { }
		public X937Record26() { }

		public string ItemID { get { return m_arFieldData[0]; } }
		public string RecordType { get { return m_arFieldData[1]; } }
		public string CheckDetailAddendumARecordNumber { get { return m_arFieldData[2]; } set { m_arFieldData[2] = value; } }
		public string BOFDRoutingNumber { get { return m_arFieldData[3]; } set { m_arFieldData[3] = value; } }
		public string BOFDBusinessDate { get { return m_arFieldData[4]; } set { m_arFieldData[4] = value; } }
		public string BOFDItemSequenceNumber { get { return m_arFieldData[5]; } set { m_arFieldData[5] = value; } }
		public string BOFDDepositAccountNumber { get { return m_arFieldData[6]; } set { m_arFieldData[6] = value; } }
		public string BOFDDepositBranch { get { return m_arFieldData[7]; } set { m_arFieldData[7] = value; } }
		public string PayeeName { get { return m_arFieldData[8]; } set { m_arFieldData[8] = value; } }
		public string TruncationIndicator { get { return m_arFieldData[9]; } set { m_arFieldData[9] = value; } }
		public string BOFDConversionIndicator { get { return m_arFieldData[10]; } set { m_arFieldData[10] = value; } }
		public string BOFDCorrectionIndicator { get { return m_arFieldData[11]; } set { m_arFieldData[11] = value; } }
		public string UserField { get { return m_arFieldData[12]; } set { m_arFieldData[12] = value; } }
		public string Reserved { get { return m_arFieldData[13]; } set { m_arFieldData[13] = value; } }

		public override X937RecordType Type
		{
			get { return X937RecordType.X937Record26; }
		}

		private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			new X9SQLField( false, "N", true, "@ItemID", SqlDbType.BigInt),
			new X9SQLField( 2, "N", true, "Record Type", SqlDbType.VarChar),
			new X9SQLField( 1, "N", true, "@AddendRecordNum", SqlDbType.TinyInt),
			new X9SQLField( 9, "N", false, "@BOFDRoutingNum", SqlDbType.VarChar),
			new X9SQLField( 8, "N", false, "@BOFDBusinessDt", SqlDbType.SmallDateTime),
			new X9SQLField(15, "NB", false, "@BOFDSeqNum", SqlDbType.VarChar),
			new X9SQLField(18, "ANS", false, "@BOFDDepAccntNum", SqlDbType.VarChar),
			new X9SQLField( 5, "ANS", false, "@BOFDBranch", SqlDbType.VarChar),
			new X9SQLField(15, "ANS", false, "@PayeeName", SqlDbType.VarChar),
			new X9SQLField( 1, "A", false, "@TruncationIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "AN", false, "@BOFDConversionIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "N", false, "@BOFDCorrectionIndicator", SqlDbType.VarChar),
			new X9SQLField( 1, "ANS", false, "@UserField", SqlDbType.VarChar),
			new X9SQLField( 3, "B", true, "@Reserved", SqlDbType.VarChar)
		};
		
        internal override X9SQLField[] Fields { get { return m_arFields; } }
		/// <summary>
		/// Both are null because this record has no parameters beyond its fields.
		/// </summary>
		internal override X9SQLField[] MiscParams { get { return null; } }
		internal override string[] FieldData { get { return m_arFieldData; } }
		internal override string[] MiscData { get { return null; } }

		/// <summary>
		/// Accepts every field index.
		/// </summary>
		public override bool Valid(int idx)
        {
            return true;
        }

		public override int FieldCount
		{
			get { return m_arFields.Length; }
		}

		#region PUBLIC METHODS
		/// <summary>
		/// Overwrites the account and date slots with their formatted forms. Any failure is
		/// rethrown as a new Exception whose InnerException keeps the original error.
		/// </summary>
		internal override void PreSave()
		{
			try
			{
				BOFDDepositAccountNumber = FormatAccount(BOFDDepositAccountNumber);
				BOFDBusinessDate = ForceYYYYMMDD(this.BOFDBusinessDate, true, false);
			}
			catch(Exception ex)
			{
				throw new Exception("Error in record26 presave.", ex);
			}
		}

		public override bool Save()
		{
			return Save(null, null);
		}
		/// <summary>
		/// PreSave must come first so the base save stores the formatted account number and date.
		/// </summary>
		public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
		{
			PreSave();
			return base.Save(sqlConn, sqlTrans);
		}
		#endregion PUBLIC METHODS
    }
}
