/*
 * Encoding that forwards every conversion to the framework's code page 37 encoding, created once
 * and shared by all instances.
 */
using System.Text;

namespace MelsaRia.X9SQL.Utils
{
	/// <summary>
	/// EBCDIC (code page 037, US/Canada), the character set of EBCDIC X9.37 files.
	/// </summary>
	public class EBCDICEncoding : Encoding
	{
		private static readonly Encoding m_Cp037 = Encoding.GetEncoding(37);

		/// <summary>
		/// The base is given code page 37 so inherited members such as CodePage report it.
		/// </summary>
		public EBCDICEncoding() : base(37) { }

		public override int GetByteCount(char[] chars, int index, int count) { return m_Cp037.GetByteCount(chars, index, count); }
		public override int GetBytes(char[] chars, int charIndex, int charCount, byte[] bytes, int byteIndex) { return m_Cp037.GetBytes(chars, charIndex, charCount, bytes, byteIndex); }
		public override int GetCharCount(byte[] bytes, int index, int count) { return m_Cp037.GetCharCount(bytes, index, count); }
		public override int GetChars(byte[] bytes, int byteIndex, int byteCount, char[] chars, int charIndex) { return m_Cp037.GetChars(bytes, byteIndex, byteCount, chars, charIndex); }
		/// <summary>
		/// Code page 37 maps each character to exactly one byte, so the maximum counts equal the
		/// input count.
		/// </summary>
		public override int GetMaxByteCount(int charCount) { return charCount; }
		public override int GetMaxCharCount(int byteCount) { return byteCount; }
	}
}
