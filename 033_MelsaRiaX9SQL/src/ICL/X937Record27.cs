/*
 * Maps the addendum B record, type "27", whose image archive sequence number has a variable length
 * given by the field just before it. Parse does not keep those bytes. It stores their file offset
 * in the index slot, hands them to GetVariableLengthHashValue for the hash slot, and puts the line
 * length in slot 2. PopulateFromDB later reads the bytes back from the X9.37 file stream using
 * that offset and length. When present, Write emits them right after the length field.
 */
using System;
using System.IO;
using System.Text;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
using System.Data.SqlClient;
using System.Data;

namespace MelsaRia.X9SQL.ICL
{
    public class X937Record27 : BaseRecord
    {
		/// <summary>
		/// Raw archive number bytes, set only by PopulateFromDB. Write checks this buffer before
		/// emitting the number.
		/// </summary>
		private byte[] m_arImageArcSeqNumBuf;
		/// <summary>
		/// Text form of those bytes, set by PopulateFromDB or by the setter.
		/// </summary>
		private string m_strImageArcSeqNum;

		public override string RecordTypeString { get { return "27"; } }

		public override string TableName { get { return "_X937_27_AddendumB"; } }

		public override string TableID { get { return "AddendBID"; } }

		public override bool AllowLateParse { get { return false; } }

		private string[] m_arFieldData = new string[11];

		public X937Record27(X937Record27 from) : base(from) { }
		public X937Record27() { }

		public byte[] ImageArchiveSequenceNumberData { get { return m_arImageArcSeqNumBuf; } }
		public string ImageArchiveSequenceNumber { get { return m_strImageArcSeqNum; } set { m_strImageArcSeqNum = value; } }

		/// <summary>
		/// Most of these return the shared field descriptor, not a value.
		/// ImageArchiveSequenceNumberIndex alone returns stored text: the file offset that Parse
		/// recorded.
		/// </summary>
		public X9SQLField ItemID { get { return m_arFields[(int)ELoadFieldOrdinal.ItemID]; } }
		public X9SQLField RecordType { get { return m_arFields[(int)ELoadFieldOrdinal.RecordType]; } }
		public X9SQLField VariableSizeRecordIndicator { get { return m_arFields[(int)ELoadFieldOrdinal.VariableSizeRecordIndicator]; } }
		public X9SQLField MicrofilmArchiveSequenceNumber { get { return m_arFields[(int)ELoadFieldOrdinal.MicrofileArchiveSeqNum]; } }
		public X9SQLField LengthOfImageArchiveSequence { get { return m_arFields[(int)ELoadFieldOrdinal.ImageArchiveSeqNumLength]; } }
		public string ImageArchiveSequenceNumberIndex { get { return m_arFieldData[(int)ELoadFieldOrdinal.ImageArchiveSeqNumIndex]; } set { m_arFieldData[(int)ELoadFieldOrdinal.ImageArchiveSeqNumIndex] = value; } }
		public X9SQLField ImageArchiveSequenceNumberHash { get { return m_arFields[(int)ELoadFieldOrdinal.ImageArchiveSeqNumHash]; } }
		public X9SQLField Description { get { return m_arFields[(int)ELoadFieldOrdinal.Description]; } }
		public X9SQLField UserField { get { return m_arFields[(int)ELoadFieldOrdinal.UserField]; } }
		public X9SQLField Reserved { get { return m_arFields[(int)ELoadFieldOrdinal.Reserved]; } }
		
		public override X937RecordType Type { get { return X937RecordType.X937Record27; } }

        private static X9SQLField[] m_arFields = new X9SQLField[]
		{
			new X9SQLField(false, "N", true, "@ItemID", SqlDbType.BigInt),
			new X9SQLField( 2, "N", true, "Record Type", SqlDbType.VarChar),
			new X9SQLField( false, "N", true, "@Length", SqlDbType.Int),
			new X9SQLField(1, "N", true, "@VariableRecIndicator", SqlDbType.VarChar),
			new X9SQLField(15, "NB", false, "@MicrofileArchiveSeqNum", SqlDbType.VarChar),
			new X9SQLField( 4, "N", true, "@ImageArchiveSeqNumLength", SqlDbType.Int),

			new X9SQLField( 4, "NB", false, "@ImageArchiveSeqNumIndex", SqlDbType.BigInt),
			new X9SQLField(false, "HASH", true, "@ImageArchiveSeqNumHash", SqlDbType.VarChar),

			new X9SQLField(15, "ANS", false, "@Description", SqlDbType.VarChar),
			new X9SQLField( 4, "ANS", false, "@UserField", SqlDbType.VarChar),
			new X9SQLField( 5, "B", true, "@Reserved", SqlDbType.VarChar)
		};
		
