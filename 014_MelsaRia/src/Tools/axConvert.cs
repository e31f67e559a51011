using System.Text;

namespace MelsaRia.Tools
{
    /// <summary>
    /// Fixed-width ANSI byte fields of the native parameter blocks.
    /// </summary>
    internal static class axConvert
    {
        /// <summary>The text as ANSI bytes in a zero-filled array of len bytes (cut at len).</summary>
        internal static byte[] StrToByteArray(string s, int len)
        {
            var bytes = new byte[len];
            if (!string.IsNullOrEmpty(s))
            {
                var src = Encoding.Default.GetBytes(s);
                System.Array.Copy(src, bytes, System.Math.Min(len, src.Length));
            }
            return bytes;
        }

        /// <summary>The text up to the first zero byte; empty for a null array.</summary>
        internal static string ByteArrayToString(ref byte[] bytes)
        {
            if (bytes == null)
            {
                return "";
            }
            var end = System.Array.IndexOf(bytes, (byte)0);
            return Encoding.Default.GetString(bytes, 0, end < 0 ? bytes.Length : end);
        }
    }
}
