/*
 * Synchronises the stored cash letter formats with a schema-validated XML file of standard
 * formats, matching on Name. Import reads the stored formats, parses the file, disables every
 * enabled stored format whose name is not in the file, and then saves each parsed format.
 * ImportXml maps the XML fields and fixes the format type and credit image names. It then looks up
 * an ICL format file by name in the given config folder and, when one is found, copies its
 * routing, naming and credit settings onto the format. A failed lookup is logged and the format is
 * saved with only its XML values.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Icl;

namespace ElroRia.Data.Imports
{
    /// <summary>
    /// Imports standard cash letter formats from an xml file into the cash letter format table.
    /// </summary>
    public class StandardIclFormatsXmlImporter : BaseXmlImporter
    {
        /// <summary>Load import template pattern for standard cash letter formats in xml file(s).</summary>
        public const string ExportTypesXmlFileNamePattern = "StandardIclFormats.xml";

        /// <summary>File must be be valid XML in accordance with standard-cashletter-formats-xml-schema version 1.0.</summary>
        public StandardIclFormatsXmlImporter(string fileToImport, Logger log)
        {
            ValidateFile(fileToImport);
            FileToImport = fileToImport;
            Log = log;
            Log.Subject = "Standard Icl Formats Load";
            // Resolves to "ElroRia.Data.Imports.StandardIclFormats.xsd".
            XsdSchemaResourceName = $"{nameof(ElroRia)}.{nameof(Data)}.Imports.StandardIclFormats.xsd";
            if (!IsValidXml())
            {
                throw new InvalidDataException($"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }
        }

        /// <summary>Import an xml file with cash letter format(s).</summary>
        public bool Import(string iclConfigFolder)
        {
            int addedCount = 0, updatedCount = 0;
            List<CashLetterFormat> importedFormats = new List<CashLetterFormat>();
            bool wasSuccessful = true;
            try
            {
                // Get all existing cash letter formats
                var repository = new CashLetterFormatRepository();
                // Read before the file is parsed; both loops below use this one list.
                List<CashLetterFormat> existingFormats = repository.Get();

                // Read the xml file; load all new data from file
                importedFormats = ImportXml(iclConfigFolder);

                // Disable cash letter format local to the dbe; leaving only imported (system) formats enabled. 
                foreach (CashLetterFormat dbFormat in existingFormats)
                {
                    try
                    {
                        // Formats that are already disabled are left untouched.
                        if (dbFormat.IsEnabled == false)
                        {
                            continue;
                        }

                        CashLetterFormat importedFormat = null;
                        // When the file yields no formats, every enabled stored format is
                        // disabled; for example, 2 enabled rows and an empty file give 2 saves
                        // with IsEnabled false.
                        if (existingFormats != null && importedFormats.Count > 0)
                        {
                            // Matching compares Name exactly and is case-sensitive.
                            importedFormat = importedFormats.FirstOrDefault(i => i.Name == dbFormat.Name);
                        }
                        if (importedFormat == null)
                        {
                            dbFormat.IsEnabled = false;
                            repository.Save(dbFormat);
                        }
                    }
                    catch (Exception e)
                    {
                        // Logged and skipped; this does not set wasSuccessful to false.
                        Log.LogErrorMessage(e, "Error with existing section " + dbFormat.Name);
                    }
                }


                // Store each cash letter format, either update or insert
                foreach (CashLetterFormat format in importedFormats)
                {
                    // Only decides which counter to increment; the parsed object is saved as it
                    // is.
                    CashLetterFormat existingFormat = existingFormats.FirstOrDefault(i => i.Name == format.Name);
                    try
                    {
                        // The stored list was loaded before the disable loop, so a format disabled
                        // above and then found by name here still counts as updated.
                        repository.Save(format);
                        if (existingFormat != null)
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
                        Log.LogErrorMessage(e, "Error saving Standard Cashletter Format " + format.Name);
                        // The loop continues with the remaining formats, but the method's result
                        // becomes false.
                        wasSuccessful = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, $"Import of xml file {FileToImport} was not successful.");
                wasSuccessful = false;
            }
            finally
            {
                // Also runs when ImportXml throws, in which case it reports 0 items.
                Log.LogTechyMessage($"Imported export types from xml file {FileToImport}. File contained {importedFormats.Count} items. Added {addedCount}, updated {updatedCount}.");
            }
            return wasSuccessful;
        }

        /// <summary>Read standard cash letter formats.</summary>        
        private List<CashLetterFormat> ImportXml(string configFolder)
        {
            // Standard cash letter formats from file
            XDocument srcDoc = XDocument.Load(FileToImport);
            var cashLetterFormats = new List<CashLetterFormat>();

            try
            {
                // Missing Name, ShortName or IclFolder elements become null through the explicit
                // string cast; both flags pass true as the second argument to ConvertXmlToBoolean.
                cashLetterFormats = srcDoc.Descendants("StandardIclFormats").Descendants("StandardIclFormat").Select(x =>
                    new CashLetterFormat
                    {
                        Name = (string)x.Element("Name"),
                        ShortName = (string)x.Element("ShortName"),
                        IsEnabled = ConvertXmlToBoolean((string)x.Element("IsEnabled"), true),
                        ByDepositAccount = ConvertXmlToBoolean((string)x.Element("ByDepositAccount"), true),
                        IclFolder = (string)x.Element("IclFolder")
                    }
                ).ToList();

                foreach (CashLetterFormat format in cashLetterFormats)
                {
                    // Every format gets the same type and credit image file names, whatever the
                    // XML says.
                    format.IclFormatType = (int)Types.IclFormatType.Fixed;
                    format.CreditBackImage = "back61.tif";
                    format.CreditFrontImage = "front61.tif";

                    try
                    {
                        // A new repository is created for each format, all pointing at the same
                        // config folder.
                        var iclFormatLoader = new IclFormatRepository(new IclSettings {ConfigFolder = configFolder}); 
                        // Looks up the ICL format by the format's Name; a null result leaves the
                        // XML-derived values alone.
                        IclFormat format61 = iclFormatLoader.Get(format.Name);
                        if (format61 is null == false)
                        {
                            format.CreateIclTestFile = format61.IsTestFile;
                            format.BaseOutputName = format61.RootFilename;
                            format.IclExtension = format61.IclExtension;
                            format.CreateEof = format61.CreateEof;

                            // Destination and origin routing come from DestinationRouting and
                            // CreatorRouting; the two names come from the R01 fields.
                            format.DestinationFormat = format61.DestinationFormat;
                            format.DestinationRT = format61.DestinationRouting;
                            format.OriginRT = format61.CreatorRouting;
                            format.DestinationName = format61.R01F9_DestinationName;
                            format.OriginName = format61.R01F10_OriginName;

                            // Payee account, credit routing and account, bundle limit and the
                            // credit-record flag come from the loaded ICL format.
                            format.PayeeAccountNumber = format61.R26F6_BOFDAccount;
                            format.CreditRT = format61.CreditRouting;
                            format.CreditAccountOnUs = format61.CreditAccount;
                            format.BundleLimit = format61.BundleLimit;
                            format.IsEnabledCreditRecord = format61.IsEnabledCreditRecord;
                        }
                    }
                    catch (Exception e)
                    {
                        // The format stays in the list and is still saved, without the ICL-derived
                        // values.
                        Log.LogErrorMessage(e, "Error loging icl format file for " + format.Name);
                    }
                }
            }
            catch (Exception e)
            {
                // A mapping failure is logged and rethrown, so no database format is disabled.
                Log.LogErrorMessage(e, "Cannot import export types xml file " + FileToImport);
                throw;
            }
            return cashLetterFormats;
        }
    }
}
