/*
 * Shared helpers for xml importers: checking that the import file exists, turning text flags into
 * booleans, and validating FileToImport against an xsd held as an embedded resource of this
 * assembly. A subclass sets FileToImport, Log and XsdSchemaResourceName before calling IsValidXml,
 * which reads all three.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;

namespace ElroRia.Data.Imports
{
    public abstract class BaseXmlImporter
    {
        protected string FileToImport;
        protected IElroRiaLogger Log;
        /// <summary>
        /// Default schema resource; a subclass overrides it before IsValidXml reads it.
        /// </summary>
        protected string XsdSchemaResourceName = "ElroRia.Data.Imports.checkTypes.xsd";

        protected void ValidateFile(string fileToImport)
        {
            if (string.IsNullOrWhiteSpace(fileToImport))
            {
                throw new ArgumentNullException("fileToImport",
                    "The Xml file containing settings must be specified.");
            }

            if (!File.Exists(fileToImport))
            {
                throw new ArgumentException($"The settings xml file {fileToImport} does not exist.",
                    "fileToImport");
            }
        }

        /// <summary>
        /// Case and surrounding spaces are ignored: " Yes " gives true, "0" gives false, and any
        /// other text such as "maybe" gives defaultValue.
        /// </summary>
        protected bool ConvertXmlToBoolean(string flagValue, bool defaultValue)
        {
            if (String.IsNullOrEmpty(flagValue))
            {
                return defaultValue;
            }

            flagValue = flagValue.ToLower().Trim();

            if ((flagValue == "true") || (flagValue == "yes") || (flagValue == "1"))
            {
                return true;
            }

            if ((flagValue == "false") || (flagValue == "no") || (flagValue == "0"))
            {
                return false;
            }

            return defaultValue;
        }

        /// <summary>
        /// Same mapping as the overload above, but empty or unrecognised text gives null instead of
        /// a default.
        /// </summary>
        protected bool? ConvertXmlToBoolean(string flagValue)
        {
            if (String.IsNullOrEmpty(flagValue))
            {
                return null;
            }

            flagValue = flagValue.ToLower().Trim();

            if ((flagValue == "true") || (flagValue == "yes") || (flagValue == "1"))
            {
                return true;
            }

            if ((flagValue == "false") || (flagValue == "no") || (flagValue == "0"))
            {
                return false;
            }

            return null;
        }

        /// <summary>
        /// Reads the XSD schema from the embedded resource.
        /// </summary>
        /// <returns></returns>
        protected XmlSchemaSet ReadSchemaFromResources()
        {
            var assembly = Assembly.GetExecutingAssembly();
            var schemaSet = new XmlSchemaSet();

            using (var arrayStream = assembly.GetManifestResourceStream(XsdSchemaResourceName))
            {
                // When no resource has that name the stream is null and an empty schema set is
                // returned.
                if (arrayStream != null)
                {
                    using (var reader = XmlReader.Create(arrayStream))
                    {
                        // A null target namespace makes the set take the namespace declared in the
                        // schema itself.
                        schemaSet.Add(null, reader);
                    }
                }
            }

            return schemaSet;
        }

        protected bool IsValidXml()
        {
            // Only schema errors are caught below; a file that fails to load throws out of this
            // method.
            var deposits = XDocument.Load(FileToImport);
            var xsdSchema = ReadSchemaFromResources();
            try
            {
                // With a null handler, the first validation error is thrown as
                // XmlSchemaValidationException.
                deposits.Validate(xsdSchema, null);
            }
            catch (XmlSchemaValidationException ex)
            {
                Log.LogErrorMessage(ex, $"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
                return false;
            }

            return true;
        }


    }
}
