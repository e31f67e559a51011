/*
 * Loads export-name records from an XML file and inserts or updates them in the database, matching
 * on the name text. The constructor sets the inherited file, log and schema-resource state and
 * then validates the file against the embedded schema, so a constructed importer always holds a
 * schema-valid file. Import parses the entries with ImportXml, reads every stored name once, and
 * then saves each entry either as an update carrying the stored Id or as a new row. A failed save
 * is logged and makes the result false without stopping the loop, and a summary with counts is
 * logged on every path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Linq;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;

namespace ElroRia.Data.Imports
{
    /// <summary>
    /// Imports export names from an xml file.
    /// </summary>
    public class ExportNamesXmlImporter : BaseXmlImporter
    {
        /// <summary>Load import template pattern for export names in xml file(s).</summary>
        public const string ExportNamesXmlFileNamePattern = "*exportnames*.xml";

        /// <summary>File must be be valid XML in accordance with exportnames-xml-schema version 1.0.</summary>
        public ExportNamesXmlImporter(string fileToImport, Logger log)
        {
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            Log = log;
            Log.Subject = "Export Names Load";
            // Resolves to "ElroRia.Data.Imports.exportnames.xsd", the manifest name of the schema
            // embedded in this assembly.
            XsdSchemaResourceName = $"{nameof(ElroRia)}.{nameof(Data)}.Imports.exportnames.xsd";
            // IsValidXml takes no arguments and works from the state assigned above, so
            // FileToImport and XsdSchemaResourceName must be set before it runs.
            if (!IsValidXml())
            {
                throw new InvalidDataException($"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }
        }

        /// <summary>Import an xml file with export name(s).</summary>
        public bool Import()
        {
            int addedCount = 0, updatedCount = 0;
            // Starts as an empty list so the summary in the finally block can read Count even when
            // ImportXml throws.
            List<ExportName> importedNames = new List<ExportName>();
            bool wasSuccessful = true;
            try
            {
                // Read the xml file; load all new data from file
                importedNames = ImportXml();

                // An empty file skips the database entirely and still returns true.
                if (importedNames.Count > 0)
                {
                    // Get all existing export names in database
                    var repository = new ExportNameRepository();
                    // Read once before the loop, so rows saved during this import are not in the
                    // list; a name that appears twice in the file and is absent from the database
                    // takes the insert path both times.
                    List<ExportName> existingNames = repository.GetAll();

                    // Store each export name, either update or insert
                    foreach (ExportName name in importedNames)
                    {
                        // Matching uses exact, case-sensitive string equality, and the first
                        // stored row wins if names repeat.
                        ExportName existingName = existingNames.FirstOrDefault(i => i.Name == name.Name);
                        try
                        {
                            if (existingName != null)
                            {
                                // Builds a new instance with the stored Id in place of the -1 that
                                // ImportXml assigns, so the save targets the existing row with the
                                // file's type and inactive flag.
                                var nameToUpdate = new ExportName(existingName.Id, name.Type, name.Name, name.Inactive);
                                repository.Save(nameToUpdate);
                                updatedCount++;
                            }
                            else
                            {
                                repository.Save(name);
                                addedCount++;
                            }
                        }
                        catch (Exception e)
                        {
                            // A failed save affects only this entry; the loop continues with the
                            // next one.
                            Log.LogErrorMessage(e, "Error saving Export Name " + name.Name);
                            wasSuccessful = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Reaches here mainly when XDocument.Load in ImportXml fails, because that call
                // sits outside ImportXml's own try.
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                wasSuccessful = false;
            }
            finally
            {
                // The counts include only saves that returned without throwing.
                Log.LogTechyMessage($"Imported export names from xml file {FileToImport}. File contained {importedNames.Count} items. Added {addedCount}, updated {updatedCount}.");
            }
            return wasSuccessful;
        }

        /// <summary>Read export names.</summary>
        private List<ExportName> ImportXml()
        {
            // Export names from file
            XDocument srcDoc = XDocument.Load(FileToImport);
            // Stays empty if the mapping below throws, so Import then sees zero items and leaves
            // the database untouched.
            var cashLetterFormats = new List<ExportName>();

            try
            {
                // ToList forces the lambda to run inside this try. A missing type or name element
                // becomes null through the explicit string cast, and a missing inactive element is
                // read as the text "false".
                cashLetterFormats = srcDoc.Descendants("exportnames").Descendants("exportname").Select(x =>
                    new ExportName(-1,
                        (string)x.Element("type"),
                        (string)x.Element("name"),
                        ConvertXmlToBoolean((string)x.Element("inactive") ?? "false", false)
                    )
                ).ToList();
            }
            catch (Exception e)
            {
                // The error is logged and not rethrown, so the caller receives an empty list
                // rather than an exception.
                Log.LogErrorMessage(e, "Cannot import export names xml file " + FileToImport);
            }
            return cashLetterFormats;
        }
    }
}
