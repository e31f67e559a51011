/*
 * Loads system settings from an XML file and makes the stored settings match it. The constructor
 * checks the file and throws unless IsValidXml passes. Import then parses the file with ImportXml,
 * deletes each stored setting whose Name has no match in the file, updates the Type and Value of
 * settings matched by Name, and inserts the rest. An error on a single setting is logged and
 * skipped, so Import still returns true; it returns false when parsing or reading the existing
 * settings throws. A summary of counts is logged from the finally block whether or not the import
 * succeeded.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ElroRia.Data.Imports
{
    public class SystemSettingsXmlImporter : BaseXmlImporter
    {
        public const string SystemSettingsXmlFileNamePattern = "*SystemSettings*.xml";

        public SystemSettingsXmlImporter(string fileToImport, Logger log)
        {
            // FileToImport and the schema name are set before IsValidXml runs, and the exception
            // message names both.
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            Log = log;
            XsdSchemaResourceName = "ElroRia.Data.Imports.SystemSettings.xsd";

            if (!IsValidXml())
            {
                throw new InvalidDataException(string.Format("The file {0} is not valid according to the schema file {1}.", FileToImport, XsdSchemaResourceName));
            }
        }

        public bool Import()
        {
            int updated = 0;
            int inserted = 0;
            // Initialized up front so the finally block can report a count of 0 when parsing
            // throws.
            List<SystemSetting> xmlSystemSettings = new List<SystemSetting>();

            try
            {
                // ImportXml logs and rethrows when parsing fails, so the import stops here before
                // any existing database setting is deleted.
                xmlSystemSettings = ImportXml();

                //Remove system setting in Db if it does not exist in the list to import.
                SystemSettingsRepository systemSettingsRepo = new SystemSettingsRepository();
                List<SystemSetting> existingSystemSettings = systemSettingsRepo.GetAll();

                foreach (SystemSetting dbSystemSetting in existingSystemSettings)
                {
                    try
                    {
                        SystemSetting xmlSetting = null;
                        // When the file has no settings, xmlSetting stays null and every stored
                        // setting is deleted.
                        if (existingSystemSettings != null && xmlSystemSettings.Count > 0)
                        {
                            // Names are compared with ==, which is ordinal and case-sensitive.
                            xmlSetting = xmlSystemSettings.FirstOrDefault(i => i.Name == dbSystemSetting.Name);
                        }
                        if (xmlSetting == null)
                        {
                            systemSettingsRepo.Delete(dbSystemSetting.Id);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed delete is logged, and the loop goes on with the next setting.
                        Log.LogErrorMessage(ex, "Error with existing system setting " + dbSystemSetting.Name);
                    }
                }

                //Update or insert into Db
                if (xmlSystemSettings.Count > 0)
                {
                    foreach (SystemSetting setting in xmlSystemSettings)
                    {
                        // Looks in the list read before the deletions; any setting deleted above
                        // had no match in the file, so it cannot be found here.
                        SystemSetting dbSetting = existingSystemSettings.FirstOrDefault(i => i.Name == setting.Name);
                        string fileSettingName = "";
                        try
                        {
                            if (dbSetting != null)
                            {
                                fileSettingName = dbSetting.Name;
                                // An existing setting keeps its Id and Name; only Type and Value
                                // are overwritten before it is saved.
                                dbSetting.Type = setting.Type;
                                dbSetting.Value = setting.Value;
                                systemSettingsRepo.Save(dbSetting);
                                updated++;
                            }
                            else
                            {
                                fileSettingName = setting.Name;
                                SystemSetting newSetting = new SystemSetting();
                                newSetting.Name = setting.Name;
                                newSetting.Type = setting.Type;
                                newSetting.Value = setting.Value;
                                systemSettingsRepo.Save(newSetting);
                                inserted++;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Save errors go to a new logger with the subject "Settings Load" and
                            // the Server audit type, not to the importer's Log.
                            Logger log = new Logger
                            {
                                Subject = "Settings Load",
                                AuditType = AuditType.Server
                            };
                            log.LogErrorMessage(ex, "Error saving setting " + fileSettingName);
                        }
                    }
                }

                // Returns true even if some deletes or saves failed and were only logged.
                return true;
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, string.Format("Import of xml file {0} was not successful.", FileToImport));
                return false;
            }
            finally
            {
                Log.LogTechyMessage(string.Format("Imported settings from xml file {0}. File contained {1} items. Added {2}, updated {3}.", FileToImport, xmlSystemSettings.Count, inserted, updated));
            }
        }

        private List<SystemSetting> ImportXml()
        {
            // Load is outside the try, so load errors are not logged here but still reach Import's
            // catch.
            XDocument xml = XDocument.Load(FileToImport);
            List<SystemSetting> systemSettingsFromXml = new List<SystemSetting>();

            try
            {
                var dbtypes = EnumHelper.GetAllByName<SettingDataType>();

                // Reads only SystemSetting elements under SystemSettings; a missing type attribute
                // means "String", and Value is the element's text content.
                systemSettingsFromXml = xml.Descendants("SystemSettings")
                                           .Descendants("SystemSetting")
                                           .Select(x => new SystemSetting
                                           {
                                               Name = x.AttributeAsString("name"),
                                               Type = (SettingDataType)dbtypes[x.AttributeAsString("type", "String")],
                                               Value = x.Value
                                           }).ToList();
            }
            catch (Exception e)
            {
                // Logged here and rethrown so that Import stops before any stored setting is
                // deleted.
                Log.LogErrorMessage(e, "Cannot import SystemSettings xml file " + FileToImport);
                throw;
            }
            return systemSettingsFromXml;
        }
    }
}
