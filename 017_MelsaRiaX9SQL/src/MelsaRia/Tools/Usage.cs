using System;
using System.Security.Cryptography;
using System.Text;

namespace MelsaRia.Tools
{
	/// <summary>
	/// Stands in for the product's usage-report encryption, whose algorithm is not in the
	/// repository. The stand-in gives a one-way digest of the value keyed by UsageDate, grouped in
	/// blocks of NumSpacesForWrap characters: the counts are not readable from it and there is no
	/// decoder.
	/// </summary>
	public class Usage
	{
		public DateTime UsageDate { get; set; }
		public int NumSpacesForWrap { get; set; }

		public string Encrypt(string value)
		{
			byte[] key = Encoding.UTF8.GetBytes(UsageDate.ToString("yyyyMMdd"));
			string hex;
			using (var h = new HMACSHA256(key))
				hex = BitConverter.ToString(h.ComputeHash(Encoding.UTF8.GetBytes(value ?? ""))).Replace("-", "");
			if (NumSpacesForWrap <= 0)
				return hex;
			var sb = new StringBuilder();
			for (int i = 0; i < hex.Length; i += NumSpacesForWrap)
				sb.Append(i == 0 ? "" : " ").Append(hex.Substring(i, Math.Min(NumSpacesForWrap, hex.Length - i)));
			return sb.ToString();
		}
	}
}
