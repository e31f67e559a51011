using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;

namespace ElroRia.Data.Imports
{
    public class CheckTypesXmlImporter : BaseXmlImporter
    {
        #region Fields
        private CheckTypesRepository _checkTypesRepository;

        public const string CheckTypesXmlFileNamePattern = "*checkTypes*.xml";

        #endregion

        #region Constructors

        /// <summary>
        /// Importer constructor
        /// </summary>
        /// <param name="fileToImport">The xml file to import.</param>
        /// <param name="log"> </param>
        public CheckTypesXmlImporter(string fileToImport, Logger log)
        {
            ValidateFile(fileToImport);

            FileToImport = fileToImport;
            Log = log;
            // Sets Subject and AuditType on the caller's logger, so the change stays on that
            // logger after this constructor returns.
            Log.Subject = "Check Types Load";
            log.AuditType = AuditType.Server;

            XsdSchemaResourceName = "ElroRia.Data.Imports.checkTypes.xsd";


            if (!IsValidXml())
            {
                throw new InvalidDataException(
                    $"The file {FileToImport} is not valid according to the schema file {XsdSchemaResourceName}.");
            }

            // Created only after validation has passed; an invalid file throws before any
            // repository exists.
            _checkTypesRepository = new CheckTypesRepository();
        }
        #endregion

        #region Methods

