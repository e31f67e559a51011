/*
 * Reads log-monitor message rules from an XML file that is validated against an embedded schema
 * when the importer is constructed. ImportXml maps each Message element to a LogMonitorMessage,
 * turning the Type and MatchType attribute names into enum values through name-to-value lookups.
 * Import runs that parse and logs a summary. It reports failure only when reading the file throws.
 * It does not write anything to storage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Linq;
using ElroRia.Data.Models;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Imports
{
    /// <summary>
    /// Imports LogMonitorMessages from an xml file.
    /// </summary>
    public class LogMonitorMessagesXmlImporter : BaseXmlImporter
    {
        /// <summary>Load import template pattern for LogMonitorMessages in xml file(s).</summary>
        public const string LogMonitorsXmlFileNamePattern = "*LogMonitorMessages*.xml";

        /// <summary>File must be be valid XML in accordance with LogMonitorMessages-xml-schema version 1.0.</summary>
        public LogMonitorMessagesXmlImporter(string fileToImport, IElroRiaLogger log)
        {
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            // Unlike the other importers, this one takes an IElroRiaLogger and does not set a
            // subject.
            Log = log;
            XsdSchemaResourceName = $"{nameof(ElroRia)}.{nameof(Data)}.Imports.LogMonitorMessages.xsd";
            if (!IsValidXml())
            {
                throw new InvalidDataException($"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }
        }

        /// <summary>Import an xml file with LogMonitorMessages(s).</summary>
        public bool Import()
        {
            int addedCount = 0, updatedCount = 0;
            List<LogMonitorMessage> importedMessages = new List<LogMonitorMessage>();
            try
            {
                // Read the xml file; load all new data from file
                importedMessages = ImportXml();
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                // The finally block still runs before this value is returned.
                return false;
            }
            finally
            {
                // Neither counter is changed in this method, so the summary reports 0 added and 0
                // updated.
                Log.LogTechyMessage($"Imported settings from xml file {FileToImport}. File contained {importedMessages.Count} items. Added {addedCount}, updated {updatedCount}.");
            }
            return true;
        }

        /// <summary>Read the LogMonitorMessages from xml.</summary>
        internal List<LogMonitorMessage> ImportXml()
        {
            // LogMonitorMessages from file
            XDocument srcDoc = XDocument.Load(FileToImport);
            var files = new List<LogMonitorMessage>();

            try
            {
                // Converting enums to ints
                IDictionary<string, int> messageTypes = EnumHelper.GetAllByName<LogMonitorMessageType>();
                IDictionary<string, int> matchTypes = EnumHelper.GetAllByName<LogMessageMatchType>();

                // A missing Type gives Ignore and a missing MatchType gives StartsWith. An
                // attribute name not found in its dictionary throws KeyNotFoundException, and the
                // catch below then returns an empty list for the whole file. Message takes all
                // text inside the element.
                files = srcDoc.Descendants("LogMonitorMessages").Descendants("Message").Select(x =>
                    new LogMonitorMessage
                    {
                        MessageType = (LogMonitorMessageType)messageTypes[x.AttributeAsString("Type", LogMonitorMessageType.Ignore.ToString())],
                        MatchType = (LogMessageMatchType)matchTypes[x.AttributeAsString("MatchType", LogMessageMatchType.StartsWith.ToString())],
                        EnableTimeRange = x.AttributeAsBool("EnableTimeRange", false),
                        StartTimeAsString = x.AttributeAsString("StartTime", ""),
                        EndTimeAsString = x.AttributeAsString("EndTime", ""),
                        Message = x.Value
                    }).ToList();
            }
            catch (Exception ex)
            {
                // The list is still empty at this point because the assignment above never
                // completed.
                Log.LogErrorMessage(ex, "Cannot import LogMonitorMessages xml file " + FileToImport);
            }
            return files;
        }
    }
}
