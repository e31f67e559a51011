using System;
using System.Globalization;
using System.Xml.Linq;

namespace MelsaRia.Internal.Extensions
{
    /// <summary>
    /// Reads an attribute of an element as a typed value. A missing or unreadable attribute gives
    /// the default passed, or null.
    /// </summary>
    public static class XElementEx
    {
        public static string AttributeAsString(this XElement xe, string name, string defaultValue = null)
        {
            var attribute = xe.Attribute(name);
            return attribute == null ? defaultValue : attribute.Value;
        }

        public static bool AttributeAsBool(this XElement xe, string name, bool defaultValue)
        {
            bool result;
            return bool.TryParse(xe.AttributeAsString(name), out result) ? result : defaultValue;
        }

        public static int? AttributeAsInt(this XElement xe, string name)
        {
            int result;
            return int.TryParse(xe.AttributeAsString(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : (int?)null;
        }

        public static int AttributeAsInt(this XElement xe, string name, int defaultValue)
        {
            return xe.AttributeAsInt(name) ?? defaultValue;
        }

        public static decimal AttributeAsDecimal(this XElement xe, string name, decimal defaultValue)
        {
            decimal result;
            return decimal.TryParse(xe.AttributeAsString(name), NumberStyles.Number, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        public static double AttributeAsDouble(this XElement xe, string name, double defaultValue)
        {
            double result;
            return double.TryParse(xe.AttributeAsString(name), NumberStyles.Float, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        public static DateTime? AttributeAsDateTime(this XElement xe, string name)
        {
            DateTime result;
            return DateTime.TryParse(xe.AttributeAsString(name), out result) ? result : (DateTime?)null;
        }

        /// <summary>
        /// Reads attribute <paramref name="name"/> of the child element <paramref name="element"/>.
        /// </summary>
        public static DateTime? AttributeAsDateTime(this XElement xe, string element, string name)
        {
            var child = xe.Element(element);
            return child == null ? null : child.AttributeAsDateTime(name);
        }

        /// <summary>
        /// The element's own text as a number; the default when it is empty or not a number.
        /// </summary>
        public static int ElementAsInt(this XElement xe, int defaultValue)
        {
            int result;
            return int.TryParse(xe.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }
    }
}
