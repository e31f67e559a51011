using System;
using System.IO;
using System.Text;

namespace MelsaRia.X9SQL.Utils
{
	/// <summary>
	/// Writes X9.37 records: what is written between BeginRecord and EndRecord is held back and
	/// then written after its 4-byte record length. Text is written in the writer's encoding with
	/// no length prefix. The subclasses give the byte order of the record length.
	/// </summary>
	public abstract class MyBinaryWriter : BinaryWriter
	{
		private readonly Encoding m_Encoding;
		private MemoryStream m_Record;

		protected MyBinaryWriter(Stream output, Encoding encoding) : base(output, encoding)
		{
			m_Encoding = encoding;
		}

		protected abstract byte[] LengthBytes(int length);

		public void BeginRecord()
		{
			m_Record = new MemoryStream();
		}

		public void EndRecord()
		{
			byte[] record = m_Record.ToArray();
			m_Record = null;
			OutStream.Write(LengthBytes(record.Length), 0, 4);
			OutStream.Write(record, 0, record.Length);
		}

		public override void Write(string value)
		{
			Write(m_Encoding.GetBytes(value ?? ""));
		}

		public override void Write(byte[] buffer)
		{
			Write(buffer, 0, buffer.Length);
		}

		public override void Write(byte[] buffer, int index, int count)
		{
			if (m_Record != null)
				m_Record.Write(buffer, index, count);
			else
				OutStream.Write(buffer, index, count);
		}

		public override void Write(byte value)
		{
			Write(new[] { value }, 0, 1);
		}
	}

	public class BigEndianWriter : MyBinaryWriter
	{
		public BigEndianWriter(Stream output, Encoding encoding) : base(output, encoding) { }

		protected override byte[] LengthBytes(int length)
		{
			return new[] { (byte)(length >> 24), (byte)(length >> 16), (byte)(length >> 8), (byte)length };
		}
	}

	public class LittleEndianWriter : MyBinaryWriter
	{
		public LittleEndianWriter(Stream output, Encoding encoding) : base(output, encoding) { }

		protected override byte[] LengthBytes(int length)
		{
			return new[] { (byte)length, (byte)(length >> 8), (byte)(length >> 16), (byte)(length >> 24) };
		}
	}

	/// <summary>
	/// Reads the record lengths of a big-endian X9.37 file.
	/// </summary>
	public class BigEndianReader : BinaryReader
	{
		public BigEndianReader(Stream input) : base(input) { }

		public override int ReadInt32()
		{
			byte[] b = ReadBytes(4);
			if (b.Length < 4)
				throw new EndOfStreamException();
			return (b[0] << 24) | (b[1] << 16) | (b[2] << 8) | b[3];
		}
	}
}