        internal override X9SQLField[] Fields { get { return m_arFields; } }
		internal override X9SQLField[] MiscParams { get { return null; } }
		internal override string[] FieldData { get { return m_arFieldData; } }
		internal override string[] MiscData { get { return null; } }

		public override int FieldCount
		{
			get { return m_arFields.Length; }
		}

		public override bool Valid(int idx)
        {
            return true;
        }

		/// <summary>
		/// Runs the base load, then reads the archive number bytes if a stream is given and the
		/// stored length is above zero. They are fetched from fsX937 at the offset kept in the
		/// index slot; for example, a length of 12 and an index of 5000 request 12 bytes starting
		/// at 5000. Without a stream, the buffer keeps its earlier value, and the base result is
		/// returned either way.
		/// </summary>
		public override bool PopulateFromDB(SqlDataReader rdr, int nOffsetIndex, FileStream fsX937, string strDBConn)
		{
			bool ret = base.PopulateFromDB(rdr, nOffsetIndex, fsX937, strDBConn);

			if(fsX937 != null && Convert.ToInt32(DisplayFormattedData((int)ELoadFieldOrdinal.ImageArchiveSeqNumLength)) > 0)
			{
				m_arImageArcSeqNumBuf = X9File.GetVariableLengthDataFromFile(fsX937, Convert.ToInt32(ImageArchiveSequenceNumberIndex), Convert.ToInt32(DisplayFormattedData((int)ELoadFieldOrdinal.ImageArchiveSeqNumLength)));
				m_strImageArcSeqNum = ConvertToString(m_arImageArcSeqNumBuf);
			}
			return ret;
		}

		/// <summary>
		/// Writes only the entries flagged IsX937Field, in list order. After the length field, if
		/// its value is above zero and bytes were loaded, the text form follows, so the variable
		/// data lands where the line had it. A record that was parsed but never loaded from the
		/// database writes no variable data.
		/// </summary>
		public override void Write(X9SQL.Utils.MyBinaryWriter wrt, ExportOptions o)
		{
			wrt.BeginRecord();
			for(int i = 0; i < FieldCount; ++i)
			{
				X9SQLField field = m_arFields[i];
				string value = m_arFieldData[i];
				if(field.IsX937Field)
				{
					field.Write(wrt, o, value);
					if(field.Label == "@ImageArchiveSeqNumLength" && Convert.ToInt32(value) > 0 && m_arImageArcSeqNumBuf != null)
					{
						wrt.Write(m_strImageArcSeqNum);
					}
				}
			}
			wrt.EndRecord();
		}

		/// <summary>
		/// nPosition is the offset within buf. The length field, entry 5, is read before entry 6,
		/// so its value is known when the variable part is reached.
		/// </summary>
		public override void Parse(byte[] buf, int length, Encoding enc)
        {
            int nPosition = 0;

			const int nImageArchiveSeqNumIndex = 6;

			// Slot 2 holds the length of the whole line, not a value read from it.
			m_arFieldData[2] = length.ToString();
            for(int i = 0; i < FieldCount; ++i)
            {
				int nAmt = 0;
				// Every entry, whether it is an X9.37 field or not, records its file position as
				// RecordStartPosition plus nPosition.
				m_arFields[i].StartPositionInFile = RecordStartPosition + nPosition;
				if(m_arFields[i].IsX937Field)
				{
					// For the variable part, the step is the parsed length rather than a declared
					// width. With a length of "0012", the slot gets the file offset, 12 bytes from
					// nPosition feed the hash, and nPosition moves 12, so Description is read
					// right after. If the length text does not parse, the exception is swallowed,
					// nAmt stays 0 and nothing is skipped.
					if(i == nImageArchiveSeqNumIndex)
					{
						try
						{
							nAmt = int.Parse(m_arFieldData[(int)ELoadFieldOrdinal.ImageArchiveSeqNumLength]);
							if(nAmt > 0)
							{
								m_arFieldData[i] = m_arFields[i].StartPositionInFile.ToString();
								GetVariableLengthHashValue((int)ELoadFieldOrdinal.ImageArchiveSeqNumHash, buf, nAmt, nPosition);
							}
						}
						catch(Exception)
						{
						}
					}
					else
					{
						nAmt = FieldLength(i);
						m_arFieldData[i] = enc.GetString(buf, nPosition, nAmt);
					}
					nPosition += nAmt;
				}
			}
        }
    }
}