        /// <summary>
        /// Reads the list of CheckTypes from the xml file and updates the database list.
        /// </summary>
        /// <remarks>Items in xml file not already in the database are added. Items that are present
        /// in the database but not in the xml file are set Inactive. Items that are present in both lists
        /// are updated.</remarks>
        /// <returns></returns>
        public bool Import()
        {
            var numUpdated = 0;
            var numAdded = 0;
            var numDeactivated = 0;
            var importedCheckTypes = new List<CheckTypes>();
            var success = true;

            try
            {
                importedCheckTypes = ImportXml();
                
                // An empty file, or one that failed to parse (ImportXml returns an empty list),
                // changes nothing, so existing check types are not deactivated.
                if (importedCheckTypes.Count > 0)
                {

                    var existingList = _checkTypesRepository.GetAll();
                    // Every check type is matched by Name, compared case-sensitively.
                    var forUpdate = GetForUpdate(importedCheckTypes, existingList);
                    var forAdd = GetForAdd(importedCheckTypes, existingList);
                    // Computed before any save, so rows added during this run are not treated as
                    // missing.
                    var forInactive = GetForInactive(importedCheckTypes, existingList);

                    foreach (var item in forUpdate)
                    {
                        _checkTypesRepository.Save(item);
                        numUpdated++;
                    }
                    foreach (var item in forAdd)
                    {
                        _checkTypesRepository.Save(item);
                        numAdded++;
                    }
                    foreach (var item in forInactive)
                    {
                        // Sets Inactive on the existing record and saves it. This assignment runs
                        // even if the record is already inactive.
                        item.Inactive = true;
                        _checkTypesRepository.Save(item);
                        numDeactivated++;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, $"Error importing check types from Xml file {FileToImport}.");
                success = false;
            }

            // The deposit-account refresh runs only after a successful import, and a failure there
            // does not change the result.
            if (success)
            {
                Log.LogTechyMessage($"Imported check types from xml file {FileToImport}. File contained {importedCheckTypes.Count} items. Added {numAdded}, updated {numUpdated}, set inactive {numDeactivated}.");
                try
                {
                    var depositAccountRepo = new DepositAccountRepository();
                    depositAccountRepo.UpdateDepositAccountsFromCheckTypes();
                }
                catch (Exception ex)
                {
                    Log.LogErrorMessage(ex, $"Could not update the iclformatType in the deposit account table using the imported checkTypes Xml file {FileToImport}.");
                }

            }
            return success;
        }

        /// <summary>
        /// Imports the xml file and parses it into a list of coded check types.
        /// </summary>
        /// <returns></returns>
        private List<CheckTypes> ImportXml()
        {
            var xDocCheckTypes = XDocument.Load(FileToImport);
            var importedCheckTypes = new List<CheckTypes>();

            try
            {

                // Element names are reduced to their local names, so a namespace declared in the
                // file does not stop them matching. Missing inactive or isagent elements default to false.
                foreach (var element in xDocCheckTypes.Descendants().ToList()) element.Name = element.Name.LocalName;
                importedCheckTypes = xDocCheckTypes.Descendants("checktypes").Descendants("checktype")
                .Select(x => new CheckTypes()
                {
                    Name = (string)x.Element("value"),
                    SuspenseAccount = ((string)x.Element("suspenseaccount")).ToStringOrNullIfEmpty(),
                    DepositAccount = ((string)x.Element("depositaccount")).ToStringOrNullIfEmpty(),
                    Description = ((string)x.Element("description")).ToStringOrNullIfEmpty(),
                    ProfitCenter = ((string)x.Element("profitcenter")).ToStringOrNullIfEmpty(),
                    GeneralLedgerAccount = ((string)x.Element("generalledgeraccount")).ToStringOrNullIfEmpty(),
                    Inactive = ConvertXmlToBoolean((string)x.Element("inactive") ?? "false", false),
                    IsAgent = ConvertXmlToBoolean((string)x.Element("isagent") ?? "false", false),
                    Company = ((string)x.Element("company")).ToStringOrNullIfEmpty(),
                    ExportType = ((string)x.Element("exporttype")).ToStringOrNullIfEmpty(),
                    IclFormatType = ((string)x.Element("iclformattype")).ToIntegerOrNull(),
                    DeskCode = ((string)x.Element("deskcode")).ToStringOrNullIfEmpty(),

                    CustomString1 = ((string)x.Element("customstring1")).ToStringOrNullIfEmpty(),
                    CustomString2 = ((string)x.Element("customstring2")).ToStringOrNullIfEmpty(),
                    CustomString3 = ((string)x.Element("customstring3")).ToStringOrNullIfEmpty(),
                    CustomString4 = ((string)x.Element("customstring4")).ToStringOrNullIfEmpty(),
                    CustomAmount1 = ((string)x.Element("customamount1")).ToDecimal(),
                    CustomAmount2 = ((string)x.Element("customamount2")).ToDecimal(),
                    CustomBool1 = ConvertXmlToBoolean((string)x.Element("custombool1")),
                    CustomBool2 = ConvertXmlToBoolean((string)x.Element("custombool2")),
                    CustomInteger1 = ((string)x.Element("custominteger1")).ToLongOrNull(),
                    CustomInteger2 = ((string)x.Element("custominteger2")).ToLongOrNull(),
                    CustomDateTime1 = ((string)x.Element("customdatetime1")).ToDateTimeOrNull(false),
                    CustomDateTime2 = ((string)x.Element("customdatetime2")).ToDateTimeOrNull(false) 

                }).ToList();

            }
            catch (Exception ex)
            {
                // Parse errors are logged and swallowed, and an empty list is returned, which
                // makes Import skip all changes and report success.
                Log.LogErrorMessage(ex, "Cannot import check types xml file " + FileToImport);
            }
            
            return importedCheckTypes;
        }

        /// <summary>
        /// Get the list of checktypes in the existing database that are not in the imported list.
        /// </summary>
        /// <param name="importedList"></param>
        /// <param name="existingList"></param>
        /// <returns></returns>
        private List<CheckTypes> GetForInactive(List<CheckTypes> importedList, List<CheckTypes> existingList)
        {
            // A record is selected when no imported item has the same Name.
            return existingList.Where(e => importedList.All(i => i.Name != e.Name)).ToList();
        }

        /// <summary>
        /// Get the list of records that are in the imported list and The existing list
        /// </summary>
        /// <param name="importedList"></param>
        /// <param name="existingList"></param>
        /// <returns></returns>
        private List<CheckTypes> GetForUpdate(List<CheckTypes> importedList, List<CheckTypes> existingList)
        {
            // Pairs imported and existing items with equal Names. If a Name is duplicated on
            // either side, more than one pair is produced for it.
            var joined = importedList.Join(existingList,
                imported => imported.Name,
                existing => existing.Name,
                (imported, existing) => new
                {
                    imported,
                    existing
                });

            var forUpdate = new List<CheckTypes>();

            foreach (var j in joined)
            {
                // Copies the database Id onto the imported object, so saving it overwrites the
                // existing row instead of inserting a new one.
                j.imported.Id = j.existing.Id;
                forUpdate.Add(j.imported);
            }
            return forUpdate;
        }

        /// <summary>
        /// Get the records that are in the imported check type list that are not in the existing list.
        /// </summary>
        /// <param name="importedList"></param>
        /// <param name="existingList"></param>
        /// <returns></returns>
        private List<CheckTypes> GetForAdd(List<CheckTypes> importedList, List<CheckTypes> existingList)
        {
            // Imported items whose Name is not in the database; duplicate names in the file each
            // produce their own add.
            return importedList.Where(i =>
                       existingList.All(e => e.Name != i.Name)
                ).ToList();
        }

        #endregion
        /*! <summary>OnDemand: Import a Checktypes xml settings file.
!<page>
<Title>Import the checktypes.xml file</Title>
Import the check types.
!FORMATS:Checktypes
<pre>
&lt;?xml version="1.0"?&gt;
&lt;checktypes xmlns="http://tempuri.org/checkTypes.xsd"&gt;
  &lt;checktype&gt;
    &lt;value&gt;Agent Deposit&lt;/value&gt;
    &lt;suspenseaccount&gt;&lt;/suspenseaccount&gt;
    &lt;depositaccount/&gt;
    &lt;inactive&gt;false&lt;/inactive&gt;
    &lt;isagent&gt;false&lt;/isagent&gt;
    &lt;description&gt;This is a check from a supervised agent or mail system.&lt;/description&gt;
    &lt;profitcenter/&gt;
    &lt;generalledgeraccount/&gt;
    &lt;company&gt;&lt;/company&gt;
    &lt;exporttype&gt;normal&lt;/exporttype&gt;
  &lt;/checktype&gt;
  &lt;checktype&gt;
    &lt;value&gt;Bank&lt;/value&gt;
    &lt;suspenseaccount&gt;&lt;/suspenseaccount&gt;
    &lt;depositaccount/&gt;
    &lt;inactive&gt;false&lt;/inactive&gt;
    &lt;isagent&gt;false&lt;/isagent&gt;
    &lt;description&gt;This check was typically from a commerical bank.&lt;/description&gt;
    &lt;profitcenter/&gt;
    &lt;generalledgeraccount/&gt;
    &lt;company&gt;&lt;/company&gt;
    &lt;exporttype&gt;normal&lt;/exporttype&gt;
  &lt;/checktype&gt;
  &lt;checktype&gt;
    &lt;value&gt;Client Deposit&lt;/value&gt;
    &lt;suspenseaccount&gt;&lt;/suspenseaccount&gt;
    &lt;depositaccount/&gt;
    &lt;inactive&gt;false&lt;/inactive&gt;
    &lt;isagent&gt;false&lt;/isagent&gt;
    &lt;description&gt;This is a check from the client site if the Client Deposit process is being used.&lt;/description&gt;
    &lt;profitcenter/&gt;
    &lt;generalledgeraccount/&gt;
    &lt;company&gt;&lt;/company&gt;
    &lt;exporttype&gt;normal&lt;/exporttype&gt;
  &lt;/checktype&gt;
&lt;/checktypes&gt;
</pre>
</page>
*/
    }
}
