/*
 * Loads export-type records from a schema-validated XML file and saves each one to the database.
 * The constructor sets the inherited file, log and schema-resource state and then validates the
 * file, throwing if it does not conform. Import parses the entries, reads the stored types once,
 * and saves each parsed object as it is. The lookup against stored types only decides whether the
 * save counts as an update or an add. Failures are logged, set the result to false, and are
 * summarised in a final log line.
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
    /// Imports export types from an xml file.
    /// </summary>
    public class ExportTypesXmlImporter : BaseXmlImporter
    {
        /// <summary>Load import template pattern for export types in xml file(s).</summary>
        public const string ExportTypesXmlFileNamePattern = "*exporttypes*.xml";

        /// <summary>File must be be valid XML in accordance with exporttypes-xml-schema version 1.0.</summary>
        public ExportTypesXmlImporter(string fileToImport, Logger log)
        {
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            Log = log;
            Log.Subject = "Export Types Load";
            // Resolves to "ElroRia.Data.Imports.exporttypes.xsd".
            XsdSchemaResourceName = $"{nameof(ElroRia)}.{nameof(Data)}.Imports.exporttypes.xsd";
            // IsValidXml reads the fields assigned above, so this check has to come after them.
            if (!IsValidXml())
            {
                throw new InvalidDataException($"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }
        }

        /// <summary>Import an xml file with export type(s).</summary>
        public bool Import()
        {
            int addedCount = 0, updatedCount = 0;
            // Starts as an empty list so the summary can report Count when parsing throws.
            List<ExportType> importedTypes = new List<ExportType>();
            bool wasSuccessful = true;
            try
            {
                // Read the xml file; load all new data from file
                importedTypes = ImportXml();

                if (importedTypes.Count > 0)
                {
                    // Get all existing export types
                    var repository = new ExportTypeRepository();
                    // Loaded once before any save, so types inserted earlier in this loop are not
                    // seen by later lookups.
                    List<ExportType> existingTypes = repository.GetAll();

                    // Store each export type, either update or insert
                    foreach (ExportType type in importedTypes)
                    {
                        // Matching compares the Type text exactly and is case-sensitive.
                        ExportType existingType = existingTypes.FirstOrDefault(i => i.Type == type.Type);
                        try
                        {
                            // The parsed object is saved without any stored identifier copied onto
                            // it; the lookup above affects only which counter is incremented.
                            repository.Save(type);
                            if (existingType != null)
                            {
                                updatedCount++;
                            }
                            else
                            {
                                addedCount++;
                            }
                        }
                        catch (Exception e)
                        {
                            // The loop continues after a failed save, but the method's result
                            // becomes false.
                            Log.LogErrorMessage(e, "Error saving Export Type " + type.Type);
                            wasSuccessful = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Covers failures outside the per-item try, such as XDocument.Load in ImportXml
                // throwing.
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                wasSuccessful = false;
            }
            finally
            {
                // Runs on both the success path and the failure path.
                Log.LogTechyMessage($"Imported export types from xml file {FileToImport}. File contained {importedTypes.Count} items. Added {addedCount}, updated {updatedCount}.");
            }
            return wasSuccessful;
        }

        /// <summary>Read export types.</summary>
        private List<ExportType> ImportXml()
        {
            // Export types from file
            XDocument srcDoc = XDocument.Load(FileToImport);
            // Returned empty if the mapping throws, which makes Import skip the database.
            var cashLetterFormats = new List<ExportType>();

            try
            {
                // A missing type element gives null, and a missing inactive element is read as the
                // text "false".
                cashLetterFormats = srcDoc.Descendants("exporttypes").Descendants("exporttype").Select(x =>
                    new ExportType((string)x.Element("type"), ConvertXmlToBoolean((string)x.Element("inactive") ?? "false", false)
                    )
                ).ToList();
            }
            catch (Exception e)
            {
                // Mapping errors are swallowed here, so Import cannot tell a bad entry from an
                // empty file.
                Log.LogErrorMessage(e, "Cannot import export types xml file " + FileToImport);
            }
            return cashLetterFormats;
        }
    }
}
