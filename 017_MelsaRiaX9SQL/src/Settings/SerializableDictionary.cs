/*
 * Dictionary that implements IXmlSerializable by hand: WriteXml emits one item element per pair,
 * each wrapping a key and a value element filled by an XmlSerializer for TKey or TValue, and
 * ReadXml walks the same shape back.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace MelsaRia.X9SQL.Settings
{
	/// <summary>
	/// A dictionary that XmlSerializer can write and read, as item elements holding a key and a value.
	/// </summary>
	public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
	{
		public XmlSchema GetSchema() { return null; }

		public void ReadXml(XmlReader reader)
		{
			var keySer = new XmlSerializer(typeof(TKey));
			var valueSer = new XmlSerializer(typeof(TValue));
			// An empty element has no children and no end tag, so its emptiness must be read
			// before Read moves past it.
			bool empty = reader.IsEmptyElement;
			reader.Read();
			if (empty)
				return;
			while (reader.NodeType != XmlNodeType.EndElement)
			{
				reader.ReadStartElement("item");
				reader.ReadStartElement("key");
				TKey key = (TKey)keySer.Deserialize(reader);
				reader.ReadEndElement();
				reader.ReadStartElement("value");
				TValue value = (TValue)valueSer.Deserialize(reader);
				reader.ReadEndElement();
				reader.ReadEndElement();
				// Entries are added onto whatever the dictionary already holds, and a repeated key
				// keeps the last value read.
				this[key] = value;
				reader.MoveToContent();
			}
			reader.ReadEndElement();
		}

		public void WriteXml(XmlWriter writer)
		{
			var keySer = new XmlSerializer(typeof(TKey));
			var valueSer = new XmlSerializer(typeof(TValue));
			foreach (var pair in this)
			{
				writer.WriteStartElement("item");
				writer.WriteStartElement("key");
				keySer.Serialize(writer, pair.Key);
				writer.WriteEndElement();
				writer.WriteStartElement("value");
				valueSer.Serialize(writer, pair.Value);
				writer.WriteEndElement();
				writer.WriteEndElement();
			}
		}
	}
}
