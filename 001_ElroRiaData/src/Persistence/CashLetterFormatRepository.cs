/*
 * Stores and loads cash letter format definitions through stored procedures, and each call opens
 * its own SqlDatabaseProvider on the repository's connection string. Every read passes through the
 * private mapper Get(IDataReader). The public getters then attach each format's record fields and
 * endorsement zones from CashLetterRecordFieldRepository and EndorsementZoneRepository. Save
 * writes one format and reads back the id the procedure returns through an InputOutput parameter.
 * ExportToXml writes a table holding both format and record field columns for a set of ids to a
 * file, and ImportFromXml walks such a file row by row, saving a new format whenever the row's Id
 * changes and a record field for each row that carries one.
 */
using System.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Repository for CashLetterFormat rows. It declares no instance fields of its own beyond what
    /// BaseRepository supplies, so each method builds its own provider and can be called on its
    /// own.
    /// </summary>
    public class CashLetterFormatRepository : BaseRepository
    {
        /// <summary>
        /// Stored procedure names used below. The get procedure serves both the full list and the
        /// single-row lookups; which one it does depends only on which parameters are added before
        /// it runs.
        /// </summary>
        private const string GetInstanceProcedure = "spCashLetterFormatGet";
        private const string SaveOrAddInstanceProcedure = "spCashLetterFormatAddOrUpdate";
        private const string DeleteInstanceProcedure = "spCashLetterFormatDelete";
        private const string GetForExportProcedure = "spCashLetterFormatGetForExport";
        /// <summary>
        /// Name of the table-valued parameter that ExportToXml passes to the export procedure.
        /// </summary>
        private const string IdListParameterName = "@idList";

        #region Constructors...

        /// <summary>
        /// Uses the given connection string for every provider and child repository this instance
        /// creates.
        /// </summary>
        public CashLetterFormatRepository(string connectionString) : base(connectionString) { }

        /// <summary>
        /// Leaves the choice of connection string to the parameterless BaseRepository constructor.
        /// </summary>
        public CashLetterFormatRepository() : base() { }
        #endregion //Constructors

        public CashLetterFormat Get(int id)
        {
            return Get(id, string.Empty, null);
        }

        /// <summary>
        /// Looks up by name only. A null, empty or whitespace name adds no parameter at all, so the
        /// procedure then runs with nothing and the first row it returns is used.
        /// </summary>
        public CashLetterFormat Get(string name)
        {
            return Get(null, name, null);
        }

        /// <summary>
        /// Looks up by ICL format type only, sent as an Int32 parameter. The first row returned
        /// wins.
        /// </summary>
        public CashLetterFormat Get(IclFormatType format)
        {
            return Get(null, null, format);
        }

        /// <summary>
        /// Returns every format the get procedure yields when no parameters are added, in the
        /// procedure's order, each with its record fields and endorsement zones attached. Returns
        /// an empty list when no command could be created.
        /// </summary>
        public List<CashLetterFormat> Get()
        {
            var list = new List<CashLetterFormat>();

            using (var database = new SqlDatabaseProvider(ConnectionString))
            {
                database.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);

                if (database.Command != null)
                {
                    using (var reader = database.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var cashLetterFormat = Get(reader);
                            // The child lookups run while this reader is still open, each through
                            // a newly created repository, so every row read here costs two further
                            // lookups before the next row is read.
                            cashLetterFormat.CashLetterRecordFields = new CashLetterRecordFieldRepository(ConnectionString).Get(cashLetterFormat.Id);
                            cashLetterFormat.EndorsementZones = new EndorsementZoneRepository(ConnectionString).GetList(cashLetterFormat.Id);

                            list.Add(cashLetterFormat);
                        }
                    }
                }
            }

            return list;         
        }

        /// <summary>
        /// Filters in memory after loading every format with its children. IsEnabled is nullable
        /// and compared with ==, so a format whose IsEnabled is null matches neither
        /// GetEnabled(true) nor GetEnabled(false).
        /// </summary>
        public List<CashLetterFormat> GetEnabled(bool isEnabled = true)
        {
            return Get().Where(c => c.IsEnabled == isEnabled).ToList();

        }

        public List<CashLetterFormat> GetEnabledWithIclFormats()
        {
            // Keeps formats whose IsEnabled is exactly true and whose IclFormatType holds a value.
            // A null IsEnabled is excluded, as in GetEnabled.
            return Get().Where(c => c.IsEnabled == true && c.IclFormatType.HasValue).ToList();
        }

        /// <summary>
        /// Picks the id of the first format in the order returned by Get(), or null when the list
        /// is empty.
        /// </summary>
        public int? GetDefaultCashLetterFormatId()
        {
            var list = Get();
            int? id = null;

            if (list.Count > 0)
            {
                id = list[0].Id;
            }

            return id;
        }

        public int Save(CashLetterFormat cashLetterFormat)
        {
            using (var database = new SqlDatabaseProvider(ConnectionString))
            {
                database.CreateCommand(SaveOrAddInstanceProcedure, CommandType.StoredProcedure);

                if (database.Command != null)
                {
                    // @Id is InputOutput: the current Id goes in and the procedure's value is read
                    // back after ExecuteNonQuery. ImportFromXml passes -1 here for each format it
                    // creates.
                    database.AddParameter("@Id", DbType.Int32, cashLetterFormat.Id, ParameterDirection.InputOutput);

                    // Reference and nullable properties are added only when set. A null property
                    // sends no parameter at all, which leaves the value to the stored procedure's
                    // own parameter declaration.
                    if (cashLetterFormat.Name != null)
                    {
                        database.AddParameter("@Name", DbType.String, cashLetterFormat.Name, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.DestinationRT != null)
                    {
                        database.AddParameter("@DestinationRT", DbType.String, cashLetterFormat.DestinationRT, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.DestinationName != null)
                    {
                        database.AddParameter("@DestinationName", DbType.String, cashLetterFormat.DestinationName, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.OriginRT != null)
                    {
                        database.AddParameter("@OriginRT", DbType.String, cashLetterFormat.OriginRT, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.OriginName  != null)
                    {
                        database.AddParameter("@OriginName", DbType.String, cashLetterFormat.OriginName, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.DestinationFormat.HasValue)
                    {
                        database.AddParameter("@DestinationFormat", DbType.Int32, cashLetterFormat.DestinationFormat, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.DeleteRecords != null)
                    {
                        database.AddParameter("@DeleteRecords", DbType.String, cashLetterFormat.DeleteRecords, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.IsEnabled.HasValue)
                    {
                        database.AddParameter("@IsEnabled", DbType.Boolean, cashLetterFormat.IsEnabled, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IsEnabledCreditRecord.HasValue)
                    {
                        database.AddParameter("@IsEnabledCreditRecord", DbType.Boolean, cashLetterFormat.IsEnabledCreditRecord, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.CreditAccountOnUs != null)
                    {
                        database.AddParameter("@CreditAccountOnUs", DbType.String, cashLetterFormat.CreditAccountOnUs, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.CreditRT != null)
                    {
                        database.AddParameter("@CreditRT", DbType.String, cashLetterFormat.CreditRT, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.CreditAccountName != null)
                    {
                        database.AddParameter("@CreditAccountName", DbType.String, cashLetterFormat.CreditAccountName, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.CreditSequenceNumber != null)
                    {
                        database.AddParameter("@CreditSequenceNumber", DbType.String, cashLetterFormat.CreditSequenceNumber, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.CreditMICRSerial != null)
                    {
                        database.AddParameter("@CreditMICRSerial", DbType.String, cashLetterFormat.CreditMICRSerial, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.CreditFrontImage != null)
                    {
                        database.AddParameter("@CreditFrontImage", DbType.String, cashLetterFormat.CreditFrontImage, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.CreditBackImage != null)
                    {
                        database.AddParameter("@CreditBackImage", DbType.String, cashLetterFormat.CreditBackImage, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.UpdateCreditImage.HasValue)
                    {
                        database.AddParameter("@UpdateCreditImage", DbType.Boolean, cashLetterFormat.UpdateCreditImage, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeMICRCodeline.HasValue)
                    {
                        database.AddParameter("@IncludeMICRCodeline", DbType.Boolean, cashLetterFormat.IncludeMICRCodeline, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeCreditItem.HasValue)
                    {
                        database.AddParameter("@IncludeCreditItem", DbType.Boolean, cashLetterFormat.IncludeCreditItem, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeCreditAmount.HasValue)
                    {
                        database.AddParameter("@IncludeCreditAmount", DbType.Boolean, cashLetterFormat.IncludeCreditAmount, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeCreditImage.HasValue)
                    {
                        database.AddParameter("@IncludeCreditImage", DbType.Boolean, cashLetterFormat.IncludeCreditImage, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeRecord26.HasValue)
                    {
                        database.AddParameter("@IncludeRecord26", DbType.Boolean, cashLetterFormat.IncludeRecord26, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IncludeRecord28.HasValue)
                    {
                        database.AddParameter("@IncludeRecord28", DbType.Boolean, cashLetterFormat.IncludeRecord28, ParameterDirection.Input);
                    }
                    // IsCanadian is always sent, whatever its value, unlike the optional members
                    // around it.
                    database.AddParameter("@IsCanadian", DbType.Boolean, cashLetterFormat.IsCanadian, ParameterDirection.Input);
                    if (cashLetterFormat.InstitutionRT != null)
                    {
                        database.AddParameter("@InstitutionRT", DbType.String, cashLetterFormat.InstitutionRT, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.PayeeName != null)
                    {
                        database.AddParameter("@PayeeName", DbType.String, cashLetterFormat.PayeeName, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.PayeeAccountNumber != null)
                    {
                        database.AddParameter("@PayeeAccountNumber", DbType.String, cashLetterFormat.PayeeAccountNumber, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.Branch != null)
                    {
                        database.AddParameter("@Branch", DbType.String, cashLetterFormat.Branch, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.Bank != null)
                    {
                        database.AddParameter("@Bank", DbType.String, cashLetterFormat.Bank, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.RemittanceCouponRoutingNumber != null)
                    {
                        database.AddParameter("@RemittanceCouponRoutingNumber", DbType.String, cashLetterFormat.RemittanceCouponRoutingNumber, ParameterDirection.Input);
                    }

                    if (cashLetterFormat.BaseOutputName != null)
                    {
                        database.AddParameter("@BaseOutputName", DbType.String, cashLetterFormat.BaseOutputName, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IclExtension != null)
                    {
                        database.AddParameter("@IclExtension", DbType.String, cashLetterFormat.IclExtension, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.IclFolder != null)
                    {
                        database.AddParameter("@IclFolder", DbType.String, cashLetterFormat.IclFolder, ParameterDirection.Input);
                    }
                    if (cashLetterFormat.ShortName != null)
                    {
                        database.AddParameter("@ShortName", DbType.String, cashLetterFormat.ShortName, ParameterDirection.Input);
                    }
                    // From here on every parameter is sent unconditionally, IclFormatType included
                    // even though it is treated as optional elsewhere in this class, so its null
                    // case rests on how AddParameter handles a null value.
                    database.AddParameter("@BundleLimit", DbType.Int32, cashLetterFormat.BundleLimit, ParameterDirection.Input);
                    database.AddParameter("@AddNonCheck", DbType.Boolean, cashLetterFormat.AddNonCheck, ParameterDirection.Input);
                    database.AddParameter("@AutoConvertIcl", DbType.Boolean, cashLetterFormat.AutoConvertIcl, ParameterDirection.Input);
                    database.AddParameter("@CreateICLTestFile", DbType.Boolean, cashLetterFormat.CreateIclTestFile, ParameterDirection.Input);
                    database.AddParameter("@IncludePayeeEndorsement", DbType.Boolean, cashLetterFormat.IncludePayeeEndorsement, ParameterDirection.Input);

                    database.AddParameter("@IclFormatType", DbType.Int32, cashLetterFormat.IclFormatType, ParameterDirection.Input);
                    database.AddParameter("@CreateEOF", DbType.Boolean, cashLetterFormat.CreateEof, ParameterDirection.Input);

                    database.AddParameter("@CreateBlankIcl", DbType.Boolean, cashLetterFormat.CreateBlankIcl, ParameterDirection.Input);
                    database.AddParameter("@CreateIclIfNoItems", DbType.Boolean, cashLetterFormat.CreateIclIfNoItems, ParameterDirection.Input);
                    database.AddParameter("@ByDepositAccount", DbType.Boolean, cashLetterFormat.ByDepositAccount, ParameterDirection.Input);
                    // Runs the procedure. Only after this does the output value of @Id appear on
                    // the command's parameter collection.
                    database.Command.ExecuteNonQuery();

                    // Reads the returned id by parameter name. The cast needs an int, so if the
                    // procedure leaves @Id as DBNull the cast throws and the exception leaves
                    // Save.
                    var idParam = (IDataParameter)database.Command.Parameters["@Id"];
                    cashLetterFormat.Id = (int)idParam.Value;
                }
            }

            return cashLetterFormat.Id;
        }

        /// <summary>
        /// Deletes by id through the delete procedure. Nothing happens when no command could be
        /// created, and the method does not report whether a row was removed.
        /// </summary>
        public void Delete(int id)
        {
            using (var database = new SqlDatabaseProvider(ConnectionString))
            {
                database.CreateCommand(DeleteInstanceProcedure, CommandType.StoredProcedure);

                if (database.Command != null)
                {
                    database.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);
                    database.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Maps the reader's current row onto a new CashLetterFormat by column name. GetOrdinal
        /// needs every listed column in the result set, so a result that lacks one makes this
        /// throw. A column holding DBNull leaves its property at its initial value, so nullable
        /// properties stay null. Record fields and endorsement zones are left for the callers to
        /// fill.
        /// </summary>
        private static CashLetterFormat Get(IDataReader reader)
        {
            var cashLetterFormat = new CashLetterFormat();
       
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                // Convert.ToInt32 and Convert.ToBoolean accept any convertible numeric or bit
                // value from the column, rather than requiring one exact provider type.
                cashLetterFormat.Id = Convert.ToInt32(reader["Id"]);
            }
                        
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                cashLetterFormat.Name = reader["Name"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DestinationRT")))
            {
                cashLetterFormat.DestinationRT = reader["DestinationRT"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DestinationName")))
            {
                cashLetterFormat.DestinationName = reader["DestinationName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("OriginRT")))
            {
                cashLetterFormat.OriginRT = reader["OriginRT"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("OriginName")))
            {
                cashLetterFormat.OriginName = reader["OriginName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DestinationFormat")))
            {
                cashLetterFormat.DestinationFormat = Convert.ToInt32(reader["DestinationFormat"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("DeleteRecords")))
            {
                cashLetterFormat.DeleteRecords = reader["DeleteRecords"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IsEnabled")))
            {
                cashLetterFormat.IsEnabled = Convert.ToBoolean(reader["IsEnabled"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IsEnabledCreditRecord")))
            {
                cashLetterFormat.IsEnabledCreditRecord = Convert.ToBoolean(reader["IsEnabledCreditRecord"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditAccountOnUs")))
            {
                cashLetterFormat.CreditAccountOnUs = reader["CreditAccountOnUs"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditRT")))
            {
                cashLetterFormat.CreditRT = reader["CreditRT"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditAccountName")))
            {
                cashLetterFormat.CreditAccountName = reader["CreditAccountName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditSequenceNumber")))
            {
                cashLetterFormat.CreditSequenceNumber = reader["CreditSequenceNumber"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditMICRSerial")))
            {
                cashLetterFormat.CreditMICRSerial = reader["CreditMICRSerial"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditFrontImage")))
            {
                cashLetterFormat.CreditFrontImage = reader["CreditFrontImage"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreditBackImage")))
            {
                cashLetterFormat.CreditBackImage = reader["CreditBackImage"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("UpdateCreditImage")))
            {
                cashLetterFormat.UpdateCreditImage = Convert.ToBoolean(reader["UpdateCreditImage"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeMICRCodeline")))
            {
                cashLetterFormat.IncludeMICRCodeline = Convert.ToBoolean(reader["IncludeMICRCodeline"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCreditItem")))
            {
                cashLetterFormat.IncludeCreditItem = Convert.ToBoolean(reader["IncludeCreditItem"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCreditAmount")))
            {
                cashLetterFormat.IncludeCreditAmount = Convert.ToBoolean(reader["IncludeCreditAmount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeCreditImage")))
            {
                cashLetterFormat.IncludeCreditImage = Convert.ToBoolean(reader["IncludeCreditImage"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeRecord26")))
            {
                cashLetterFormat.IncludeRecord26 = Convert.ToBoolean(reader["IncludeRecord26"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludeRecord28")))
            {
                cashLetterFormat.IncludeRecord28 = Convert.ToBoolean(reader["IncludeRecord28"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IsCanadian")))
            {
                cashLetterFormat.IsCanadian = Convert.ToBoolean(reader["IsCanadian"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("InstitutionRT")))
            {
                cashLetterFormat.InstitutionRT = reader["InstitutionRT"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("PayeeName")))
            {
                cashLetterFormat.PayeeName = reader["PayeeName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("PayeeAccountNumber")))
            {
                cashLetterFormat.PayeeAccountNumber = reader["PayeeAccountNumber"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Branch")))
            {
                cashLetterFormat.Branch = reader["Branch"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Bank")))
            {
                cashLetterFormat.Bank = reader["Bank"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("RemittanceCouponRoutingNumber")))
            {
                cashLetterFormat.RemittanceCouponRoutingNumber = reader["RemittanceCouponRoutingNumber"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("BaseOutputName")))
            {
                cashLetterFormat.BaseOutputName = reader["BaseOutputName"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IclExtension")))
            {
                cashLetterFormat.IclExtension = reader["IclExtension"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("BundleLimit")))
            {
                cashLetterFormat.BundleLimit = Convert.ToInt32(reader["BundleLimit"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("AddNonCheck")))
            {
                cashLetterFormat.AddNonCheck = Convert.ToBoolean(reader["AddNonCheck"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("AutoConvertIcl")))
            {
                cashLetterFormat.AutoConvertIcl = Convert.ToBoolean(reader["AutoConvertIcl"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreateIclTestFile")))
            {
                cashLetterFormat.CreateIclTestFile = Convert.ToBoolean(reader["CreateIclTestFile"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IncludePayeeEndorsement")))
            {
                cashLetterFormat.IncludePayeeEndorsement = Convert.ToBoolean(reader["IncludePayeeEndorsement"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IclFormatType")))
            {
                cashLetterFormat.IclFormatType = Convert.ToInt32(reader["IclFormatType"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreateEof")))
            {
                cashLetterFormat.CreateEof = Convert.ToBoolean(reader["CreateEof"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreateBlankIcl")))
            {
                cashLetterFormat.CreateBlankIcl = Convert.ToBoolean(reader["CreateBlankIcl"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("CreateIclIfNoItems")))
            {
                cashLetterFormat.CreateIclIfNoItems = Convert.ToBoolean(reader["CreateIclIfNoItems"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("ByDepositAccount")))
            {
                cashLetterFormat.ByDepositAccount = Convert.ToBoolean(reader["ByDepositAccount"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("IclFolder")))
            {
                cashLetterFormat.IclFolder = reader["IclFolder"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ShortName")))
            {
                cashLetterFormat.ShortName = reader["ShortName"].ToString();
            }

            // Each mapped format passes its IclExtension, which may still be null here, to
            // ConfigurationConstants.AddX9FileExtension, so every row read also makes this call.
            ConfigurationConstants.AddX9FileExtension(cashLetterFormat.IclExtension);
            return cashLetterFormat;
        }

        
        /// <summary>
        /// Writes the listed formats, as returned by the export procedure, to an XML file at path.
        /// Failures are caught and reported in the returned Result, with IsError set and the
        /// exception message. On success InfoMessage names the file. If no command could be
        /// created, the Result carries neither an error nor a message.
        /// </summary>
        public Result ExportToXml(List<int> idList, string path)
        {
            var result = new Result();
            result.IsError = false;
            try
            {
                // Wraps the id list in IntegerTableType so it can go to the procedure as one
                // table-valued parameter instead of one parameter per id.
                var idListTable = new IntegerTableType(idList);

                // This provider is created with the repository's connection string, like every
                // other call in this class.
                using (var database = new SqlDatabaseProvider(ConnectionString))
                {
                    database.CreateCommand(GetForExportProcedure, CommandType.StoredProcedure);

                    if (database.Command != null)
                    {
                        // SqlDbType.Structured with the type name IntegerTableType makes this a
                        // table-valued parameter. The name must match the user-defined table type
                        // the procedure declares.
                        database.AddParameter(IdListParameterName, SqlDbType.Structured, idListTable.IdTable,
                            "IntegerTableType", ParameterDirection.Input);

                        CashLetterFormatExport cashLetterFormatExport = new CashLetterFormatExport();

                        // The adapter runs the export procedure and fills the typed export table.
                        // That one table carries both the format columns and the record field
                        // columns (RecordNumber, Field, Value and others) that ImportFromXml reads
                        // back.
                        database.CreateDataAdapter().Fill(cashLetterFormatExport.CashLetterExportTable);
                        // Only the first table of the export set is written, and it goes to the
                        // file at path.
                        cashLetterFormatExport.Tables[0].WriteXml(path);
                        result.InfoMessage = $"Cash letter format records exported to xml file {path}.";
                    }

                }

            }
            catch (Exception ex)
            {
                result.ErrorMessage = ex.Message;
                result.IsError = true;
            }

            return result;
        }
 
        /// <summary>
        /// Reads a file written by ExportToXml and recreates its formats and record fields as new
        /// rows. A failure opening or parsing the file sets IsError in the Result. A failure on one
        /// row is only logged and the loop moves on, so the success message's count covers just the
        /// formats actually saved.
        /// </summary>
        public Result ImportFromXml(string path, bool createUniqueName=true)
        {
            Result result = new Result();
            result.IsError = false;
            int importCount = 0;

            try
            {
                var format = new CashLetterFormatExport();
                format.ReadXml(path, XmlReadMode.ReadSchema);
                // formatId holds the export Id of the previous row and newFormatId the id its
                // saved copy received. Both carry across iterations, so consecutive rows of one
                // format share a single saved format.
                int formatId = 0;
                int newFormatId = 0;
                var rowCount = 0;
                // One record field repository is reused for every row of the file.
                var cashLetterRecordFieldRepository = new CashLetterRecordFieldRepository(ConnectionString);
                foreach (CashLetterFormatExport.CashLetterExportTableRow cashLetterExportRow in format.CashLetterExportTable.Rows)
                {
                    try
                    {
                        // rowCount is one-based and is used only to name the failing row in the
                        // log message.
                        rowCount += 1;
                        var cashLetterFormat = new CashLetterFormat();
                        // oldId is the format's id in the exporting database. It is used only to
                        // group rows and is never saved.
                        var oldId = cashLetterExportRow.Id;

                        if (createUniqueName)
                        {
                            // Appends the current time, as text from the ToyyyyMMdd_HHmmss
                            // extension, to the exported name, then cuts the result to 50
                            // characters. Example: a 48-character name keeps only the first two
                            // characters of the appended text, and a name of 50 or more keeps none
                            // of it.
                            string uniqueName =
                                $"{cashLetterExportRow.Name}{DateTime.Now.ToyyyyMMdd_HHmmss()}";
                            if (uniqueName.Length > 50)
                            {
                                uniqueName = uniqueName.Substring(0, 50);
                            }

                            cashLetterFormat.Name = uniqueName;
                        }
                        else
                        {
                            cashLetterFormat.Name = cashLetterExportRow.Name;
                        }

                        // Text and nullable columns are read with Field<string> or Field<T?>, so a
                        // DBNull value becomes null and, through Save, sends no parameter.
                        cashLetterFormat.DestinationRT = cashLetterExportRow.Field<string>("DestinationRT");
                        cashLetterFormat.DestinationName = cashLetterExportRow.Field<string>("DestinationName");
                        cashLetterFormat.OriginRT = cashLetterExportRow.Field<string>("OriginRT");
                        cashLetterFormat.OriginName = cashLetterExportRow.Field<string>("OriginName");
                        cashLetterFormat.DestinationFormat = cashLetterExportRow.Field<int?>("DestinationFormat");
                        cashLetterFormat.DeleteRecords = cashLetterExportRow.Field<string>("DeleteRecords");
                        cashLetterFormat.IsEnabled = cashLetterExportRow.Field<bool?>("IsEnabled");
                        cashLetterFormat.IsEnabledCreditRecord = cashLetterExportRow.Field<bool?>("IsEnabledCreditRecord");
                        cashLetterFormat.CreditAccountOnUs = cashLetterExportRow.Field<string>("CreditAccountOnUs");
                        cashLetterFormat.CreditRT = cashLetterExportRow.Field<string>("CreditRT");
                        cashLetterFormat.CreditAccountName = cashLetterExportRow.Field<string>("CreditAccountName");
                        cashLetterFormat.CreditSequenceNumber = cashLetterExportRow.Field<string>("CreditSequenceNumber");
                        cashLetterFormat.CreditMICRSerial = cashLetterExportRow.Field<string>("CreditMICRSerial");
                        cashLetterFormat.CreditFrontImage = cashLetterExportRow.Field<string>("CreditFrontImage");
                        cashLetterFormat.CreditBackImage = cashLetterExportRow.Field<string>("CreditBackImage");
                        cashLetterFormat.UpdateCreditImage = cashLetterExportRow.Field<bool?>("UpdateCreditImage");
                        cashLetterFormat.IncludeMICRCodeline = cashLetterExportRow.Field<bool?>("IncludeMICRCodeline");
                        cashLetterFormat.IncludeCreditItem = cashLetterExportRow.Field<bool?>("IncludeCreditItem");
                        cashLetterFormat.IncludeCreditAmount = cashLetterExportRow.Field<bool?>("IncludeCreditAmount");
                        cashLetterFormat.IncludeCreditImage = cashLetterExportRow.Field<bool?>("IncludeCreditImage");
                        cashLetterFormat.IncludeRecord26 = cashLetterExportRow.Field<bool?>("IncludeRecord26");
                        cashLetterFormat.IncludeRecord28 = cashLetterExportRow.Field<bool?>("IncludeRecord28");
                        // Non-nullable reads such as Field<bool> and Field<Int32> throw on a
                        // DBNull value, which abandons this row and sends it to the log in the
                        // catch below.
                        cashLetterFormat.IsCanadian = cashLetterExportRow.Field<bool>("IsCanadian");
                        cashLetterFormat.InstitutionRT = cashLetterExportRow.Field<string>("InstitutionRT");
                        cashLetterFormat.PayeeName = cashLetterExportRow.Field<string>("PayeeName");
                        cashLetterFormat.PayeeAccountNumber = cashLetterExportRow.Field<string>("PayeeAccountNumber");
                        cashLetterFormat.Branch = cashLetterExportRow.Field<string>("Branch");
                        cashLetterFormat.Bank = cashLetterExportRow.Field<string>("Bank");
                        cashLetterFormat.RemittanceCouponRoutingNumber =
                            cashLetterExportRow.Field<string>("RemittanceCouponRoutingNumber");
                        cashLetterFormat.BaseOutputName = cashLetterExportRow.Field<string>("BaseOutputName");
                        cashLetterFormat.IclExtension = cashLetterExportRow.Field<string>("IclExtension");
                        cashLetterFormat.IclExtension = cashLetterExportRow.Field<string>("ICLExtension");
                        cashLetterFormat.BundleLimit = cashLetterExportRow.Field<Int32>("BundleLimit");
                        // Several columns are looked up with capitalization that differs from the
                        // property, such as CreateICLTestFile and ICLFolder. DataRow lookup by
                        // name falls back to a case-insensitive match when only one column fits.
                        cashLetterFormat.CreateIclTestFile = cashLetterExportRow.Field<bool>("CreateICLTestFile");
                        cashLetterFormat.AutoConvertIcl = cashLetterExportRow.Field<bool>("AutoConvertICL");
                        cashLetterFormat.AddNonCheck = cashLetterExportRow.Field<bool>("AddNonCheck");
                        cashLetterFormat.IncludePayeeEndorsement = cashLetterExportRow.Field<bool>("IncludePayeeEndorsement");
                        cashLetterFormat.IclFormatType = cashLetterExportRow.Field<int?>("ICLFormatType");
                        cashLetterFormat.CreateEof = cashLetterExportRow.Field<bool>("CreateEOF");
                        cashLetterFormat.CreateBlankIcl = cashLetterExportRow.Field<bool>("CreateBlankICL");
                        cashLetterFormat.CreateIclIfNoItems = cashLetterExportRow.Field<bool>("CreateIclIfNoItems");
                        cashLetterFormat.ByDepositAccount = cashLetterExportRow.Field<bool>("ByDepositAccount");
                        cashLetterFormat.IclFolder= cashLetterExportRow.Field<string>("ICLFolder");
                        cashLetterFormat.ShortName = cashLetterExportRow.Field<string>("ShortName");

                        // A new format is saved only when this row's Id differs from the previous
                        // row's, so the file's rows must arrive grouped by format. Example: Ids 7,
                        // 7, 9 save two formats, and the second 7 row adds only its record field
                        // to the first saved format. Ids 7, 9, 7 would save three formats.
                        if (oldId != formatId)
                        {
                            // -1 is passed as the Id for the new row, and the id the procedure
                            // returns becomes the parent for this group's record fields.
                            cashLetterFormat.Id = -1;
                            newFormatId = this.Save(cashLetterFormat);
                            importCount += 1;
                        }

                        // This is set only after the save, so if Save throws for this row, the
                        // next row with the same Id tries to save the format again.
                        formatId = oldId;

                        // A row with RecordNumber 0 or less carries a format without a record
                        // field. Field<int> throws on DBNull here, which sends the row to the log
                        // after its format has already been saved.
                        if (cashLetterExportRow.Field<int>("RecordNumber") > 0)
                        {
                            CashLetterRecordField field = new CashLetterRecordField();
                            field.Id = -1;
                            // Links the field to the newly saved format, not to the exported id.
                            field.CashLetterFormatId = newFormatId;
                            field.RecordNumber = cashLetterExportRow.RecordNumber;
                            field.Field = cashLetterExportRow.Field<int>("Field");
                            field.CashLetter = cashLetterExportRow.Field<int?>("CashLetter");
                            field.Bundle = cashLetterExportRow.Field<int?>("Bundle");
                            field.Item = cashLetterExportRow.Field<int?>("Item");
                            field.Value = cashLetterExportRow.Field<string>("Value");
                            field.SetAll = cashLetterExportRow.SetAll;
                            field.AfterConversion = cashLetterExportRow.AfterConversion;
                            // Any exception from reading ItemTableFieldName or Required is
                            // swallowed, so the field is still saved, with these members left as a
                            // new CashLetterRecordField has them. If ItemTableFieldName throws,
                            // Required is not read either.
                            try
                            {
                                field.ItemTableFieldName = cashLetterExportRow.ItemTableFieldName;
                                field.Required = cashLetterExportRow.Required;
                            }
                            catch (Exception)
                            {
                            }

                            field.SizeMaximum = cashLetterExportRow.Field<int?>("SizeMaximum");
                            field.JustifyRight = cashLetterExportRow.Field<bool?>("JustifyRight");

                            // Saves with Id -1 through the shared record field repository. A
                            // failure here is logged for this row, but the format saved earlier
                            // stays.
                            cashLetterRecordFieldRepository.Save(field);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logs the failure and continues with the next row. The Result reflects
                        // this row only through importCount, which was not incremented for it.
                        new Logger().LogErrorMessage(ex,$"Error loading cashletter format on row {rowCount}");
                    }
                }

                // Reports only the count of formats saved. Rows that failed appear only in the
                // log.
                result.InfoMessage =
                    $"Successfully imported {importCount} cash letter format definitions from file {path}";

            }
            catch (Exception ex)
            {
                result.ErrorMessage = ex.Message;
                result.IsError = true;
            }

            return result;
        }



        /// <summary>
        /// Single-row lookup behind the three public Get overloads. Each argument that is set
        /// becomes a parameter of the get procedure, and only the first returned row is mapped.
        /// Child collections are loaded only when a row was found; otherwise the method returns
        /// null.
        /// </summary>
        private CashLetterFormat Get(int? id, string name, IclFormatType? formatType)
        {
            CashLetterFormat cashLetterFormat = null;

            using (var database = new SqlDatabaseProvider(ConnectionString))
            {
                database.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);

                if (database.Command != null)
                {
                    if (id != null)
                    {
                        database.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);
                    }

                    if (!string.IsNullOrWhiteSpace(name))
                    {
                        database.AddParameter("@Name", DbType.String, name, ParameterDirection.Input);
                    }

                    if (formatType != null)
                    {
                        database.AddParameter("@IclFormatType", DbType.Int32, formatType, ParameterDirection.Input);
                    }

                    using (var reader = database.Command.ExecuteReader())
                    {
                        // Any further rows the procedure returns are ignored.
                        if (reader.Read())
                        {
                            cashLetterFormat = Get(reader);
                        }
                    }
                }
            }

            if (cashLetterFormat != null)
            {
                // These lookups run only after the provider's using block has ended, so unlike in
                // Get() they do not run while a reader is open.
                cashLetterFormat.CashLetterRecordFields = new CashLetterRecordFieldRepository(ConnectionString).Get(cashLetterFormat.Id);
                cashLetterFormat.EndorsementZones = new EndorsementZoneRepository(ConnectionString).GetList(cashLetterFormat.Id);
            }

            return cashLetterFormat;
        }

    }
}
