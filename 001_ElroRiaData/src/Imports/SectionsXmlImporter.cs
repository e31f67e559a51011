/*
 * Synchronises the stored sections with a schema-validated XML file, matching on Code. Import
 * first parses the file when enableSections is true. Every section that is currently enabled but
 * missing from the parsed list is then disabled. After that, each parsed section either updates
 * the stored row with the same Code or is inserted as a new one. Because parsing happens before
 * any save, a read failure rethrown by ImportXml ends the import with false and no stored section
 * changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Linq;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Imports
{
    /// <summary>
    /// Imports Sections from an xml file into the Section model.
    /// </summary>
    public class SectionsXmlImporter : BaseXmlImporter
    {
        /// <summary>Load import template pattern for Sections in xml file(s).</summary>
        public const string SectionsXmlFileNamePattern = "*Sections*.xml";

        /// <summary>File must be be valid XML in accordance with Sections-xml-schema version 1.0.</summary>
        public SectionsXmlImporter(string fileToImport, Logger log)
        {
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            Log = log;
            XsdSchemaResourceName = $"{nameof(ElroRia)}.{nameof(Data)}.Imports.Sections.xsd";
            if (!IsValidXml())
            {
                throw new InvalidDataException($"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }
        }

        /// <summary>Import an xml file with Section(s).</summary>
        public bool Import(bool enableSections)
        {
            // Neither counter changes in the first loop, so disabled sections do not appear in the
            // summary.
            int addedCount = 0, updatedCount = 0;
            var importedSections = new List<Section>();
            try
            {
                // Read the xml file; load all new data from file
                if (enableSections)
                {
                    // When enableSections is false the list stays empty; the loop below then
                    // disables every enabled stored section and nothing is inserted.
                    importedSections = ImportXml();
                }

                var repository = new SectionRepository();
                // Read once, before any saves, and used by both loops below.
                var existingSections = repository.GetAll(null);

                // Store each section, either update or insert; disable local sections not in import file
                foreach (var dbSection in existingSections)
                {
                    try
                    {
                        // Sections that are already disabled are not saved again.
                        if (!dbSection.IsEnabled)
                        {
                            continue;
                        }

                        Section dbForSection = null;
                        // With no parsed sections, dbForSection stays null, so every enabled
                        // section is disabled. For example, 3 enabled rows and an empty import
                        // give 3 saves with IsEnabled false.
                        if (existingSections != null && importedSections.Count > 0)
                        {
                            // Matching compares Code exactly and is case-sensitive.
                            dbForSection = importedSections.FirstOrDefault(i => i.Code == dbSection.Code);
                        }
                        if (dbForSection == null)
                        {
                            dbSection.IsEnabled = false;
                            repository.Save(dbSection);
                        }
                    }
                    catch (Exception e)
                    {
                        // Logged and skipped; this does not change the method's return value.
                        Log.LogErrorMessage(e, "Error with existing section " + dbSection.Code);
                    }
                }

                if (importedSections.Count > 0)
                {
                    foreach (Section section in importedSections)
                    {
                        // The stored list includes disabled rows, so a disabled section that
                        // appears in the file is updated and takes the file's IsEnabled value,
                        // which defaults to true.
                        Section dbForSection = existingSections.FirstOrDefault(i => i.Code == section.Code);
                        string code = "";
                        try
                        {
                            if (dbForSection != null)
                            {
                                // Copies the file's values onto the stored object, so the saved
                                // object keeps the identity it was loaded with.
                                code = dbForSection.Code;
                                dbForSection.Name = section.Name;
                                dbForSection.IsPrivate = section.IsPrivate;
                                dbForSection.IsDefault = section.IsDefault;
                                dbForSection.IsEnabled = section.IsEnabled;
                                dbForSection.UserGroup = section.UserGroup;
                                repository.Save(dbForSection);
                                updatedCount++;
                            }
                            else
                            {
                                code = section.Code;
                                // Copies the file's values into a new Section rather than saving
                                // the parsed instance.
                                var insertingSection = new Section()
                                {
                                    Code = section.Code,
                                    Name = section.Name,
                                    IsPrivate = section.IsPrivate,
                                    IsDefault = section.IsDefault,
                                    IsEnabled = section.IsEnabled,
                                    UserGroup = section.UserGroup
                                };
                                repository.Save(insertingSection);
                                addedCount++;
                            }
                        }
                        catch (Exception e)
                        {
                            // Logs through a separate logger with its own subject and audit type.
                            // A failed save here is not counted and does not make Import return
                            // false.
                            var logger = new Logger { Subject = "Section Load", AuditType = AuditType.Server };
                            logger.LogErrorMessage(e, "Error saving section " + code);
                        }
                    }
                }
                // Returns true even if individual saves failed, since those failures are only
                // logged.
                return true;
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                return false;
            }
            finally
            {
                // Count is the number of sections parsed, which is 0 when enableSections is false.
                Log.LogTechyMessage($"Imported sections from xml file {FileToImport}. File contained {importedSections.Count} items. Added {addedCount}, updated {updatedCount}.");
            }
        }

        /// <summary>Read the Sections from xml.</summary>
        private List<Section> ImportXml()
        {
            // Sections from file
            XDocument srcDoc = XDocument.Load(FileToImport);
            var files = new List<Section>();

            try
            {
                // Missing attributes give these defaults: Code, Name and UserGroup null, IsPrivate
                // true, IsDefault false, IsEnabled true.
                files = srcDoc.Descendants("Sections").Descendants("Section").Select(x =>
                    new Section
                    {
                        Code = x.AttributeAsString("Code", null),
                        Name = x.AttributeAsString("Name", null),
                        IsPrivate = x.AttributeAsBool("IsPrivate", true),
                        IsDefault = x.AttributeAsBool("IsDefault", false),
                        IsEnabled = x.AttributeAsBool("IsEnabled", true),
                        UserGroup = x.AttributeAsString("UserGroup", null)
                    }
                ).ToList();
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, "Cannot import Sections xml file " + FileToImport);
                // Rethrown so that Import's outer catch returns false before either loop runs.
                throw;
            }
            return files;
        }
    }
}
