/*
 * Synchronises the alias records in the database with an Aliases xml file. The constructor checks
 * that the file exists and passes schema validation against an embedded xsd before any import can
 * run. Import calls ImportXml to turn each Alias element into an Alias object. It then disables
 * every enabled database alias whose type is absent from the file, and afterwards updates or adds
 * one record per file entry, matching on AliasType. Failures on single records are logged and
 * skipped, while a failure to read the file or the database makes Import return false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;

namespace ElroRia.Data.Imports
{
    public class AliasesXmlImporter : BaseXmlImporter
    {
        #region Fields

        /// <summary>
        /// Wildcard file name pattern matching any xml file with Aliases in its name, e.g.
        /// Site_Aliases_1.xml.
        /// </summary>
        public const string AliasesXmlFileNamePattern = "*Aliases*.xml";

        #endregion

        #region Constructors

        /// <summary>
        /// Importer constructor
        /// </summary>
        /// <param name="fileToImport">The xml file to import.</param>
        /// <param name="log"> </param>
        public AliasesXmlImporter(string fileToImport, Logger log)
        {
            // Throws ArgumentNullException for a blank path and ArgumentException for a path that
            // does not exist, before any field is set.
            ValidateFile(fileToImport);

            // FileToImport and Log must be set before IsValidXml, which loads FileToImport and
            // reports schema errors through Log.
            FileToImport = fileToImport;
            Log = log;

            // Replaces the base class default so ReadSchemaFromResources loads the aliases schema
            // instead of the check types one.
            XsdSchemaResourceName = "ElroRia.Data.Imports.Aliases.xsd";


            // IsValidXml has already logged the schema error; throwing here stops construction, so
            // Import is never reached for that file.
            if (!IsValidXml())
            {
                throw new InvalidDataException(
                    $"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }

        }
        #endregion

        #region Methods

        /// <summary>
        /// Reads the list of Aliases from the xml file and updates the database list.
        /// </summary>
        /// <remarks>Items in xml file not already in the database are added. Items that are present
        /// in the database but not in the xml file are set Inactive. Items that are present in both lists
        /// are updated.</remarks>
        /// <returns></returns>
        public bool Import()
        {
            // These count only saves that completed, and the finally block reports them whatever
            // the outcome.
            var numUpdated = 0;
            var numAdded = 0;
            
            // Starts as an empty list so the finally block can report a count of 0 when ImportXml
            // throws.
            var importedAliases = new List<Alias>();
            try
            {
                importedAliases = ImportXml();
                
                var aliasRepository = new AliasRepository();
                // Both loops work on this one list; it is not reloaded after the first loop's
                // saves or the second loop's additions.
                var existingAliases = aliasRepository.GetAll(false);

                //deactivate any existing aliases that aren't in the new list
                foreach (var dbAlias in existingAliases)
                {
                    try
                    {
                        // Aliases that are already disabled are skipped here; the second loop can
                        // still re-enable one if the file lists its type as enabled.
                        if (!dbAlias.IsEnabled)
                            continue;

                        Alias importAlias = null;
                        // When the file yields no aliases, importAlias stays null, so every
                        // enabled database alias is disabled.
                        if (existingAliases != null && importedAliases.Count > 0)
                        {
                            importAlias = importedAliases.FirstOrDefault(i => i.AliasType == dbAlias.AliasType);
                        }

                        // Example: the database holds enabled types A and B and the file lists
                        // only A; B is set disabled and saved, and A is left for the second loop.
                        if (importAlias == null)
                        {
                            dbAlias.IsEnabled = false;
                            aliasRepository.Save(dbAlias);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure on one alias is logged and the loop moves on to the next.
                        Log.LogErrorMessage(ex,$"Error with existing alias {dbAlias.AliasTypeText}");
                    }
                }


                if (importedAliases.Count > 0)
                {
                    foreach (var importedAlias in importedAliases)
                    {

                        // Matches on AliasType only. If the file lists a type twice, both entries
                        // update the same record, the later values win, and numUpdated counts
                        // both. A type listed twice with no database record is added twice.
                        var existingAlias = existingAliases.FirstOrDefault(i => i.AliasType == importedAlias.AliasType);                        
                        // Declared outside the try so the catch can name the type in its message.
                        AliasType? aType = null;
                        
                        try
                        {
                            if (existingAlias != null)
                            {
                                aType = existingAlias.AliasType;

                                // Every setting, IsEnabled included, is taken from the file, so a
                                // disabled record is re-enabled when the file marks it enabled.
                                existingAlias.AliasName = importedAlias.AliasName;
                                existingAlias.IsEnabled = importedAlias.IsEnabled;
                                existingAlias.ShowOnBatchScreen = importedAlias.ShowOnBatchScreen;
                                existingAlias.EnableEditOnBatchScreen = importedAlias.EnableEditOnBatchScreen;
                                existingAlias.ShowOnDetailSceen = importedAlias.ShowOnDetailSceen;
                                existingAlias.EnableEditOnDetailSceen = importedAlias.EnableEditOnDetailSceen;
                                existingAlias.ShowOnItemList = importedAlias.ShowOnItemList;
                                existingAlias.IncludeInReports = importedAlias.IncludeInReports;
                                existingAlias.IncludeInCSV = importedAlias.IncludeInCSV;
                                existingAlias.ValidationRegex = importedAlias.ValidationRegex;
                                existingAlias.InputOnCaptureScreen = importedAlias.InputOnCaptureScreen;
                                existingAlias.InputFromFileName = importedAlias.InputFromFileName;
                                existingAlias.FileNameRegex = importedAlias.FileNameRegex;

                                aliasRepository.Save(existingAlias);
                                numUpdated++;
                            }
                            else
                            {
                                aType = importedAlias.AliasType;
                                var newAlias = new Alias(); //new Alias
                                newAlias.AliasType = importedAlias.AliasType;
                                newAlias.AliasName = importedAlias.AliasName;
                                newAlias.IsEnabled = importedAlias.IsEnabled;
                                newAlias.ShowOnBatchScreen = importedAlias.ShowOnBatchScreen;
                                newAlias.EnableEditOnBatchScreen = importedAlias.EnableEditOnBatchScreen;
                                newAlias.ShowOnDetailSceen = importedAlias.ShowOnDetailSceen;
                                newAlias.EnableEditOnDetailSceen = importedAlias.EnableEditOnDetailSceen;
                                newAlias.ShowOnItemList = importedAlias.ShowOnItemList;
                                newAlias.IncludeInReports = importedAlias.IncludeInReports;
                                newAlias.IncludeInCSV = importedAlias.IncludeInCSV;
                                newAlias.ValidationRegex = importedAlias.ValidationRegex;
                                newAlias.InputOnCaptureScreen = importedAlias.InputOnCaptureScreen;
                                newAlias.InputFromFileName = importedAlias.InputFromFileName;
                                newAlias.FileNameRegex = importedAlias.FileNameRegex;

                                aliasRepository.Save(newAlias);
                                numAdded++;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors here go to a new Logger with subject Alias Load and server
                            // audit type, not to the Log field.
                            new Logger()
                            {
                                Subject = "Alias Load",
                                AuditType = AuditType.Server
                            }.LogErrorMessage(ex,$"Error saving alias {aType}");
                        }
                    }
                }
                // Returns true even when single aliases failed to save; those failures are only
                // logged.
                return true;
            }
            catch (Exception ex)
            {
                // Reached when reading the file, creating the repository or GetAll fails; nothing
                // after the point of failure is saved.
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                return false;
            }
            finally
            {
                // Runs after both the true and the false return.
                Log.LogTechyMessage($"Imported Aliases from xml file {FileToImport}. File contained {importedAliases.Count} items. Added {numAdded}, updated {numUpdated}.");
            }

        }


        /// <summary>
        /// Imports the xml file and parses it into a list of coded aliases
        /// </summary>
        /// <returns></returns>
        private List<Alias> ImportXml()
        {
            // Loaded outside the try, so a file that cannot be read or parsed reaches Import with
            // its own exception, not the wrapped one below.
            var xDocAliases = XDocument.Load(FileToImport);
            var importedAliases = new List<Alias>();
            try
            {
                // Lookup from enum member name to value, used below to turn each Type attribute
                // into an AliasType.
                var aliasTypes = EnumHelper.GetAllByName<AliasType>();


                // Element names are matched with no namespace, so Alias elements in a declared xml
                // namespace are not found and the list comes back empty. Each element's text
                // becomes AliasName, and every flag except InputFromFileName is read with true as
                // the second argument.
                importedAliases = xDocAliases.Descendants("Aliases").Descendants("Alias")
                .Select(x => new Alias()
                {
                    AliasName = x.Value,
                    AliasTypeText = x.AttributeAsString("Type"),
                    IsEnabled = x.AttributeAsBool("IsEnabled",true),
                    ShowOnBatchScreen = x.AttributeAsBool("ShowOnBatchScreen", true),
                    EnableEditOnBatchScreen = x.AttributeAsBool("EnableEditOnBatchScreen", true),
                    ShowOnDetailSceen = x.AttributeAsBool("ShowOnDetailSceen", true),
                    EnableEditOnDetailSceen = x.AttributeAsBool("EnableEditOnDetailSceen", true),
                    ShowOnItemList = x.AttributeAsBool("ShowOnItemList", true),
                    IncludeInReports = x.AttributeAsBool("IncludeInReports", true),
                    IncludeInCSV = x.AttributeAsBool("IncludeInCSV", true),
                    ValidationRegex = x.AttributeAsString("ValidationRegex"),
                    InputOnCaptureScreen = x.AttributeAsBool("InputOnCaptureScreen", true),
                    InputFromFileName = x.AttributeAsBool("InputFromFileName", false),
                    FileNameRegex = x.AttributeAsString("FileNameRegex"),
                }).ToList();

                foreach (var alias in importedAliases)
                {
                    try
                    {
                        // A Type text that is not an AliasType name is logged, and the alias stays
                        // in the list with its AliasType as the constructor left it.
                        alias.AliasType = (AliasType)aliasTypes[alias.AliasTypeText];
                    }
                    catch
                    {
                        Log.LogErrorMessage($"Unable to process alias {alias.AliasTypeText}");
                    }
                }

            }
            catch (Exception ex)
            {
                // Wraps any mapping or parsing failure with the file name; Import's catch logs it
                // and returns false.
                throw new Exception("Cannot import Aliases xml file " + FileToImport, ex);
            }
            
            return importedAliases;
        }  


        #endregion

    }
}
