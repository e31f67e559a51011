using System.IO;
using System.Xml.Serialization;

namespace MelsaRia.X9SQL.Utils
{
	/// <summary>
	/// XML (de)serialization of settings objects kept in the database, such as a user's item options.
	/// </summary>
	public static class Serializer
	{
		public static string ToXml<T>(T value)
		{
			if (value == null)
				return null;
			using (var sw = new StringWriter())
			{
				new XmlSerializer(typeof(T)).Serialize(sw, value);
				return sw.ToString();
			}
		}

		/// <summary>
		/// Empty XML gives a new T when newIfEmpty is set, else null.
		/// </summary>
		public static T FromXml<T>(string xml, bool newIfEmpty) where T : class, new()
		{
			if (string.IsNullOrWhiteSpace(xml))
				return newIfEmpty ? new T() : null;
			using (var sr = new StringReader(xml))
			{
				return (T)new XmlSerializer(typeof(T)).Deserialize(sr);
			}
		}
	}
}
