/*
 * Finds a named XML file and its schema, validates the file against the schema, and keeps a backup
 * copy of it for the loaders that store configuration in the database.
 */
using System;
using System.Xml.Linq;
using System.IO;
using System.Xml.Schema;

namespace MelsaRia.X9SQL
{
    internal static class XmlCommon
    {
        public static DateTime GetFileDate(string path, string name)
        {
            string xml = Path.Combine(path, name + ".xml");
            return File.GetLastWriteTime(xml);
        }

        /// <summary>
        /// Checks that both files exist before any parsing. The schema is read from
        /// X9Settings.XsdDir and the XML file from path.
        /// </summary>
        public static XDocument LoadFile(string path, string name)
        {
            XDocument doc = null;

            string xml = Path.Combine(path, name + ".xml");
            string xsd = Path.Combine(X9Settings.XsdDir, name + ".xsd");

            try
            {
                if (!File.Exists(xsd))
                {
                    throw new Exception("The schema file, \"" + xsd + "\", does not exist.");
                }

                if (!File.Exists(xml))
                {
                    throw new Exception("The xml file, \"" + xml + "\", does not exist.");
                }

                // Create the schema set and loads the customer schema file.
                XmlSchemaSet schemaSet = new XmlSchemaSet();
                schemaSet.Add(null, xsd);

                // Loads the XML document.
                doc = XDocument.Load(xml);

                // Validates the XML document using the schema set
                doc.Validate(schemaSet, null);
                // Reached only when Validate found no schema error, because with a null handler it
                // throws on the first one. The .bak copy overwrites any earlier backup.
                File.Copy(xml, xml + ".bak", true);
            }
            catch (Exception ex)
            {
                // Any failure, including a missing file or a validation error, is rethrown with
                // the XML path at the front of the message.
                throw new Exception("Unable to load \"" + xml + "\". " + ex.Message);
            }

            return doc;
        }
    }
}
